''' <summary>
''' The modules (so_forms) that the main window's menu shows, in their order: label, type, table (none
''' for a dashboard), group, icon, the categories of users that see it, the clients and the quick-add
''' button. The t* columns show the numbers and masks as names; Salva writes them back, the rows
''' added, changed and removed, and has the main window build its menu again.
''' </summary>
Friend Class CEditorModuli
    Implements IOpzioni

    ''' <summary>The grid's columns: type, field, label's text key, width.</summary>
    Private Shared ReadOnly Colonne As Object()() = {
        New Object() {CDati.TipoCampo.Testo, "formlabel", "FIELDLABEL", 150},
        New Object() {CDati.TipoCampo.ElencoTipiModulo, "tformtype", "TYPE", 100},
        New Object() {CDati.TipoCampo.ElencoTabelle, "tablename", "TABLE", 120},
        New Object() {CDati.TipoCampo.Testo, "formgroup", "GROUP", 100},
        New Object() {CDati.TipoCampo.ElencoTipiIconeMenu, "tformicon", "ICON", 100},
        New Object() {CDati.TipoCampo.CategorieUtenti, "tdisplayable", "PERMVIEW", 110},
        New Object() {CDati.TipoCampo.CategorieClient, "tclienttype", "CLIENTTYPE", 110},
        New Object() {CDati.TipoCampo.Check, "barbutton", "QUICKADD", 60}}

    Public Sub New()
        InitializeComponent()
        Me.BackColor = NT.ColoreSfondo
        TableLayoutPanel1.BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
    End Sub

    Public ReadOnly Property MODATT As Boolean Implements IOpzioni.MODATT
        Get
            Return Not IsNothing(CTabella1.TabellaDati) AndAlso CTabella1.MODATT
        End Get
    End Property

    ''' <summary>The columns, made again each time: the list of tables offers those made since.</summary>
    Private Function ImpostaColonne(ByRef errore As CPocketSell.CErrore) As Boolean
        CTabella1.VistaGriglia.CloseEditor()
        CTabella1.VistaGriglia.Columns.Clear()
        CTabella1.VistaGriglia.GridControl.RepositoryItems.Clear()
        For Each C As Object() In Colonne
            If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(C(0), C(1), NT.TR(C(2)), C(3), NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, True)) Then Return False
        Next
        Return True
    End Function

    Public Function CaricaModuli(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            CTabella1.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
            CTabella1.VistaGriglia.OptionsCustomization.AllowFilter = False
            CTabella1.VistaGriglia.OptionsCustomization.AllowSort = False
            CTabella1.VisualizzaBottoniSettaggi = False
            CTabella1.VisualizzaBottoneTabella = False
            If Not ImpostaColonne(errore) Then Return False
            Dim T As DataTable = NT.Sistema.Tabella("SELECT * FROM so_forms WHERE eli=0 ORDER BY ind")
            For Each C As String In {"tformtype", "tformicon", "tdisplayable", "tclienttype"}
                T.Columns.Add(C, GetType(String))
            Next
            For Each R As DataRow In T.Rows
                PreparaRiga(R)
            Next
            CTabella1.TabellaDati = T
        Catch ex As Exception
            errore.CodiceErrore = "E194"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>The grid's own columns of a so_forms row.</summary>
    Private Sub PreparaRiga(R As DataRow)
        R("tformtype") = DB.NumeroToTipiModuli(R("formtype"))
        R("tformicon") = DB.TipiIconeMenu(R("formicon").ToString)(0)
        R("tdisplayable") = DB.GeneraStringaCategorieUtenti(NT.Sistema, R("displayable"))
        R("tclienttype") = DB.GeneraStringaCategorieClient(R("clienttype"))
    End Sub

    Private Sub CEditorModuli_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible AndAlso Not IsNothing(CTabella1.TabellaDati) AndAlso Not ImpostaColonne(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "AGGIUNGI"
                Dim Riga As DataRow = CTabella1.AggiungiRiga(False)
                If IsNothing(Riga) Then Exit Sub
                ' A list page seen by everyone on every client: with no categories (a new database)
                ' the full permission has no names, and Salva keeps it as it is.
                Riga("formtype") = CDati.TipoModulo.Anagrafica
                Riga("param") = "{}"
                Riga("displayable") = DB.PermessoTotale
                Riga("clienttype") = DB.CategorieClient.Sum(Function(C) C.Indicebitwise)
                PreparaRiga(Riga)
            Case "ELIMINA"
                CTabella1.EliminaRighe()
        End Select
    End Sub

    ''' <summary>
    ''' Refuses a module with no label, or with no table for a type that shows one; then writes the
    ''' new and changed rows (a name turned back into its number only when changed), deletes the
    ''' removed ones and builds the menu again.
    ''' </summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IOpzioni.Salva
        errore.Reset()
        Try
            CTabella1.VistaGriglia.CloseEditor()
            CTabella1.VistaGriglia.PostEditor()
            Dim Righe As List(Of DataRow) = CTabella1.TabellaDati.Rows.Cast(Of DataRow).Where(Function(R) R.RowState <> DataRowState.Deleted AndAlso R("NN") = True).ToList
            For Each R As DataRow In Righe
                If R("tformtype").ToString <> DB.NumeroToTipiModuli(R("formtype")) Then R("formtype") = DB.TipiModuliTONumero(R("tformtype").ToString)
                If R("formtype") = CDati.TipoModulo.DashBoard Then R("tablename") = ""
                If Trim(R("formlabel").ToString) = "" Then
                    errore.MessaggioErrore = NT.TR("FIELDOBBLIGATORYNO") & "(" & NT.TR("FIELDLABEL") & ")"
                ElseIf R("tablename").ToString = "" AndAlso Not {CDati.TipoModulo.Nessuno, CDati.TipoModulo.DashBoard, CDati.TipoModulo.Benvenuto}.Contains(CType(R("formtype"), CDati.TipoModulo)) Then
                    errore.MessaggioErrore = NT.TR("SELECTTABLE") & " (" & R("formlabel").ToString & ")"
                Else
                    Continue For
                End If
                CTabella1.VistaGriglia.FocusedRowHandle = CTabella1.VistaGriglia.GetRowHandle(CTabella1.TabellaDati.Rows.IndexOf(R))
                Return False
            Next
            For Each R As DataRow In Righe
                If R("tformicon").ToString <> DB.TipiIconeMenu(R("formicon").ToString)(0) Then R("formicon") = DB.TipiIconeTONumero(R("tformicon").ToString)
                R("displayable") = DB.MascheraCategorieUtenti(NT.Sistema, R("tdisplayable").ToString, R("displayable"))
                If R("tclienttype").ToString <> DB.GeneraStringaCategorieClient(R("clienttype")) Then R("clienttype") = DB.GeneraBitWiseCategorieClient(R("tclienttype").ToString)
                Dim Valori As New Dictionary(Of String, Object) From {{"ind", R("ind")}, {"formlabel", Trim(R("formlabel").ToString)}, {"formtype", R("formtype")}, {"tablename", R("tablename")},
                    {"formgroup", R("formgroup")}, {"formicon", R("formicon")}, {"displayable", R("displayable")}, {"clienttype", R("clienttype")}, {"barbutton", R("barbutton")}}
                If Len(R("gguid")) <= 6 Then
                    Valori("gguid") = Guid.NewGuid.ToString
                    Valori("param") = R("param")
                    If Not COpzioni.InserisciRiga("so_forms", Valori, errore, "272") Then Return False
                    R("gguid") = Valori("gguid")
                Else
                    ' The param stays as the pages save it (a dashboard's layout).
                    Valori("tid") = NT.NTID
                    Valori("ut") = NT.Sistema.NomeUtente
                    Dim Nomi As List(Of String) = Valori.Keys.ToList
                    If Not COpzioni.EseguiSQL("UPDATE so_forms SET " & String.Join(",", Nomi.Select(Function(N, I) "[" & N & "]=@p" & I)) & " WHERE gguid=@p" & Nomi.Count,
                        Valori.Values.Concat({R("gguid")}).ToArray, errore, "273") Then Return False
                End If
                R("NN") = False
            Next
            For Each R As DataRow In CTabella1.RigheEliminate
                If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_forms", R("gguid"), errore) Then Return False
            Next
            CTabella1.RigheEliminate.Clear()
            CTabella1.MODATT = False
            ' The options page stays open (GeneraMenu keeps it when it closes the other pages).
            If Not FM.GeneraMenu(False, errore) Then Return False
        Catch ex As Exception
            errore.CodiceErrore = "E195"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function AggiornaCategorieUtenti(ByRef errore As CPocketSell.CErrore) As Boolean
        Return COpzioni.AggiornaCategorie(CTabella1, {"tdisplayable"}, {"displayable"}, errore)
    End Function

End Class
