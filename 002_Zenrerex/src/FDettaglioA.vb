''' <summary>
''' The window of a card (CDettaglioMobile, its first control). While open it is in MMain.FormAttivi,
''' where FMain.AggiungiDettaglio finds a record already open. Closing it with changes unsaved asks
''' whether to save them; closing then goes through the card (NT.ChiusuraDettaglio), as its own
''' close button does.
''' </summary>
Friend Class FDettaglioA

    Public Property NomeTabella As String = ""

    Public Sub New(NomeTabella As String)
        InitializeComponent()
        Me.NomeTabella = NomeTabella
        Tag = NomeTabella
        BackColor = MMain.NT.ColoreSfondoFinestre
    End Sub

    Private ReadOnly Property Dettaglio As CDettaglioMobile
        Get
            Return Controls.OfType(Of CDettaglioMobile).FirstOrDefault
        End Get
    End Property

    Private Sub FDettaglioA_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not MMain.FormAttivi.Contains(Me) Then MMain.FormAttivi.Add(Me)
    End Sub

    Private Sub FDettaglioA_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim D As CDettaglioMobile = Dettaglio
        If IsNothing(D) OrElse D.InChiusura Then Exit Sub
        If D.MODATT OrElse (D.MODATTTabelleAggiuntive AndAlso D.Editabile) Then
            Select Case MMain.NT.CBOX(MMain.NT.TR("SAVE?"), FMessaggio.TipoPulsanti.SINOAnnulla, FMessaggio.TipoIcona.Domanda)
                Case FMessaggio.TipoMessaggio.Annulla
                    e.Cancel = True
                    Exit Sub
                Case FMessaggio.TipoMessaggio.Si
                    If Not D.Salva(MMain.Errore) Then
                        D.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                        e.Cancel = True
                        Exit Sub
                    End If
            End Select
        End If
        ' The window is closing already: the card lets go of it before it closes itself.
        D.FORMD = Nothing
        D.InChiusura = True
        If Not MMain.NT.ChiusuraDettaglio(D, MMain.Errore) Then
            D.InChiusura = False
            D.FORMD = Me
            D.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            e.Cancel = True
        End If
    End Sub

    Private Sub FDettaglioA_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        MMain.FormAttivi.Remove(Me)
    End Sub

End Class
