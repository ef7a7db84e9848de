''' <summary>
''' The program's message box (NT.CBOX): a text, an icon and the buttons of TipoPulsanti. Valore is the
''' button pressed; closing with X gives Annulla when the buttons offer it, else No.
''' </summary>
Friend Class FMessaggio

    Public Enum TipoPulsanti
        OK = 0
        SINO = 1
        SINOAnnulla = 2
        OKAnnulla = 3
    End Enum

    Public Enum TipoIcona
        Domanda = 0
        Critico = 1
        Info = 2
        Errore = 3
    End Enum

    Public Enum TipoMessaggio
        Si = 0
        No = 1
        Annulla = 2
    End Enum

    Public Valore As TipoMessaggio = TipoMessaggio.No

    Public Sub Imposta(ByVal Messaggio As String, ByVal Pulsanti As TipoPulsanti, ByVal Icona As TipoIcona)
        Text = MMain.NomeProgramma
        LabelControl1.Text = Messaggio
        ' A long text makes the window taller.
        LabelControl1.Height = Math.Max(70, LabelControl1.GetPreferredSize(New Size(LabelControl1.Width, 0)).Height)
        ClientSize = New Size(ClientSize.Width, LabelControl1.Bottom + 12 + FlowLayoutPanel1.Height)
        Select Case Icona
            Case TipoIcona.Domanda : PictureBox1.Image = SystemIcons.Question.ToBitmap
            Case TipoIcona.Critico : PictureBox1.Image = SystemIcons.Warning.ToBitmap
            Case TipoIcona.Info : PictureBox1.Image = SystemIcons.Information.ToBitmap
            Case TipoIcona.Errore : PictureBox1.Image = SystemIcons.Error.ToBitmap
        End Select
        ' SimpleButton1 answers Si (OK), SimpleButton2 No, SimpleButton3 Annulla.
        Dim Si As Boolean = (Pulsanti = TipoPulsanti.OK Or Pulsanti = TipoPulsanti.OKAnnulla)
        SimpleButton1.Text = If(Si, MMain.NT.TR("OK"), MMain.NT.TR("YES"))
        SimpleButton2.Text = MMain.NT.TR("NO")
        SimpleButton3.Text = MMain.NT.TR("CANCEL")
        SimpleButton2.Visible = (Pulsanti = TipoPulsanti.SINO Or Pulsanti = TipoPulsanti.SINOAnnulla)
        SimpleButton3.Visible = (Pulsanti = TipoPulsanti.SINOAnnulla Or Pulsanti = TipoPulsanti.OKAnnulla)
        Valore = If(SimpleButton3.Visible, TipoMessaggio.Annulla, TipoMessaggio.No)
        AcceptButton = SimpleButton1
    End Sub

    Private Sub SimpleButton_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click, SimpleButton2.Click, SimpleButton3.Click
        If sender Is SimpleButton1 Then
            Valore = TipoMessaggio.Si
        ElseIf sender Is SimpleButton2 Then
            Valore = TipoMessaggio.No
        Else
            Valore = TipoMessaggio.Annulla
        End If
        Close()
    End Sub

End Class
