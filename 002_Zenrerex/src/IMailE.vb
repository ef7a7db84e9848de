''' <summary>
''' The mail sender loaded from mailnios4.dll (class CMailZenrerex) into NT.MailEsterna. When one
''' is loaded, the mail window (CInviaMail) sends through it instead of over SMTP.
''' </summary>
Public Interface IMailE
    Function SendMail(recipients As List(Of String), subject As String, body As String, attachments As List(Of String), errorn As CZenrerex.CError) As Boolean
End Interface
