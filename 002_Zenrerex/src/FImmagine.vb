''' <summary>
''' The full view of an image field's picture (CImmagine, and the grid's image cells): PictureEdit1
''' shows it zoomed to the window.
''' </summary>
Friend Class FImmagine

    Public Sub New()
        InitializeComponent()
        Text = MMain.NT.TR("IMAGE")
        BackColor = MMain.NT.ColoreSfondoFinestre
    End Sub

End Class
