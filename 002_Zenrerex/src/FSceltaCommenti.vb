Imports Newtonsoft.Json.Linq

''' <summary>
''' Adds comment rows to a card's table (its NOTE entries, Commento: {DESC, TAB, ABBI}): it lists the
''' rows of the table TAB; OK adds one row to Tabella for each row chosen, with the columns ABBI maps
''' ({FROM: [column of TAB], TO: [column of Tabella]}).
''' </summary>
Friend Class FSceltaCommenti

    Public Property Tabella As CTabella
    Public Property Commento As JObject

    Public Sub New()
        InitializeComponent()
        SimpleButton1.Text = MMain.NT.TR("OK")
        SimpleButton2.Text = MMain.NT.TR("CANCEL")
        BackColor = MMain.NT.ColoreSfondoFinestre
        CTabella1.VisualizzaBottoni = False
        CTabella1.VistaGriglia.OptionsBehavior.Editable = False
        CTabella1.VistaGriglia.OptionsSelection.MultiSelect = True
    End Sub

    Private Sub FSceltaCommenti_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = If(Commento("DESC"), "").ToString
        Dim Sorgente As String = If(Commento("TAB"), "").ToString
        If Not MMain.DB.EsisteTabella(Sorgente, MMain.NT.Sistema) Then Exit Sub
        If Not MMain.DB.GeneraGrigliaDati(MMain.NT.Sistema, Sorgente, CTabella1.VistaGriglia, False, MMain.Errore) Then MMain.FM?.VisualizzaErrore(MMain.Errore.MessaggioErrore)
        CTabella1.TabellaDati = MMain.NT.Sistema.Tabella("SELECT * FROM " & Sorgente & " WHERE eli=0 ORDER BY ind")
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        For Each Scelta As DataRow In CTabella1.RigheSelezionate()
            Dim R As DataRow = Tabella.AggiungiRiga(True)
            If IsNothing(R) Then Exit For
            For Each A As JObject In If(TryCast(Commento("ABBI"), JArray), New JArray).OfType(Of JObject)
                Dim Da As String = MMain.NT.NPAR(If(A("FROM"), "").ToString), Verso As String = MMain.NT.NPAR(If(A("TO"), "").ToString)
                If Scelta.Table.Columns.Contains(Da) AndAlso R.Table.Columns.Contains(Verso) Then R(Verso) = Scelta(Da)
            Next
            R("NN") = True
        Next
        If Not IsNothing(Tabella.Dettaglio) Then MMain.NT.CambioValoriTabellaDettaglio(Tabella.Dettaglio, Tabella, Nothing, Nothing)
        Close()
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Close()
    End Sub

End Class
