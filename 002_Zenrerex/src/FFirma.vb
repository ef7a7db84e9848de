''' <summary>
''' Signing: with Editabile the mouse draws on a white sheet; OK gives the drawing as ImmagineFirma,
''' Cancel (or closing) gives Nothing, Clear starts again. Without Editabile it shows ImmagineFirma.
''' </summary>
Friend Class FFirma

    Private Foglio As Bitmap
    Private Ultimo As Point?
    Private Tracciato As Boolean
    Private Confermata As Boolean

    Public Property Editabile As Boolean = True

    Public Property ImmagineFirma As Image
        Get
            If Editabile AndAlso Not (Confermata AndAlso Tracciato) Then Return Nothing
            Return PictureBox1.Image
        End Get
        Set(value As Image)
            PictureBox1.Image = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        Text = MMain.NT.TR("INSERTSIGNATURE")
        SimpleButton1.Text = MMain.NT.TR("OK")
        SimpleButton2.Text = MMain.NT.TR("CANCEL")
        SimpleButton3.Text = MMain.NT.TR("RESET2")
    End Sub

    Private Sub FFirma_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        SimpleButton2.Visible = Editabile
        SimpleButton3.Visible = Editabile
        If Editabile Then Pulisci()
    End Sub

    Private Sub Pulisci()
        Foglio = New Bitmap(Math.Max(1, PictureBox1.ClientSize.Width), Math.Max(1, PictureBox1.ClientSize.Height))
        Using G = Graphics.FromImage(Foglio)
            G.Clear(Color.White)
        End Using
        PictureBox1.SizeMode = PictureBoxSizeMode.Normal
        PictureBox1.Image = Foglio
        Tracciato = False
    End Sub

    Private Sub PictureBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseDown
        If Editabile AndAlso e.Button = MouseButtons.Left Then Ultimo = e.Location
    End Sub

    Private Sub PictureBox1_MouseMove(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseMove
        If Not Ultimo.HasValue OrElse IsNothing(Foglio) Then Exit Sub
        Using G = Graphics.FromImage(Foglio), P As New Pen(Color.Black, 2)
            G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            G.DrawLine(P, Ultimo.Value, e.Location)
        End Using
        Ultimo = e.Location
        Tracciato = True
        PictureBox1.Invalidate()
    End Sub

    Private Sub PictureBox1_MouseUp(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseUp
        Ultimo = Nothing
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Confermata = True
        Close()
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Close()
    End Sub

    Private Sub SimpleButton3_Click(sender As Object, e As EventArgs) Handles SimpleButton3.Click
        Pulisci()
    End Sub

End Class
