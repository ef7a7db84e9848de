Imports Newtonsoft.Json.Linq

''' <summary>
''' The drop-down of a lookup field (TipoCampo.SottoTabella), one per field in DB.SottoTabelle: it
''' lists the rows of the table Parametri("ntab") that meet Parametri("cond") (an SQL condition whose
''' [field] and {field} markers take, as SQL literals, the values in Condizioni: [x] a field of the
''' record or row being edited, {x} a field of the card that holds the row), filtered by what is
''' typed in TextEdit1. Picking a row copies its values as Parametri("ABBI") maps them ({FROM: text
''' with [source fields], TO: [field]}) into the card (ControlloPadre) or into the grid row
''' (TabellaPadre, RigaAttuale), with the row's gguid in the companion gguid_ field. When the field
''' has a second level (Parametri("subtab"): {ntab, ABBI, cond}), the second page lists the rows of
''' that table under the picked one (gguidp), and picking one of them adds its own values.
''' </summary>
Friend Class CBOXSottoTabella

    Public Contenitore As ToolStripDropDown = Nothing
    Public Property Campo As CDati.CCampoControllo
    Public Property ControlloPadre As IControlloCampo
    Public Property TabellaPadre As CTabella
    Public Property RigaAttuale As DataRow
    Public Property Dettaglio As IDettaglio
    Public Property NomeTabella As String = ""
    ''' <summary>Marker ([x] or {x}) to the SQL literal of its value.</summary>
    Public ReadOnly Property Condizioni As New Dictionary(Of String, String)
    ''' <summary>The fields a pick has set, each once.</summary>
    Public ReadOnly Property CampiFatti As New List(Of String)

    Private Condizione As String = ""
    Private Scelta As DataRow
    Private DaRicaricare As Boolean = True

    Public Sub New()
        InitializeComponent()
        Width = TableLayoutPanel1.Width
        Height = TableLayoutPanel1.Height
        BackColor = MMain.NT.ColoreSfondoFinestre
        TableLayoutPanel1.BackColor = MMain.NT.ColoreSfondoFinestre
        Griglia.LookAndFeel.SkinName = MMain.SkinTabella
        Griglia2.LookAndFeel.SkinName = MMain.SkinTabella
        AddHandler TableLayoutPanel1.Resize, Sub() Size = TableLayoutPanel1.Size
    End Sub

    ''' <summary>Reads the field's parameters before the drop-down opens.</summary>
    Public Sub PreControllo()
        NomeTabella = If(Campo.Parametri.ContainsKey("ntab"), CStr(Campo.Parametri("ntab")), "")
        Condizione = If(Campo.Parametri.ContainsKey("cond"), CStr(If(Campo.Parametri("cond"), "")), "")
        For Each M As String In MMain.NT.EstraiListaCondizioni(Condizione)
            If Not Condizioni.ContainsKey(M) AndAlso Not M.StartsWith("$") Then Condizioni.Add(M, "''")
        Next
        XtraTabPage1.Text = If(MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, NomeTabella)?.EtichettaTabella, NomeTabella)
    End Sub

    ''' <summary>The [field] markers take the values of the record being edited.</summary>
    Public Sub AggiornaSottoTabella(ElencoCampi As Dictionary(Of String, CDati.CCampoControllo))
        For Each M As String In Condizioni.Keys.ToList
            Dim N As String = MMain.NT.NPAR(M)
            If M.StartsWith("[") AndAlso ElencoCampi.ContainsKey(N) Then Condizioni(M) = MMain.DB.PreparaCampoXSQL(ElencoCampi(N).TipoCampo, MMain.NT.Sistema.TipoDB, ElencoCampi(N).ValoreCampo)
        Next
        AggiornaSottoTabella()
    End Sub

    ''' <summary>The [field] markers take the values of the grid row, the {field} ones those of its card.</summary>
    Public Sub AggiornaSottoTabella(Riga As DataRow)
        For Each M As String In Condizioni.Keys.ToList
            Dim N As String = MMain.NT.NPAR(M)
            If M.StartsWith("[") AndAlso Not IsNothing(Riga) AndAlso Riga.Table.Columns.Contains(N) Then Condizioni(M) = MMain.DB.PreparaCampoXSQL(Riga.Table.Columns(N), Riga(N))
            Dim D As IDettaglio = If(TabellaPadre?.Dettaglio, Dettaglio)
            If M.StartsWith("{") AndAlso Not IsNothing(D) AndAlso D.ElencoCampi.ContainsKey(N) Then Condizioni(M) = MMain.DB.PreparaCampoXSQL(D.ElencoCampi(N).TipoCampo, MMain.NT.Sistema.TipoDB, D.ElencoCampi(N).ValoreCampo)
        Next
        AggiornaSottoTabella()
    End Sub

    ''' <summary>Reads the rows of the source table that meet the condition.</summary>
    Public Sub AggiornaSottoTabella()
        If NomeTabella = "" Then PreControllo()
        If NomeTabella = "" OrElse Not MMain.DB.EsisteTabella(NomeTabella, MMain.NT.Sistema) Then Exit Sub
        Dim Filtro As String = Condizione
        For Each M In Condizioni
            Filtro = Replace(Filtro, M.Key, M.Value)
        Next
        If DaRicaricare Then
            If Not MMain.DB.GeneraGrigliaDati(MMain.NT.Sistema, NomeTabella, VistaGriglia, False, MMain.Errore) Then MMain.FM?.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            DaRicaricare = False
        End If
        Griglia.DataSource = MMain.NT.Sistema.Tabella("SELECT * FROM " & NomeTabella & " WHERE eli=0 AND arc=0" & If(Trim(Filtro) = "", "", " AND (" & Filtro & ")") & " ORDER BY ind")
        SecondaPagina(False)
    End Sub

    Private Sub SecondaPagina(Visibile As Boolean)
        If Visibile AndAlso Not XtraTabPage2.Parent Is XtraTabControl1 Then XtraTabControl1.TabPages.AddRange({XtraTabPage2})
        If Not Visibile AndAlso XtraTabPage2.Parent Is XtraTabControl1 Then XtraTabControl1.TabPages.Remove(XtraTabPage2)
    End Sub

    ''' <summary>Clears what was typed; with Tutto also the filter it set.</summary>
    Public Sub AzzeraFiltro(Tutto As Boolean)
        TextEdit1.Text = ""
        If Tutto Then VistaGriglia.ActiveFilterString = ""
    End Sub

    ''' <summary>A condition of a grid row changed: the matches made are forgotten and the rows are read again.</summary>
    Public Sub ResetAbbinamenti()
        CampiFatti.Clear()
        Griglia.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' Copies the values of Riga (a row of Tabella) as Abbinamenti maps them into the card or the grid
    ''' row; Chiudi closes the drop-down, Eventi makes the card or the table hear of each change.
    ''' </summary>
    Public Sub SelezionataRiga(Riga As DataRow, Abbinamenti As JArray, Tabella As DataTable, Chiudi As Boolean, Eventi As Boolean)
        Dim Valori As New Dictionary(Of String, Object)
        For Each A As JObject In If(Abbinamenti, New JArray).OfType(Of JObject)
            Dim Verso As String = MMain.NT.NPAR(If(A("TO"), "").ToString)
            If Verso = "" OrElse CampiFatti.Contains(Verso) Then Continue For
            Dim Da As String = If(A("FROM"), "").ToString
            Dim Marcatori = MMain.NT.EstraiListaCondizioni(Da)
            Dim V As Object
            If Marcatori.Count = 1 AndAlso Marcatori(0) = Trim(Da) AndAlso Tabella.Columns.Contains(MMain.NT.NPAR(Da)) Then
                V = Riga(MMain.NT.NPAR(Da))
            Else
                V = Da
                For Each M As String In Marcatori
                    If Tabella.Columns.Contains(MMain.NT.NPAR(M)) Then V = Replace(V, M, MMain.DB.ConvertiValoreRigaInStringa(MMain.NT.Sistema, Tabella.Columns(MMain.NT.NPAR(M)), Riga(MMain.NT.NPAR(M))))
                Next
            End If
            Valori(Verso) = V
            CampiFatti.Add(Verso)
        Next
        Valori("gguid_" & Campo.NomeCampo) = Riga("gguid")

        If Not IsNothing(TabellaPadre) AndAlso Not IsNothing(RigaAttuale) Then
            For Each V In Valori
                If RigaAttuale.Table.Columns.Contains(V.Key) Then RigaAttuale(V.Key) = If(IsNothing(V.Value), DBNull.Value, V.Value)
            Next
            RigaAttuale("NN") = True
            TabellaPadre.VistaGriglia.RefreshRow(TabellaPadre.VistaGriglia.FocusedRowHandle)
            If Eventi Then
                For Each V In Valori
                    If TabellaPadre.ElencoCampi.ContainsKey(V.Key) Then TabellaPadre.CambioValoriRiga(TabellaPadre.ElencoCampi(V.Key), RigaAttuale, True)
                Next
            End If
        Else
            Dim D As IDettaglio = If(ControlloPadre?.Dettaglio, Dettaglio)
            For Each V In Valori
                If IsNothing(D) OrElse Not D.ElencoCampi.ContainsKey(V.Key) Then Continue For
                Dim C As CDati.CCampoControllo = D.ElencoCampi(V.Key)
                C.ValoreCampo = V.Value
                If Not IsNothing(C.Controllo) Then C.Controllo(True) = V.Value
            Next
            If Eventi AndAlso Not IsNothing(D) Then
                For Each V In Valori
                    If D.ElencoCampi.ContainsKey(V.Key) Then D.CambioValoreCampo(D.ElencoCampi(V.Key))
                Next
                D.MODATT = True
            End If
        End If
        If Chiudi AndAlso Not IsNothing(Contenitore) Then Contenitore.Close()
    End Sub

    ''' <summary>The rows of the second level under the picked row; Nothing when the field has none.</summary>
    Private Function SecondoLivello() As JObject
        If Not Campo.Parametri.ContainsKey("subtab") OrElse Not TypeOf Campo.Parametri("subtab") Is JArray Then Return Nothing
        For Each S As JObject In CType(Campo.Parametri("subtab"), JArray).OfType(Of JObject)
            If If(S("ntab"), "").ToString <> "" AndAlso MMain.DB.EsisteTabella(S("ntab").ToString, MMain.NT.Sistema) Then Return S
        Next
        Return Nothing
    End Function

    Private Sub Scegli(Riga As DataRow)
        If IsNothing(Riga) Then Exit Sub
        Dim Sotto As JObject = SecondoLivello()
        If Not IsNothing(Sotto) Then
            Dim Righe As DataTable = MMain.NT.Sistema.Tabella("SELECT * FROM " & Sotto("ntab").ToString & " WHERE eli=0 AND gguidp='" & MMain.NT.CONVAP(Riga("gguid")) & "' ORDER BY ind")
            If Righe.Rows.Count > 0 Then
                Scelta = Riga
                MMain.DB.GeneraGrigliaDati(MMain.NT.Sistema, Sotto("ntab").ToString, VistaGriglia2, False, MMain.Errore)
                Griglia2.DataSource = Righe
                XtraTabPage2.Text = If(MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, Sotto("ntab").ToString)?.EtichettaTabella, Sotto("ntab").ToString)
                SecondaPagina(True)
                XtraTabControl1.SelectedTabPage = XtraTabPage2
                Exit Sub
            End If
        End If
        CampiFatti.Clear()
        SelezionataRiga(Riga, TryCast(If(Campo.Parametri.ContainsKey("ABBI"), Campo.Parametri("ABBI"), Nothing), JArray), Griglia.DataSource, True, True)
    End Sub

    Private Sub Scegli2(Riga As DataRow)
        If IsNothing(Riga) OrElse IsNothing(Scelta) Then Exit Sub
        CampiFatti.Clear()
        SelezionataRiga(Riga, TryCast(SecondoLivello()("ABBI"), JArray), Griglia2.DataSource, False, True)
        SelezionataRiga(Scelta, TryCast(If(Campo.Parametri.ContainsKey("ABBI"), Campo.Parametri("ABBI"), Nothing), JArray), Griglia.DataSource, True, True)
    End Sub

    Private Sub VistaGriglia_DoubleClick(sender As Object, e As EventArgs) Handles VistaGriglia.DoubleClick
        If VistaGriglia.CalcHitInfo(Griglia.PointToClient(MousePosition)).InRow Then Scegli(VistaGriglia.GetDataRow(VistaGriglia.FocusedRowHandle))
    End Sub

    Private Sub VistaGriglia2_DoubleClick(sender As Object, e As EventArgs) Handles VistaGriglia2.DoubleClick
        If VistaGriglia2.CalcHitInfo(Griglia2.PointToClient(MousePosition)).InRow Then Scegli2(VistaGriglia2.GetDataRow(VistaGriglia2.FocusedRowHandle))
    End Sub

    ''' <summary>What is typed filters the text columns shown; Enter picks the first row left.</summary>
    Private Sub TextEdit1_EditValueChanged(sender As Object, e As EventArgs) Handles TextEdit1.EditValueChanged
        Dim Testo As String = Replace(TextEdit1.Text, "'", "''")
        If Testo = "" Then
            VistaGriglia.ActiveFilterString = ""
            Exit Sub
        End If
        Dim Colonne = VistaGriglia.Columns.Cast(Of DevExpress.XtraGrid.Columns.GridColumn).Where(Function(C) C.Visible AndAlso TypeOf Griglia.DataSource Is DataTable AndAlso CType(Griglia.DataSource, DataTable).Columns.Contains(C.FieldName) AndAlso CType(Griglia.DataSource, DataTable).Columns(C.FieldName).DataType Is GetType(String))
        VistaGriglia.ActiveFilterString = String.Join(" OR ", Colonne.Select(Function(C) "Contains([" & C.FieldName & "], '" & Testo & "')"))
    End Sub

    Private Sub TextEdit1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextEdit1.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            Scegli(VistaGriglia.GetDataRow(If(VistaGriglia.FocusedRowHandle >= 0, VistaGriglia.FocusedRowHandle, 0)))
        ElseIf e.KeyCode = Keys.Escape Then
            Contenitore?.Close()
        End If
    End Sub

End Class
