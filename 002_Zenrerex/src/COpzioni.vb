Imports System.Data.OleDb

''' <summary>
''' The options page that FMain.ApriOpzioni opens in a tab: the card of the system's info record
''' (Info) and the option panels, each on its own page. FMain's save loop saves Info and then the
''' changed panels of PannelliOpzioni, in their order (the categories first, so that the panels that
''' show categories are brought in step before they are saved).
''' </summary>
Partial Friend Class COpzioni

    Public PaginaTAB As DevExpress.XtraTab.XtraTabPage = Nothing
    ''' <summary>The card of the "info" table's one record (the system's own data).</summary>
    Public Info As IDettaglio = Nothing
    Public ReadOnly PannelliOpzioni As New List(Of IOpzioni)

    Public Sub New()
        InitializeComponent()
        PannelliOpzioni.AddRange(New IOpzioni() {CEditorCategorie1, CEditorTabelle1, CElencoStampe1, CEditorUtenti1, CEditorScript1, CEditorScriptLUA1, CEditorModuli1})
        Me.BackColor = NT.ColoreSfondo
        XtraTabPage1.Text = NT.TR("INFO")
        XtraTabPage2.Text = NT.TR("TABLES")
        XtraTabPage3.Text = NT.TR("PRINTS")
        XtraTabPage4.Text = NT.TR("CATEGORIES")
        XtraTabPage5.Text = NT.TR("USERS")
        XtraTabPage6.Text = NT.TR("TREES")
        XtraTabPage7.Text = NT.TR("SCRIPT")
        XtraTabPage8.Text = NT.TR("SCRIPTLUA")
        XtraTabPage9.Text = NT.TR("DATABASES")
        XtraTabPage10.Text = NT.TR("IMPORT")
        XtraTabPage11.Text = NT.TR("FORMS")
    End Sub

    ''' <summary>
    ''' Loads (or loads again, after a sync or a package) every panel the user may see; the
    ''' administrators' panels only with admin options. The info card is built again unless it holds
    ''' changes.
    ''' </summary>
    Public Function CaricaOpzioni(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Not CEditorDataBase1.CaricaDataBase(errore) Then Return False
            If Not CEditorUtenti1.CaricaUtenti(errore) Then Return False
            If IsNothing(Info) OrElse Not Info.MODATT Then
                If Not IsNothing(Info) Then CType(Info, Control).Dispose()
                Dim Riga As DataTable = NT.Sistema.Tabella("SELECT gguid FROM [info]")
                Info = FM.CaricaDettaglioMobile("info", If(Riga.Rows.Count > 0, Riga.Rows(0)("gguid").ToString, ""), errore)
                If IsNothing(Info) Then Return False
                CType(Info, Control).Dock = DockStyle.Fill
                XtraTabPage1.Controls.Add(CType(Info, Control))
            End If
            If Not NT.Sistema.OpzioniAdmin Then Return True
            If Not CEditorCategorie1.CaricaCategorie(errore) Then Return False
            If Not CEditorTabelle1.CaricaTabelle(errore) Then Return False
            If Not CElencoStampe1.CaricaStampe(errore) Then Return False
            If Not CEditorAlberi1.CaricaAlberi(errore) Then Return False
            If Not CEditorScript1.CaricaScript(errore) Then Return False
            If Not CEditorScriptLUA1.CaricaScript(errore) Then Return False
            If Not CEditorModuli1.CaricaModuli(errore) Then Return False
        Catch ex As Exception
            errore.CodiceErrore = "E186"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows the pages the user's rights allow: with basic options only the users' page (the user's
    ''' own password) and the databases; the panels left out are not loaded and not asked to save.
    ''' </summary>
    Public Sub ImpostaOpzioni()
        If Not NT.Sistema.OpzioniAdmin Then
            For Each Pagina As DevExpress.XtraTab.XtraTabPage In {XtraTabPage1, XtraTabPage2, XtraTabPage3, XtraTabPage4, XtraTabPage6, XtraTabPage7, XtraTabPage8, XtraTabPage10, XtraTabPage11}
                XtraTabControl1.TabPages.Remove(Pagina)
            Next
            PannelliOpzioni.Clear()
            PannelliOpzioni.Add(CEditorUtenti1)
        End If
        XtraTabControl1.SelectedTabPage = XtraTabControl1.TabPages(0)
    End Sub

    ''' <summary>The categories changed: the panels that offer them take the new list.</summary>
    Private Sub CEditorCategorie1_CategorieAggiornate() Handles CEditorCategorie1.CategorieAggiornate
        If Not CEditorUtenti1.AggiornaCategorieUtenti(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
        If Not CEditorScriptLUA1.AggiornaCategorieUtenti(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
        If Not CEditorTabelle1.AggiornaCategorieUtenti(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
        If Not CElencoStampe1.AggiornaCategorieUtenti(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
        If Not CEditorModuli1.AggiornaCategorieUtenti(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    ''' <summary>
    ''' Runs a statement with its values as the markers @p0, @p1... (in their order: SQL Server takes
    ''' them as "?"), on the open system, and marks the data for the sync as CSistema.EseguiSQL does.
    ''' </summary>
    Friend Shared Function EseguiSQL(SQL As String, Valori As Object(), ByRef errore As CPocketSell.CErrore, SottoCodice As String) As Boolean
        errore.Reset()
        Try
            Using Comando As OleDbCommand = NT.Sistema.ComandoSQL(SQL, Valori)
                Comando.ExecuteNonQuery()
            End Using
            DB.DASINCRONIZZARE = True
        Catch ex As Exception
            errore.CodiceErrore = "E152-" & SottoCodice
            errore.MessaggioErrore = ex.Message & " (" & SQL & ")"
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' INSERTs a row: the system columns every table carries (a new gguid, the next ind, now, the
    ''' user, the rest empty) with the given values in place of theirs.
    ''' </summary>
    Friend Shared Function InserisciRiga(NomeTabella As String, Valori As Dictionary(Of String, Object), ByRef errore As CPocketSell.CErrore, SottoCodice As String) As Boolean
        Dim Campi As New Dictionary(Of String, Object) From {{"gguid", Guid.NewGuid.ToString}, {"tid", NT.NTID}, {"eli", 0}, {"arc", 0}, {"ut", NT.Sistema.NomeUtente},
            {"uta", ""}, {"exp", ""}, {"gguidp", ""}, {"ind", CInt(DB.RecuperaIND(NomeTabella, NT.Sistema))}, {"tap", ""}, {"dsp", ""}, {"dsc", ""}, {"dsq1", 0}, {"dsq2", 0},
            {"utc", NT.Sistema.NomeUtente}, {"tidc", NT.NTID}}
        For Each K As String In Valori.Keys
            Campi(K) = Valori(K)
        Next
        Dim Nomi As List(Of String) = Campi.Keys.ToList
        Return EseguiSQL("INSERT INTO " & NomeTabella & " ([" & String.Join("],[", Nomi) & "]) VALUES (" & String.Join(",", Nomi.Select(Function(N, I) "@p" & I)) & ")", Campi.Values.ToArray, errore, SottoCodice)
    End Function

    ''' <summary>Holds the categories the panels' names were read under (set by CEditorCategorie before it loads the new list), for GeneraStringaCategorieUtenti.</summary>
    Friend Shared CategoriePrecedenti As New CSistema

    ''' <summary>
    ''' After the categories changed: each column of Colonne is read again against the new list (the
    ''' row and the panel are marked changed). A cell that still shows the names of its column of
    ''' Maschere (the stored mask) under the previous list loses the bits of the deleted categories
    ''' from that mask and shows its names; another keeps those of its names that are still in the
    ''' list. The grid's category editors offer the new list. The bitwise values follow from changed
    ''' names when the rows are saved.
    ''' </summary>
    Friend Shared Function AggiornaCategorie(CT As CTabella, Colonne As String(), Maschere As String(), ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        If IsNothing(CT.TabellaDati) Then Return True
        Dim Eliminate As Long = 0
        For Each Categoria As CDati.DatCategoriaBitWise In CategoriePrecedenti.CategorieUtenti
            If Not NT.Sistema.CategorieUtenti.Contains(Categoria) Then Eliminate = Eliminate Or CLng(Categoria.Indicebitwise)
        Next
        Try
            CT.VistaGriglia.CloseEditor()
            CT.VistaGriglia.PostEditor()
            CT.VistaGriglia.BeginDataUpdate()
            For Each R As DataRow In CT.TabellaDati.Rows
                If R.RowState = DataRowState.Deleted Then Continue For
                For i As Integer = 0 To Colonne.Length - 1
                    Dim C As String = Colonne(i), M As String = Maschere(i)
                    Dim Invariata As Boolean = R(C).ToString = DB.GeneraStringaCategorieUtenti(CategoriePrecedenti, R(M))
                    If Invariata AndAlso (CLng(R(M)) And Eliminate) <> 0 Then R(M) = CLng(R(M)) And Not Eliminate
                    Dim Testo As String = DB.GeneraStringaCategorieUtenti(NT.Sistema, If(Invariata, R(M), DB.GeneraBitWiseCategorieUtenti(NT.Sistema, R(C).ToString)))
                    If Testo <> R(C).ToString Then
                        R(C) = Testo
                        R("NN") = True
                        CT.MODATT = True
                    End If
                Next
            Next
            For Each Editor As Object In CT.VistaGriglia.GridControl.RepositoryItems
                Dim Elenco = TryCast(Editor, DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit)
                If IsNothing(Elenco) OrElse Elenco.Tag <> "##categorieutenti##" Then Continue For
                Elenco.Items.Clear()
                For Each Categoria As CDati.DatCategoriaBitWise In NT.Sistema.CategorieUtenti
                    Elenco.Items.Add(Categoria.NomeCategoria)
                Next
            Next
            CT.VistaGriglia.EndDataUpdate()
        Catch ex As Exception
            errore.CodiceErrore = "E187"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
