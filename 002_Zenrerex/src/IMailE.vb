''' <summary>
''' The mail sender loaded from mailnios4.dll (class CMailZenrerex) into NT.MailEsterna. The
''' program only holds it; it calls no member of it.
''' </summary>
Public Interface IMailE
End Interface
