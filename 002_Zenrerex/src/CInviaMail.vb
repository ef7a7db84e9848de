Imports Newtonsoft.Json.Linq

''' <summary>
''' The mail window: recipients, subject, text and attachments. It sends through the mail plug-in
''' (NT.MailEsterna) when one is loaded, else over SMTP with the user's mail settings: the "SMTP"
''' entry of the user's parameters (NT.Sistema.ParametriUtente, so_localusers.param) as {server,
''' port, ssl, from, user, password}, shown in the window and kept there after a mail is sent.
''' </summary>
Friend Class CInviaMail

    ''' <summary>
    ''' Trimmed addresses without duplicates; they only fill the recipients box when the window is
    ''' shown, and Invia reads the box, not this list.
    ''' </summary>
    Private ReadOnly Destinatari As New List(Of String)
    ''' <summary>
    ''' Full paths, not checked or deduplicated; both the plug-in and SMTP receive them.
    ''' </summary>
    Private ReadOnly Allegati As New List(Of String)

    Public Sub New()
        InitializeComponent()
        Text = NT.TR("SENDMAIL")
        LabelControl1.Text = NT.TR("SENDTO")
        LabelControl2.Text = NT.TR("SUBJECT")
        LabelControl3.Text = NT.TR("ATTACHMENTS")
        LabelControl5.Text = NT.TR("MAILSERVER")
        LabelControl6.Text = NT.TR("MAILFROM")
        LabelControl7.Text = NT.TR("USERNAME") & " / " & NT.TR("PASSWORD")
        SimpleButton1.Text = NT.TR("SEND")
        SimpleButton2.Text = NT.TR("CLOSE")
        BackColor = NT.ColoreSfondoFinestre

        ' The port is appended only when above 0, so host H with port 587 shows "H:587", and with
        ' no port it shows just H, which Invia then sends on 25.
        Dim S As JObject = Impostazioni()
        If Not IsNothing(S) Then
            TextEdit3.Text = S.Value(Of String)("server") & If(S.Value(Of Integer)("port") > 0, ":" & S.Value(Of Integer)("port"), "")
            CheckBox1.Checked = S.Value(Of Boolean)("ssl")
            TextEdit4.Text = S.Value(Of String)("from")
            TextEdit5.Text = S.Value(Of String)("user")
            ' The password is kept encrypted in the parameters and decrypted only for the box.
            TextEdit6.Text = NT.DECRIPTA(S.Value(Of String)("password"))
        End If
        ' The plug-in sends on its own: the SMTP rows are not needed.
        If Not IsNothing(NT.MailEsterna) Then
            ' Rows 4 to 6 are collapsed to zero height and both of their cells are hidden.
            For r As Integer = 4 To 6
                TableLayoutPanel1.RowStyles(r).Height = 0
                TableLayoutPanel1.GetControlFromPosition(0, r).Visible = False
                TableLayoutPanel1.GetControlFromPosition(1, r).Visible = False
            Next
        End If
    End Sub

    Private Function Impostazioni() As JObject
        ' Returns Nothing when there is no system, no user parameters, or an SMTP entry that is
        ' not a JObject; the fields then stay empty.
        If IsNothing(NT.Sistema) OrElse IsNothing(NT.Sistema.ParametriUtente) Then Return Nothing
        Return TryCast(NT.Sistema.ParametriUtente("SMTP"), JObject)
    End Function

    Public Sub AddRecipientTo(Indirizzo As String)
        ' Trimming before both the check and the add makes " a" and "a" count once; blank input is
        ' ignored, and the comparison is case-sensitive.
        If Trim(Indirizzo) <> "" AndAlso Not Destinatari.Contains(Trim(Indirizzo)) Then Destinatari.Add(Trim(Indirizzo))
    End Sub

    Public Sub AddAttachment(Percorso As String)
        Allegati.Add(Percorso)
    End Sub

    ''' <summary>Shows the window with the recipients added so far, the subject and the text.</summary>
    Public Sub SendMailPopup(Oggetto As String, Corpo As String)
        ' Joined with "; ", which Invia's split accepts; the user may edit the box before sending.
        TextEdit1.Text = String.Join("; ", Destinatari)
        TextEdit2.Text = Oggetto
        MemoEdit1.Text = Corpo
        ' Only file names are shown; the full paths stay in Allegati for sending.
        LabelControl4.Text = String.Join(", ", Allegati.Select(Function(a) IO.Path.GetFileName(a)))
        Show()
    End Sub

    ''' <summary>Sends the mail as the window shows it; the recipients are separated by ";" or ",".</summary>
    Public Function Invia(ByRef errore As CPocketSell.CErrore) As Boolean
        ' Resetting first means a True result never carries an earlier error.
        errore.Reset()
        ' For example, "a; b,,c " becomes [a, b, c]; empty pieces are dropped.
        Dim A As List(Of String) = TextEdit1.Text.Split(";"c, ","c).Select(Function(x) Trim(x)).Where(Function(x) x <> "").ToList
        If A.Count = 0 Then
            errore.CodiceErrore = "E481"
            errore.MessaggioErrore = NT.TR("NOADDRESSMAIL")
            Return False
        End If
        Try
            If Not IsNothing(NT.MailEsterna) Then
                Dim ER As New CZenrerex.CError
                ' When a plug-in is loaded, its result decides: SMTP is never tried and the
                ' settings are not saved.
                If NT.MailEsterna.SendMail(A, TextEdit2.Text, MemoEdit1.Text, Allegati, ER) Then Return True
                errore.CodiceErrore = "E482"
                errore.MessaggioErrore = ER.Message
                Return False
            End If

            Dim Server As String = Trim(TextEdit3.Text)
            Dim Porta As Integer = 25
            ' The last colon splits host and port, so "H:587" gives H and 587. A non-numeric port
            ' makes CInt throw, which is reported as E483.
            If InStrRev(Server, ":") > 0 Then
                Porta = CInt(Mid(Server, InStrRev(Server, ":") + 1))
                Server = Mid(Server, 1, InStrRev(Server, ":") - 1)
            End If
            ' Using disposes the client and the message, including its attachments, even when Send
            ' throws.
            Using Client As New Net.Mail.SmtpClient(Server, Porta), Messaggio As New Net.Mail.MailMessage
                Messaggio.From = New Net.Mail.MailAddress(Trim(TextEdit4.Text))
                For Each Indirizzo As String In A
                    Messaggio.To.Add(Indirizzo)
                Next
                Messaggio.Subject = TextEdit2.Text
                Messaggio.Body = MemoEdit1.Text
                For Each Percorso As String In Allegati
                    Messaggio.Attachments.Add(New Net.Mail.Attachment(Percorso))
                Next
                Client.EnableSsl = CheckBox1.Checked
                ' Credentials are set only when a user name is given.
                If TextEdit5.Text <> "" Then Client.Credentials = New Net.NetworkCredential(TextEdit5.Text, TextEdit6.Text)
                Client.Send(Messaggio)
            End Using

            ' Reached only after Send succeeds; server and port are stored separately and
            ' recombined by the constructor, and the password is encrypted again.
            If Not IsNothing(NT.Sistema?.ParametriUtente) Then
                NT.Sistema.ParametriUtente("SMTP") = New JObject From {{"server", Server}, {"port", Porta}, {"ssl", CheckBox1.Checked},
                    {"from", Trim(TextEdit4.Text)}, {"user", TextEdit5.Text}, {"password", NT.CRIPTA(TextEdit6.Text)}}
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E483"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        ' On success the window closes; on failure it stays open with its fields for another try.
        If Invia(Errore) Then
            FM.VisualizzaConferma(NT.TR("MAILSENT"))
            Close()
        Else
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Close()
    End Sub

End Class
