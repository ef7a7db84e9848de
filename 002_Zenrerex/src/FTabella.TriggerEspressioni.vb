' Configures a table's parameters in a property grid and opens sub-editors for its write triggers,
' read triggers, extractions and expressions. The constructor fills the type combo, sets row
' defaults and captions, and hides rows the current user is not entitled to. Each click handler
' first hands its editor the current list or Riga, then waits for ShowDialog. Only if the editor's
' confirmation flag is True does the handler rebuild the list, or Riga's expressions, from the
' editor's non-deleted data rows. If that flag is False, the previous contents stay untouched.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend Class FTabella
    Inherits DevExpress.XtraEditors.XtraForm

    Public DaEditor As Boolean = False


    Public MODATT As Boolean = False
    Public CreataTabella As Boolean = False
    Public TabellaEliminata As Boolean = False

    Dim _TipoTabellaAttuale As CDati.TipoModulo = CDati.TipoModulo.Nessuno
    ''' <summary>
    ''' Plain wrapper over _TipoTabellaAttuale with no checks; it starts as
    ''' CDati.TipoModulo.Nessuno.
    ''' </summary>
    Public Property TipoTabellaAttuale As CDati.TipoModulo
        Get
            Return _TipoTabellaAttuale
        End Get
        Set(value As CDati.TipoModulo)
            _TipoTabellaAttuale = value
        End Set
    End Property
    ''' <summary>
    ''' Every collection starts empty. JArray fields hold JSON tokens, while the List(Of Object)
    ''' fields are filled with dictionaries by the handlers below.
    ''' </summary>
    Public FiltriMobile As New JArray
    Public TabelleAggiuntive As New JArray
    Public TemplatePromemoria As New JArray
    Public TabelleDuplicazione As New List(Of String)
    Public DocumentiInSospeso As New List(Of Object)
    Public Modificatori As New List(Of Object)
    Public Commenti As New List(Of Object)
    Public RegoleF As New List(Of Object)
    ''' <summary>
    ''' Each entry is a Dictionary with FROM, TO, R and ABBI keys, rebuilt by the extractions
    ''' handler.
    ''' </summary>
    Public Estrazioni As New List(Of Object)
    ''' <summary>
    ''' Read triggers use keys key, sql, ABBI and cond; write triggers use only sql and cond.
    ''' </summary>
    Public TriggerLettura As New List(Of Object)
    Public TriggerScrittura As New List(Of Object)
    Public Ripartitori As New JArray

    Public Sub New()

        ' Chiamata richiesta da Progettazione Finestre
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni successive all'InitializeComponent().
        ' Imposta il tema grafico della finestra
        LookAndFeel.SkinName = MMain.SkinFinestra

        ' Column 0 of each TipiTabelle row is the text offered in the type combo.
        For Each RigaTT As Object() In MMain.DB.TipiTabelle
            RepositoryItemComboBox3.Items.Add(RigaTT(0))
        Next

        ' Preselects the first table type, so TipiTabelle is expected to hold at least one row.
        row1.Properties.Value = MMain.DB.TipiTabelle(0)(0)

        ' The text from row5 is copied into most of the link rows below, so they all start with
        ' the same display value. row9 starts True, row11 starts at 25, and rows 24, 19, 20 and 25
        ' start empty.
        row5.Properties.Value = MMain.NT.TR("IMPOST")
        row6.Properties.Value = row5.Properties.Value
        row7.Properties.Value = row5.Properties.Value
        row8.Properties.Value = row5.Properties.Value
        row9.Properties.Value = True
        row10.Properties.Value = row5.Properties.Value
        row21.Properties.Value = row5.Properties.Value
        row11.Properties.Value = 25
        row13.Properties.Value = row5.Properties.Value
        row14.Properties.Value = row5.Properties.Value
        row15.Properties.Value = row5.Properties.Value
        row16.Properties.Value = row5.Properties.Value
        row17.Properties.Value = row5.Properties.Value
        row18.Properties.Value = row5.Properties.Value
        row22.Properties.Value = row5.Properties.Value

        row24.Properties.Value = ""
        row19.Properties.Value = ""
        row20.Properties.Value = ""
        row25.Properties.Value = ""

        BackColor = MMain.NT.ColoreSfondoFinestre
        TableLayoutPanel1.BackColor = MMain.NT.ColoreSfondoFinestre

        Text = MMain.NT.TR("TABLEPARAMETER")

        ' The confirm button's text depends on whether MMain.FM.PaginaOpzioni is set.
        If Not IsNothing(MMain.FM.PaginaOpzioni) Then
            SimpleButton4.Text = MMain.NT.TR("SAVE")
        Else
            SimpleButton4.Text = MMain.NT.TR("OK")
        End If

        SimpleButton1.Text = MMain.NT.TR("GUIDE")
        SimpleButton2.Text = MMain.NT.TR("GUIDE")

        category3.Properties.Caption = MMain.NT.TR("FEATURES")
        row1.Properties.Caption = MMain.NT.TR("TYPE")
        row5.Properties.Caption = MMain.NT.TR("ADDICTIONALTABLE")
        row8.Properties.Caption = MMain.NT.TR("EXTADDICTIONALTABLE")
        row7.Properties.Caption = MMain.NT.TR("MATHEXPRESSION")
        row9.Properties.Caption = MMain.NT.TR("SAVEMATHEXPRESSION")
        row10.Properties.Caption = MMain.NT.TR("READTRIGGER")
        row21.Properties.Caption = MMain.NT.TR("WRITETRIGGER")
        row12.Properties.Caption = MMain.NT.TR("ELIMINATED3")

        category2.Properties.Caption = MMain.NT.TR("STYLE")
        row.Properties.Caption = MMain.NT.TR("FIELDTITLE")
        row4.Properties.Caption = MMain.NT.TR("ACCESSORYTABLE")
        row11.Properties.Caption = MMain.NT.TR("HEIGHTROWCELL")
        row18.Properties.Caption = MMain.NT.TR("FORMATRULEGRID")
        row19.Properties.Caption = MMain.NT.TR("LINKGUIDE")
        row20.Properties.Caption = MMain.NT.TR("LINKGUIDEMOBILE")
        row25.Properties.Caption = MMain.NT.TR("FIELDIMAGE")

        category.Properties.Caption = MMain.NT.TR("CELLMOBILE")
        row2.Properties.Caption = MMain.NT.TR("FIELDSUBTITLE")
        row3.Properties.Caption = MMain.NT.TR("FIELDSVALUE")
        row6.Properties.Caption = MMain.NT.TR("FIELDSSEARCHORDER")

        category1.Properties.Caption = MMain.NT.TR("FUNCMANAGEMENT")
        row14.Properties.Caption = MMain.NT.TR("DUPLICABLEIN")
        row13.Properties.Caption = MMain.NT.TR("DOCUMENTSOSPEND")
        row15.Properties.Caption = MMain.NT.TR("MODIFIERSMASSIVE")
        row16.Properties.Caption = MMain.NT.TR("COMMENTSTABLE")
        row17.Properties.Caption = MMain.NT.TR("VALUEALLOCATORS")
        row22.Properties.Caption = MMain.NT.TR("STYLENOTIFICATIONS")
        row23.Properties.Caption = MMain.NT.TR("ACTIVEREMINDER")
        row24.Properties.Caption = MMain.NT.TR("GROUP")

        If Not MMain.NT.SuperU Then
            row19.Visible = False
            row20.Visible = False
            row24.Visible = False
        End If

        ' Rows 13, 23, 22 and 14 stay visible when either flag is True. For example, with
        ' VersionePro False and SuperU True, the test is True And False, which is False, so
        ' nothing is hidden.
        If Not MMain.NT.VersionePro And Not MMain.NT.SuperU Then
            row13.Visible = False
            row23.Visible = False
            row22.Visible = False
            row14.Visible = False
        End If
    End Sub

    Private Sub RepositoryItemHyperLinkEdit12_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit12.Click
        Dim F As New FTriggerW
        F.Text = MMain.NT.TR("WRITETRIGGERFORTABLE") + " " & Riga.Item("tablename")
        ' The editor receives this form's caption as its parent table name.
        F.NomeTabellaPadre = Text

        ' The editor gets the same list instance, not a copy. Clear runs only after the dialog has
        ' closed, and the list is refilled from the editor's data table rather than from the list
        ' itself.
        F.Trigger = TriggerScrittura
        F.ShowDialog()

        If F.TriggerCorretti Then
            TriggerScrittura.Clear()
            For Each R As DataRow In F.CTabella1.TabellaDati.Rows
                ' Rows in the Deleted state are skipped: ADO.NET throws when reading a deleted
                ' row's current values through Item.
                If R.RowState <> DataRowState.Deleted Then
                    Dim D As New Dictionary(Of String, Object)
                    D.Add("sql", R.Item("stringasql"))
                    ' The condizioni column holds JSON text, which is parsed back into a list so
                    ' that cond is stored as structured data rather than as a string.
                    D.Add("cond", JsonConvert.DeserializeObject(Of List(Of Object))(R.Item("condizioni")))
                    TriggerScrittura.Add(D)
                End If
            Next
        End If
    End Sub

    Private Sub RepositoryItemHyperLinkEdit5_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit5.Click
        Dim F As New FTrigger
        F.Text = MMain.NT.TR("READTRIGGERFORTABLE") + " " & Riga.Item("tablename")
        F.NomeTabellaPadre = Text

        F.Trigger = TriggerLettura
        F.ShowDialog()

        If F.TriggerCorretti Then
            TriggerLettura.Clear()
            For Each R As DataRow In F.CTabella1.TabellaDati.Rows
                If R.RowState <> DataRowState.Deleted Then
                    Dim D As New Dictionary(Of String, Object)
                    D.Add("key", R.Item("nomecampo"))
                    D.Add("sql", R.Item("stringasql"))
                    ' abbinamenti and condizioni are both JSON text, parsed into lists. nomecampo
                    ' becomes the trigger's key.
                    D.Add("ABBI", JsonConvert.DeserializeObject(Of List(Of Object))(R.Item("abbinamenti")))
                    D.Add("cond", JsonConvert.DeserializeObject(Of List(Of Object))(R.Item("condizioni")))
                    TriggerLettura.Add(D)
                End If
            Next
        End If
    End Sub

    Private Sub RepositoryItemHyperLinkEdit4_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit4.Click
        Dim F As New FEstrazioni

        F.Text = MMain.NT.TR("EXTRACTIONSFORTABLE") + " " & Riga.Item("tablename")
        F.RigaTabella = Riga

        ' For table type number 4, the name made from tablename plus SuffissoRighe, lowercased, is
        ' added to TabelleAggiuntive unless an entry already matches it case-insensitively.
        If MMain.DB.TipiTabelleTONumero(row1.Properties.Value) = 4 Then
            Dim TrovatoAd As Boolean = False
            Dim Nome As String = LCase(Riga.Item("tablename") & MMain.NT.SuffissoRighe)

            For Each T As JValue In TabelleAggiuntive
                If LCase(T.Value) = Nome Then
                    TrovatoAd = True
                    Exit For
                End If
            Next

            If Not TrovatoAd Then
                TabelleAggiuntive.Add(Nome)
            End If
        End If

        F.TabelleAggiuntive = TabelleAggiuntive

        If MMain.DB.TipiTabelleTONumero(row1.Properties.Value) = 4 Then
            ' The match is case-insensitive, like the search above, and only the first matching
            ' entry is removed.
            TabelleAggiuntive.Remove(TabelleAggiuntive.FirstOrDefault(Function(T) LCase(T.ToString) = LCase(Riga.Item("tablename") & MMain.NT.SuffissoRighe)))
        End If

        F.Estrazioni = Estrazioni

        F.ShowDialog()

        ' The extraction list is replaced only when the editor reports its extractions as correct.
        If F.EstrazioniCorrette Then
            Dim DT As DataTable = F.CTabella1.TabellaDati
            Estrazioni.Clear()
            For Each R As DataRow In DT.Rows
                If R.RowState <> DataRowState.Deleted Then
                    Dim D As New Dictionary(Of String, Object)
                    D.Add("FROM", CStr(R.Item("tabellaaggiuntiva")))
                    D.Add("TO", CStr(R.Item("tabella")))
                    ' cancella is stored as an Integer under R, and tabellaaggiuntiva and tabella
                    ' are stored as strings.
                    D.Add("R", CInt(R.Item("cancella")))
                    D.Add("ABBI", JsonConvert.DeserializeObject(Of List(Of Object))(R.Item("abbinamenti")))
                    Estrazioni.Add(D)
                End If
            Next
        End If
    End Sub

    Private Sub RepositoryItemHyperLinkEdit3_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit3.Click
        Dim F As New FEspressioni

        F.Text = MMain.NT.TR("EXPRESSIONSFORTABLE") + " " + Text

        ' The module type comes from the text currently chosen in the type combo, even if it has
        ' not been confirmed yet.
        Dim TipoMod As CDati.TipoModulo = MMain.DB.TipiModuliTONumero(row1.Properties.Value)
        ' The serialized settings are written into Riga while the editor is open, so the expression
        ' editor reads the current type and options; the stored text comes back afterwards, so that
        ' OK still sees the changes.
        Dim ParamSalvato As Object = Riga.Item("param")
        Riga.Item("param") = JsonConvert.SerializeObject(PreparaDizionario(TipoMod))

        F.RigaTabella = Riga
        F.ShowDialog()
        Riga.Item("param") = ParamSalvato

        If F.EspressioniCorrette Then
            Dim ListaEspr As New List(Of Object)
            ' Rows are read from the grid's DataSource, which is assumed to be a DataTable.
            Dim DT As DataTable = F.CTabella1.Griglia.DataSource

            For Each R As DataRow In DT.Rows
                If R.RowState <> DataRowState.Deleted Then
                    Dim D As New Dictionary(Of String, String)
                    ' Both the field name and the expression are lowercased before being stored.
                    D.Add("key", LCase(R.Item("nomecampo")))
                    D.Add("exp", LCase(R.Item("valori")))
                    ListaEspr.Add(D)
                End If
            Next
            ' Unlike triggers and extractions, expressions are written straight into Riga as JSON
            ' text of key/exp pairs, and NN is set True alongside them.
            Riga.Item("NN") = True
            Riga.Item("expressions") = JsonConvert.SerializeObject(ListaEspr)
        End If
    End Sub
End Class
