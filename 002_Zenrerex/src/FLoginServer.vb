Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' The sign-in of the online account: the mail and password of an account of the server
''' (NT.IndirizzoServer, action user_login). When the server accepts them, the current account
''' (NT.AccountAttuale) takes the server's id, token, mail and support minutes, is marked registered
''' and saved in MCP, UtenteConfermato becomes True and the window closes. A refusal is shown in the
''' window, which stays open; closing it leaves UtenteConfermato False.
''' </summary>
Friend Class FLoginServer

    Public UtenteConfermato As Boolean = False

    Private Sub FLoginServer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = NT.TR("ACCOUNT")
        LabelControl1.Text = NT.TR("MAIL")
        LabelControl2.Text = NT.TR("PASSWORD")
        SimpleButton1.Text = NT.TR("OK")
        SimpleButton2.Text = NT.TR("CLOSE")
        TextEdit1.Text = NT.AccountMCP(NT.AccountAttuale).MailAccount
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        LabelControl3.Text = ""
        Try
            Dim Utente As JObject = NT.ChiamaServer("user_login", "", New Dictionary(Of String, String) From {{"user_mail", Trim(TextEdit1.Text)}, {"password", TextEdit2.Text}})("user")
            Dim Account As CPocketSell.CSettaggi = NT.AccountMCP(NT.AccountAttuale)
            Account.IdAccount = Utente.Value(Of Integer)("id")
            Account.TokenAccount = Utente.Value(Of String)("token")
            Account.MailAccount = Utente.Value(Of String)("user_mail")
            Account.MinutiAssistenza = Utente.Value(Of Single)("assistenza_minuti")
            Account.UtenteRegistrato = True
            If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                LabelControl3.Text = Errore.MessaggioErrore
                Exit Sub
            End If
            UtenteConfermato = True
            Close()
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized
            LabelControl3.Text = NT.TR("WRONGUSERPASSWORD")
        Catch ex As Exception
            LabelControl3.Text = ex.Message
        End Try
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Close()
    End Sub

End Class
