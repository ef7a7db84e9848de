''' <summary>
''' A dialog around a CTabella: OK confirms (with SelezioneSingola, the focused row becomes
''' RigaSelezionata), closing with X leaves ChiusoConX True. SimpleButton1, when shown, opens the
''' guide page named by LinkGuida.
''' </summary>
Friend Class FSceltaSuTabella

    Public SelezioneSingola As Boolean = False
    Public RigaSelezionata As DataRow = Nothing
    Public ChiusoConX As Boolean = True
    Public LinkGuida As String = ""

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        CTabella1.VistaGriglia.CloseEditor()
        RigaSelezionata = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
        If SelezioneSingola AndAlso IsNothing(RigaSelezionata) Then Exit Sub
        ChiusoConX = False
        Close()
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        If Not MMain.NT.LinkRedirect(LinkGuida, MMain.Errore) Then MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
    End Sub

    Private Sub FSceltaSuTabella_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SimpleButton2.Text = MMain.NT.TR("OK")
    End Sub

End Class
