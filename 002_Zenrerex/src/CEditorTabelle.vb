Imports DevExpress.XtraEditors.Repository

''' <summary>
''' The tables and their fields: so_tables on the left (label and the categories that may see, edit,
''' delete and sync each table; its parameters in FTabella), so_fields of the focused table on the
''' right (labels, required, shown as a column, order). Tables and fields are created and deleted at
''' once through the data layer; the edits in the grids are written by Salva.
''' </summary>
Friend Class CEditorTabelle
    Implements IOpzioni

    ''' <summary>The t* columns of the tables' grid: category names of the bitwise columns SalvaRigaTabella writes.</summary>
    Private ReadOnly ColonneCategorie As String() = {"tvisualizzabile", "teditabile", "teliminabile", "tscaricabile_si", "tscaricabile_sel"}
    ''' <summary>
    ''' Index-aligned with ColonneCategorie: PreparaRiga turns bit column i of a so_tables row into
    ''' the category names of text column i, and AggiornaCategorieUtenti passes both arrays as
    ''' pairs, so the two must keep the same length and order.
    ''' </summary>
    Private ReadOnly ColonneBit As String() = {"displayable", "editable", "eliminable", "syncyes", "syncsel"}
    ''' <summary>
    ''' Name of the table whose fields CTabella2 holds, "" when none; the focus handler skips
    ''' reloading while it matches, and the field buttons do nothing while it is empty.
    ''' </summary>
    Private NomeTabellaCampi As String = ""

    Public Sub New()
        InitializeComponent()
        Me.BackColor = NT.ColoreSfondo
        TableLayoutPanel1.BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
        CTabella2.Sfondo = NT.ColoreSfondo
    End Sub

    Public ReadOnly Property MODATT As Boolean Implements IOpzioni.MODATT
        Get
            ' Each grid counts as changed through its own flag or through any live row whose NN
            ' column is True; a grid with no data yet is skipped.
            For Each CT As CTabella In {CTabella1, CTabella2}
                If IsNothing(CT.TabellaDati) Then Continue For
                If CT.MODATT Then Return True
                For Each R As DataRow In CT.TabellaDati.Rows
                    If R.RowState <> DataRowState.Deleted AndAlso R("NN") = True Then Return True
                Next
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Non-editable columns get the disabled background colour; on failure the call returns Nothing
    ''' with errore filled, which every caller turns into a False result.
    ''' </summary>
    Private Function Colonna(CT As CTabella, Tipo As CDati.TipoCampo, Nome As String, Etichetta As String, Larghezza As Integer, Editabile As Boolean, ByRef errore As CPocketSell.CErrore) As DevExpress.XtraGrid.Columns.GridColumn
        Return DB.AggiungiColonnaGriglia(NT.Sistema, CT.VistaGriglia, CT, New CDati.CCampo(Tipo, Nome, Etichetta, Larghezza, NT.ColoreTestoColonna, If(Editabile, NT.ColoreSfondoColonna, NT.ColoreDisattivatoCampo)), Editabile, errore, True)
    End Function

    Private Sub ImpostaGriglia(CT As CTabella)
        CT.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
        CT.VistaGriglia.OptionsCustomization.AllowFilter = False
        CT.VistaGriglia.OptionsCustomization.AllowSort = False
        CT.VisualizzaBottoniSettaggi = False
        CT.VisualizzaBottoneTabella = False
        CT.VisualizzaBottoneGuida = True
    End Sub

    ''' <summary>Lists the tables (the system's so_ and lo_ ones only for super users) and the fields of the first.</summary>
    Public Function CaricaTabelle(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' Columns are built only on the first call, while the column set is empty; later calls
            ' only reload the data.
            If CTabella1.VistaGriglia.Columns.Count = 0 Then
                ImpostaGriglia(CTabella1)
                ImpostaGriglia(CTabella2)
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
                If IsNothing(Colonna(CTabella1, CDati.TipoCampo.Testo, "tablename", NT.TR("TABLENAME"), 150, False, errore)) Then Return False
                If IsNothing(Colonna(CTabella1, CDati.TipoCampo.Testo, "tablelabel", NT.TR("DESCRIPTION"), 150, True, errore)) Then Return False
                ' Index-aligned with ColonneCategorie, so column i gets label i.
                Dim Etichette As String() = {"PERMVIEW", "PERMEDIT", "PERMDELETE", "PERMSYNC", "PERMSYNCSEL"}
                For i As Integer = 0 To ColonneCategorie.Length - 1
                    If IsNothing(Colonna(CTabella1, CDati.TipoCampo.CategorieUtenti, ColonneCategorie(i), NT.TR(Etichette(i)), 110, True, errore)) Then Return False
                Next
                Dim Parametri As DevExpress.XtraGrid.Columns.GridColumn = Colonna(CTabella1, CDati.TipoCampo.LinkImpostazioni, "tparametri", NT.TR("PARAMETER"), 80, True, errore)
                If IsNothing(Parametri) Then Return False
                ' The hyperlink column and a double click both open the parameters of the focused
                ' row.
                AddHandler CType(Parametri.ColumnEdit, RepositoryItemHyperLinkEdit).Click, AddressOf ApriParametri

                If IsNothing(Colonna(CTabella2, CDati.TipoCampo.Testo, "fieldname", NT.TR("FIELDNAME"), 120, False, errore)) Then Return False
                If IsNothing(Colonna(CTabella2, CDati.TipoCampo.Testo, "tipocampo", NT.TR("TYPE"), 100, False, errore)) Then Return False
                If IsNothing(Colonna(CTabella2, CDati.TipoCampo.Testo, "fieldlabel", NT.TR("FIELDLABEL"), 120, True, errore)) Then Return False
                If IsNothing(Colonna(CTabella2, CDati.TipoCampo.Testo, "fieldlabel2", NT.TR("FIELDLABEL2"), 120, True, errore)) Then Return False
                If IsNothing(Colonna(CTabella2, CDati.TipoCampo.Check, "obligatory", NT.TR("REQUIRED"), 60, True, errore)) Then Return False
                If IsNothing(Colonna(CTabella2, CDati.TipoCampo.Check, "viewcolumn", NT.TR("VIEWCOLUMN"), 60, True, errore)) Then Return False
            End If

            Dim T As DataTable = NT.Sistema.Tabella("SELECT * FROM so_tables ORDER BY tablename")
            ' The display columns are added to the queried table itself, so they exist only in
            ' memory.
            For Each C As String In ColonneCategorie.Concat({"tparametri"})
                T.Columns.Add(C, GetType(String))
            Next
            T.Columns.Add("DD", GetType(Integer))
            ' The loop runs over a copied list because rows are removed from T.Rows inside it,
            ' which a For Each over the live collection would not allow.
            For Each R As DataRow In T.Rows.Cast(Of DataRow).ToList
                Dim Nome As String = LCase(R("tablename").ToString)
                ' Names are compared in lower case, so a table named "SO_Users" is hidden from a
                ' user who is not super just like "so_users".
                If Not NT.SuperU AndAlso (Mid(Nome, 1, 3) = "so_" Or Mid(Nome, 1, 3) = "lo_") Then
                    T.Rows.Remove(R)
                    Continue For
                End If
                PreparaRiga(R)
            Next
            CTabella1.TabellaDati = T
            For Each R As DataRow In T.Rows
                ' The deleted tables (eli, shown in FTabella) keep their colour.
                R("CC") = R("eli")
            Next
            ' The grid's focused row after binding picks the fields shown; with no rows it is
            ' Nothing and CaricaCampi queries with an empty table name.
            CaricaCampi(CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle), errore)
        Catch ex As Exception
            errore.CodiceErrore = "E190"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>The grid's own columns of a so_tables row.</summary>
    Private Sub PreparaRiga(R As DataRow)
        For i As Integer = 0 To ColonneCategorie.Length - 1
            R(ColonneCategorie(i)) = DB.GeneraStringaCategorieUtenti(NT.Sistema, R(ColonneBit(i)))
        Next
        R("tparametri") = NT.TR("IMPOST")
        R("DD") = 0
    End Sub

    ''' <summary>The fields of a table; the changes made to the fields shown before are written first.</summary>
    Private Function CaricaCampi(RigaTabella As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean
        ' Pending edits of the fields shown are written before the grid is replaced; if that fails
        ' the old fields and NomeTabellaCampi stay as they are.
        If Not SalvaCampi(errore) Then Return False
        NomeTabellaCampi = If(IsNothing(RigaTabella), "", RigaTabella("tablename").ToString)
        Dim T As DataTable = NT.Sistema.Tabella("SELECT * FROM so_fields WHERE tablename=@p0 ORDER BY ind", {NomeTabellaCampi})
        T.Columns.Add("tipocampo", GetType(String))
        ' Each value's element 0 is the type code, so the lookup runs backwards from code to name;
        ' a code with no entry gives the default pair, whose Nothing key becomes "".
        Dim Tipi As Dictionary(Of String, Object()) = DB.ElencoTipoCampi(True)
        For Each R As DataRow In T.Rows
            R("tipocampo") = If(Tipi.FirstOrDefault(Function(K) K.Value(0) = R("fieldtype")).Key, "")
        Next
        CTabella2.TabellaDati = T
        Return True
    End Function

    Private Sub CTabella1_CambioFocusRiga(Tabella As CTabella, Riga As DataRow) Handles CTabella1.CambioFocusRiga
        ' Re-focusing a row of the table already shown reloads nothing; a Nothing row always
        ' reloads, clearing the fields.
        If Not IsNothing(Riga) AndAlso Riga("tablename").ToString = NomeTabellaCampi Then Exit Sub
        If Not CaricaCampi(Riga, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    Private Sub CTabella1_DoppioClickRiga(Sender As CTabella, Riga As DataRow) Handles CTabella1.DoppioClickRiga
        ' The row passed is not used: ApriParametri works on the focused row.
        ApriParametri(Sender, EventArgs.Empty)
    End Sub

    ''' <summary>The table's parameters in FTabella, which saves through Salva (or deletes the table).</summary>
    Private Sub ApriParametri(sender As Object, e As EventArgs)
        ' Closing and posting the editor writes a cell still being edited into the row before
        ' FTabella reads it.
        CTabella1.VistaGriglia.CloseEditor()
        CTabella1.VistaGriglia.PostEditor()
        Dim Riga As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
        If IsNothing(Riga) Then Exit Sub
        Dim F As New FTabella
        F.DaEditor = True
        F.RigaTabella = Riga
        F.SimpleButton1.Text = NT.TR("DELETE")
        F.ShowDialog()
        ' A rows table made for a document arrives without the grid's own columns.
        For Each R As DataRow In CTabella1.TabellaDati.Rows
            If R.RowState <> DataRowState.Deleted AndAlso IsDBNull(R("tparametri")) Then PreparaRiga(R)
        Next
    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "AGGIUNGI"
                ' The name as typed is the table's label; CreaTabella stores the name in lower case.
                Dim Nome As String = Trim(NT.CINPUT(NT.TR("INSERTNEWNAMETABLE"), "", False))
                ' An empty or cancelled input ends without a message.
                If Nome = "" Then Exit Sub
                If NT.IsNomeVietato(Nome) Then
                    FM.VisualizzaErrore(NT.TR("NAMENOTALLOWED"))
                    Exit Sub
                End If
                ' OrElse keeps the base tables from being reloaded when creation failed.
                If Not DB.CreaTabella(Nome, NT.Sistema, Errore, False) OrElse Not DB.CaricaTabelleBase(NT.Sistema, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                ' The row is fetched by the lower-cased name because that is how CreaTabella
                ' stores it.
                Dim Nuova As DataTable = NT.Sistema.Tabella("SELECT * FROM so_tables WHERE tablename=@p0", {LCase(Nome)})
                If Nuova.Rows.Count = 0 Then Exit Sub
                CTabella1.VistaGriglia.BeginDataUpdate()
                Dim R As DataRow = CTabella1.TabellaDati.NewRow
                ' Both tables come from SELECT * on so_tables, so every column of Nuova exists in
                ' the grid's table.
                For Each C As DataColumn In Nuova.Columns
                    R(C.ColumnName) = Nuova.Rows(0)(C.ColumnName)
                Next
                ' NN False keeps the new row out of MODATT and Salva, since the table is already
                ' in the database; CC 0 gives it the normal colour.
                R("NN") = False
                R("CC") = 0
                PreparaRiga(R)
                CTabella1.TabellaDati.Rows.Add(R)
                CTabella1.VistaGriglia.EndDataUpdate()
                CTabella1.VistaGriglia.FocusedRowHandle = CTabella1.VistaGriglia.GetRowHandle(CTabella1.TabellaDati.Rows.IndexOf(R))
            Case "ELIMINA"
                Dim Riga As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
                If IsNothing(Riga) Then Exit Sub
                ' A False result with an empty message ends without showing anything.
                If Not DB.PreEliminaTabella(NT.Sistema, Riga, Errore) Then
                    If Errore.MessaggioErrore <> "" Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                DB.CaricaTabelleBase(NT.Sistema, Errore)
                ' The fields grid is emptied and its name cleared before the row goes, so
                ' SalvaCampi, called by the CaricaCampi below, finds no data and writes nothing
                ' for the deleted table.
                CTabella2.TabellaDati = Nothing
                NomeTabellaCampi = ""
                CTabella1.VistaGriglia.BeginDataUpdate()
                ' Rows.Remove takes the row out of the table entirely, so Salva never sees it as a
                ' deleted row.
                CTabella1.TabellaDati.Rows.Remove(Riga)
                CTabella1.VistaGriglia.EndDataUpdate()
                CaricaCampi(CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle), Errore)
        End Select
    End Sub

    Private Sub CTabella2_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella2.EventoBottonePremuto
        ' Fields can be added or deleted only while a table's fields are shown.
        If NomeTabellaCampi = "" Then Exit Sub
        Select Case Verbo
            Case "AGGIUNGI"
                Dim Tipi As Dictionary(Of String, Object()) = DB.ElencoTipoCampi()
                Dim Elenco As List(Of String) = Tipi.Keys.ToList
                Elenco.Sort()
                Dim F As New FSceltaSuVGriglia
                F.Text = NT.TR("FIELD")
                F.AggiungiRiga(NT.TR("FIELDNAME"), "NOME", FSceltaSuVGriglia.TipoRiga.Testo, "")
                F.AggiungiRigaElenco(NT.TR("TYPE"), "TIPO", Elenco)
                ' The preselected type is the translation of TEXT; ControllaNuovoCampo accepts it
                ' only if it is one of Tipi's keys.
                F.Valore("TIPO") = NT.TR("TEXT")
                AddHandler F.ControllaValori, AddressOf ControllaNuovoCampo
                F.ShowDialog()
                If F.ChiusoConX Then Exit Sub
                ' The field name is stored trimmed and in lower case, and the label starts equal
                ' to it; e.g. " Price " becomes "price".
                Dim Nome As String = LCase(Trim(F.Valore("NOME")))
                Dim Campo As New CDati.CCampo(CType(Tipi(F.Valore("TIPO"))(0), CDati.TipoCampo), NomeTabellaCampi, Nome, Nome)
                ' Pending field edits are saved, then the type's parameters are created (which may
                ' open a dialog or write a list or a counter row), then the field; the first
                ' failure stops the rest, and an empty message, as from a parameters dialog closed
                ' with X, shows nothing.
                If Not SalvaCampi(Errore) OrElse Not ParametriNuovoCampo(Campo, Errore) OrElse Not DB.SalvaCampo(Campo, NT.Sistema, Errore) Then
                    If Errore.MessaggioErrore <> "" Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                NomeTabellaCampi = ""
                ' Reloading from so_fields shows the new field in its stored order.
                CaricaCampi(CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle), Errore)
            Case "ELIMINA"
                Dim Riga As DataRow = CTabella2.VistaGriglia.GetDataRow(CTabella2.VistaGriglia.FocusedRowHandle)
                If IsNothing(Riga) Then Exit Sub
                If Not DB.PreEliminaCampo(NT.Sistema, Riga, Errore) Then
                    If Errore.MessaggioErrore <> "" Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                DB.CaricaTabelleBase(NT.Sistema, Errore)
                CTabella2.VistaGriglia.BeginDataUpdate()
                ' As with tables, the row leaves the grid only after the data layer has accepted
                ' the deletion.
                CTabella2.TabellaDati.Rows.Remove(Riga)
                CTabella2.VistaGriglia.EndDataUpdate()
        End Select
    End Sub

    ''' <summary>
    ''' What a new field's type reads from its parameters: a tree's root (TREE) or a sub-table's table
    ''' (ntab), picked in a dialog (False, with no message, when it is closed with X); a new list
    ''' (glist) of a List, Check list or List of states; a new row of so_counters (gcounter) that
    ''' starts from 0 with no mask.
    ''' </summary>
    Private Function ParametriNuovoCampo(Campo As CDati.CCampo, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Select Case Campo.TipoCampo
            Case CDati.TipoCampo.Albero, CDati.TipoCampo.SottoTabella
                Dim Albero As Boolean = Campo.TipoCampo = CDati.TipoCampo.Albero
                Dim Scelte As New SortedDictionary(Of String, String)
                If Albero Then
                    ' Scelte maps the text shown to the value stored: a root's Value is shown and
                    ' its Key stored; being sorted, it also orders the list, and roots with the
                    ' same text keep only the last.
                    For Each Radice In DB.ElencoAlberi(NT.Sistema)
                        Scelte(Radice.Value) = Radice.Key
                    Next
                Else
                    For Each N As String In NT.Sistema.ListaTabelle
                        ' The field's own table is never offered, and so_ and lo_ tables only to
                        ' super users, the same rule CaricaTabelle applies.
                        If N <> Campo.NomeTabella AndAlso (NT.SuperU OrElse Not (LCase(Mid(N, 1, 3)) = "so_" Or LCase(Mid(N, 1, 3)) = "lo_")) Then Scelte(N) = N
                    Next
                End If
                Dim F As New FSceltaSuVGriglia
                F.Text = NT.TR("FIELD") & " " & Campo.NomeCampo
                F.AggiungiRigaElenco(NT.TR(If(Albero, "TREE", "TABLE")), "ORIGINE", Scelte.Keys.ToList)
                AddHandler F.ControllaValori, Sub(S As FSceltaSuVGriglia)
                                                  ' The dialog accepts only a value that is one of
                                                  ' Scelte's keys; a missing value is read as "".
                                                  S.ValoriControllati = Scelte.ContainsKey(If(S.Valore("ORIGINE"), "").ToString)
                                                  If Not S.ValoriControllati Then FM.VisualizzaErrore(NT.TR(If(Albero, "SELECTTREE", "SELECTTABLE")))
                                              End Sub
                F.ShowDialog()
                ' errore was reset above, so the caller gets False with no message.
                If F.ChiusoConX Then Return False
                ' Trees store the chosen root under TREE, sub-tables the chosen table under ntab.
                Campo.Parametri(If(Albero, "TREE", "ntab")) = Scelte(F.Valore("ORIGINE").ToString)
            Case CDati.TipoCampo.Elenco, CDati.TipoCampo.ElencoCheck, CDati.TipoCampo.ElencoStati
                ' The list is named after the field, e.g. "orders.status" for field status of
                ' table orders; an empty result means CreaLista failed and left its error in
                ' errore.
                Campo.Parametri("glist") = DB.CreaLista(NT.Sistema, Campo.NomeTabella & "." & Campo.NomeCampo, errore)
                If Campo.Parametri("glist") = "" Then Return False
            Case CDati.TipoCampo.ContatoreGlobale
                ' The same new guid links the field's gcounter parameter to the so_counters row,
                ' whose label is the field's label; the insert's result is the function's result.
                Campo.Parametri("gcounter") = Guid.NewGuid.ToString
                Return COpzioni.InserisciRiga("so_counters", New Dictionary(Of String, Object) From {
                    {"gguid", Campo.Parametri("gcounter")}, {"countervalue", 0}, {"countermask", ""}, {"counterlabel", Campo.EtichettaCampo}}, errore, "274")
        End Select
        Return True
    End Function

    Private Sub ControllaNuovoCampo(F As FSceltaSuVGriglia)
        Dim Nome As String = Trim(If(F.Valore("NOME"), "").ToString)
        ' Cleared first, so every failing branch leaves the dialog's values unaccepted; the name
        ' is checked before the type.
        F.ValoriControllati = False
        If Nome = "" OrElse NT.IsNomeVietato(Nome) Then
            FM.VisualizzaErrore(NT.TR("NAMENOTALLOWED"))
        ElseIf Not DB.ElencoTipoCampi().ContainsKey(If(F.Valore("TIPO"), "").ToString) Then
            FM.VisualizzaErrore(NT.TR("WRONGFIELD"))
        Else
            F.ValoriControllati = True
        End If
    End Sub

    Private Sub CTabella1_PremutoGuida(sender As Object) Handles CTabella1.PremutoGuida, CTabella2.PremutoGuida
        ' Shared by the guide buttons of both grids.
        If Not NT.LinkRedirect("table", Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    ''' <summary>The changed fields of the table shown: their definition, and their labels in the mobile layouts.</summary>
    Private Function SalvaCampi(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        ' With no fields loaded there is nothing to write.
        If IsNothing(CTabella2.TabellaDati) Then Return True
        CTabella2.VistaGriglia.CloseEditor()
        CTabella2.VistaGriglia.PostEditor()
        For Each R As DataRow In CTabella2.TabellaDati.Rows
            ' Only live rows flagged NN are written; deleted fields have already left the database
            ' through PreEliminaCampo.
            If R.RowState = DataRowState.Deleted OrElse R("NN") <> True Then Continue For
            Dim Campo As CDati.CCampo = DB.CreaCCampo(R)
            If Not DB.SalvaCampo(Campo, NT.Sistema, errore, False, True) Then Return False
            If Not DB.AggiornaEtichetteSchemiMobili(NT.Sistema, Campo.NomeTabella, Campo.NomeCampo, Campo.EtichettaCampo, Campo.EtichettaCampo2, errore) Then Return False
            ' NN is cleared only after both writes succeed, so a failure leaves this row and the
            ' later ones flagged for the next save.
            R("NN") = False
        Next
        ' The grid's flag is cleared only when every changed row was written.
        CTabella2.MODATT = False
        Return True
    End Function

    ''' <summary>Writes the changed tables (SalvaRigaTabella turns the category names into masks) and fields.</summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IOpzioni.Salva
        errore.Reset()
        Try
            CTabella1.VistaGriglia.CloseEditor()
            CTabella1.VistaGriglia.PostEditor()
            For Each R As DataRow In CTabella1.TabellaDati.Rows
                ' Table rows are written first, then the fields, and only then is the tables' grid
                ' flag cleared and the base tables reloaded, so a failure at any step leaves the
                ' flag set.
                If R.RowState = DataRowState.Deleted OrElse R("NN") <> True Then Continue For
                If Not DB.SalvaRigaTabella(NT.Sistema, R, errore) Then Return False
            Next
            If Not SalvaCampi(errore) Then Return False
            CTabella1.MODATT = False
            If Not DB.CaricaTabelleBase(NT.Sistema, errore) Then Return False
        Catch ex As Exception
            errore.CodiceErrore = "E191"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function AggiornaCategorieUtenti(ByRef errore As CPocketSell.CErrore) As Boolean
        ' The same column pairs as PreparaRiga: each display column with its bit column.
        Return COpzioni.AggiornaCategorie(CTabella1, ColonneCategorie, ColonneBit, errore)
    End Function

End Class
