''' <summary>
''' The program's input box (NT.CINPUT): OK gives the typed text in Valore, closing with X gives "".
''' </summary>
Friend Class FInputBox

    Public Valore As String = ""

    Public Sub Imposta(ByVal Messaggio As String, ByVal ValoreDefault As String, ByVal Password As Boolean)
        Text = MMain.NomeProgramma
        LabelControl1.Text = Messaggio
        TextEdit1.Text = ValoreDefault
        If Password Then TextEdit1.Properties.PasswordChar = "*"c
        SimpleButton1.Text = MMain.NT.TR("OK")
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Valore = TextEdit1.Text
        Close()
    End Sub

End Class
