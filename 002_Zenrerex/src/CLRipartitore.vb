Imports Newtonsoft.Json.Linq

''' <summary>
''' An allocator of a card (a SPLIT entry of the table, its DAT: {CRIP, CVP, CDP, PAP, TAA, CVA, CDA,
''' PAA, ABBI, ABBIV}): the field CRIP names an allocator of so_allocators, whose value is a list of
''' shares; each share becomes a row of the table TAA under the record, with the share "P" (per cent)
''' of the card's value CVP in CVA, the card's date CDP moved on by the share's days "G" in CDA, the
''' card's fields ABBI maps ({FROM: text with [fields], TO: [column]}) and the share's own values
''' ABBIV maps. CTabella1 shows the rows (saved by DB.SalvaDettaglio); Label1 shows while there are
''' none. The confirmation of each row (PAA) tells the card's PAP (CDati.ControllaRipartitori).
''' </summary>
Friend Class CLRipartitore

    Private ReadOnly Dettaglio As IDettaglio
    Private ReadOnly Dati As JObject

    ''' <summary>The card's fields whose change makes the rows again.</summary>
    Public ReadOnly Property ListaCampi As New List(Of String)

    Public Sub New(Dettaglio As IDettaglio, Dati As JObject)
        InitializeComponent()
        Me.Dettaglio = Dettaglio
        Me.Dati = Dati
        Label1.Text = MMain.NT.TR("NOALLOCATION")
        BackColor = MMain.NT.ColoreSfondoFinestre
        Dim T As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, Dati("TAA").ToString)
        Dim Nuova As CTabella = CType(Dettaglio, CDettaglioBase).CreaTabella(T, Dettaglio.Editabile)
        Nuova.Dock = DockStyle.Fill
        Controls.Remove(CTabella1)
        CTabella1 = Nuova
        Controls.Add(CTabella1)
        CTabella1.BringToFront()
        For Each K In {"CRIP", "CVP", "CDP"}
            If Campo(K) <> "" Then ListaCampi.Add(Campo(K))
        Next
        For Each A As JObject In Abbinamenti("ABBI")
            For Each M As String In MMain.NT.EstraiListaCondizioni(If(A("FROM"), "").ToString)
                If Not ListaCampi.Contains(MMain.NT.NPAR(M)) Then ListaCampi.Add(MMain.NT.NPAR(M))
            Next
        Next
    End Sub

    Private Function Campo(Chiave As String) As String
        Return MMain.NT.NPAR(If(Dati(Chiave), "").ToString)
    End Function

    Private Function Abbinamenti(Chiave As String) As IEnumerable(Of JObject)
        Return If(TryCast(Dati(Chiave), JArray), New JArray).OfType(Of JObject)
    End Function

    Private Function Valore(Nome As String) As Object
        Return If(Dettaglio.ElencoCampi.ContainsKey(Nome), Dettaglio.ElencoCampi(Nome).ValoreCampo, Nothing)
    End Function

    Private Shared Sub Scrivi(Riga As DataRow, Colonna As String, V As Object)
        If Colonna = "" OrElse Not Riga.Table.Columns.Contains(Colonna) Then Exit Sub
        If IsNothing(V) OrElse IsDBNull(V) Then
            Riga(Colonna) = MMain.DB.ValoreDefaultRiga(Riga.Table.Columns(Colonna))
        ElseIf Riga.Table.Columns(Colonna).DataType Is GetType(String) Then
            Riga(Colonna) = V.ToString
        Else
            Riga(Colonna) = Convert.ChangeType(V, Riga.Table.Columns(Colonna).DataType)
        End If
    End Sub

    ''' <summary>A field of the card changed: the rows are made again from the allocator it names.</summary>
    Public Function ValoreCambiato(CampoCambiato As CDati.CCampoControllo, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim Tabella As DataTable = CTabella1.TabellaDati
            CTabella1.VistaGriglia.BeginDataUpdate()
            For Each R As DataRow In Tabella.Rows.Cast(Of DataRow).Where(Function(X) X.RowState <> DataRowState.Deleted).ToList
                If Len(CStr(R("gguid"))) > 6 Then
                    Dim Copia As DataRow = Tabella.NewRow
                    Copia.ItemArray = R.ItemArray
                    CTabella1.RigheEliminate.Add(Copia)
                End If
                Tabella.Rows.Remove(R)
            Next
            Dim Nome As String = CStr(If(Valore(Campo("CRIP")), ""))
            Dim Quote As JArray = If(Nome = "", New JArray, MMain.DB.RecuperaRipartitore(MMain.NT.Sistema, Nome, errore))
            If IsNothing(Quote) Then Return False
            Dim Totale As Double = If(IsNumeric(Valore(Campo("CVP"))), CDbl(Valore(Campo("CVP"))), 0)
            Dim Inizio As Object = Valore(Campo("CDP"))
            Dim Ind As Integer = 0
            For Each Quota As JObject In Quote.OfType(Of JObject)
                Dim R As DataRow = MMain.DB.AggiungiRigaVuota(MMain.NT.Sistema, Tabella, errore)
                If IsNothing(R) Then Return False
                Ind += 1
                R("ind") = Ind
                If Not IsNothing(Quota("P")) Then Scrivi(R, Campo("CVA"), Math.Round(Totale * CDbl(Quota("P")) / 100, 2))
                If TypeOf Inizio Is Date Then Scrivi(R, Campo("CDA"), CDate(Inizio).AddDays(If(IsNothing(Quota("G")), 0, CDbl(Quota("G")))))
                For Each A As JObject In Abbinamenti("ABBIV")
                    Dim Da As String = MMain.NT.NPAR(If(A("FROM"), "").ToString)
                    If Not IsNothing(Quota(Da)) Then Scrivi(R, MMain.NT.NPAR(If(A("TO"), "").ToString), CType(Quota(Da), JValue).Value)
                Next
                Abbina(R)
            Next
            CTabella1.VistaGriglia.EndDataUpdate()
            CTabella1.MODATT = True
            Label1.Visible = Tabella.Rows.Count = 0
            Dettaglio.MODATT = True
        Catch ex As Exception
            errore.CodiceErrore = "E405"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>The card's fields into a row, as ABBI maps them.</summary>
    Private Sub Abbina(Riga As DataRow)
        For Each A As JObject In Abbinamenti("ABBI")
            Dim Da As String = If(A("FROM"), "").ToString
            Dim Marcatori = MMain.NT.EstraiListaCondizioni(Da)
            Dim V As Object = Da
            If Marcatori.Count = 1 AndAlso Marcatori(0) = Trim(Da) Then
                V = Valore(MMain.NT.NPAR(Da))
            Else
                For Each M As String In Marcatori
                    If Dettaglio.ElencoCampi.ContainsKey(MMain.NT.NPAR(M)) Then V = Replace(V, M, MMain.DB.ConvertiValoreCampoInStringa(MMain.NT.Sistema, Dettaglio.ElencoCampi(MMain.NT.NPAR(M)), Dettaglio.ElencoCampi(MMain.NT.NPAR(M)).ValoreCampo, True))
                Next
            End If
            Dim Verso As String = MMain.NT.NPAR(If(A("TO"), "").ToString)
            If Riga.Table.Columns.Contains(Verso) AndAlso Not Object.Equals(Riga(Verso), V) Then
                Scrivi(Riga, Verso, V)
                Riga("NN") = True
            End If
        Next
    End Sub

    ''' <summary>Before the save: the rows take the card's values again.</summary>
    Public Sub RifaiAbbinamenti()
        If IsNothing(CTabella1.TabellaDati) Then Exit Sub
        For Each R As DataRow In CTabella1.TabellaDati.Rows
            If R.RowState <> DataRowState.Deleted Then Abbina(R)
        Next
    End Sub

End Class
