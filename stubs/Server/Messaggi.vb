' Part of the server stand-in (stubs/Server, see MServer.vb): the message that the program shows in an
' alert. FMain's clock asks for it (client_message: {"message": {...}}, or {"message": null} when none
' is set); admin_message sets it from the body {"type": "popup"|"webview", "message", "link"}, kept in
' message.json of the data folder, and an empty body clears it.

Module Messaggi

    <Azione("client_message")>
    Private Sub Messaggio(R As CRichiesta)
        Dim Valore As JToken = If(File.Exists(Dato("message.json")), JObject.Parse(File.ReadAllText(Dato("message.json"))), JValue.CreateNull())
        R.Rispondi(200, New JObject From {{"message", Valore}})
    End Sub

    <Azione("admin_message")>
    Private Sub Imposta(R As CRichiesta)
        Dim Corpo As JObject = R.CorpoJson()
        If Corpo.Count = 0 Then
            File.Delete(Dato("message.json"))
        Else
            File.WriteAllText(Dato("message.json"), Corpo.ToString())
        End If
        R.Rispondi(200, New JObject From {{"result", "ok"}})
    End Sub

End Module
