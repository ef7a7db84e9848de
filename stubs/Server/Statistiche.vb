' Part of the server stand-in (stubs/Server, see MServer.vb): the start statistics (InformaAvvio,
' action stat) and the error reports (FMain.InviaErrori, action stat_error) that the program sends,
' each recorded as one JSON line in stats.log and errors.log of the data folder.

Module Statistiche

    <Azione("stat")>
    Private Sub Statistica(R As CRichiesta)
        Registra("stats.log", R.Parametri())
        R.Rispondi(200, New JObject From {{"result", "ok"}})
    End Sub

    ''' <summary>The query names the report; the body {"error_message": ...} holds its text.</summary>
    <Azione("stat_error")>
    Private Sub Errore(R As CRichiesta)
        Dim Voce As JObject = R.Parametri()
        Voce("error_message") = R.CorpoJson()("error_message")
        Registra("errors.log", Voce)
        R.Rispondi(200, New JObject From {{"result", "ok"}})
    End Sub

End Module
