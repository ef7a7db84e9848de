' Part of the server stand-in (stubs/Server, see MServer.vb): the folders that the program reads and
' writes by path. _updates serves data\updates (laid there by whoever runs the server: the list file
' <SIGLA>_<LANG>_<version>.TXT beside the update zip <SIGLA>_<LANG>_<version>.<extension>);
' _databases keeps in data\databases the databases that the options page sends.
' GET /<folder>/?ext=X lists the files of extension X as [{"name": ...}]; GET /<folder>/<name> gives
' one; POST or PUT /_databases/<name> stores one (a form upload or the bare file).

Module Cartelle

    <Azione("_updates")>
    Private Sub Aggiornamenti(R As CRichiesta)
        Servi(R, "updates", False)
    End Sub

    <Azione("_databases")>
    Private Sub Databases(R As CRichiesta)
        Servi(R, "databases", True)
    End Sub

    Private Sub Servi(R As CRichiesta, Nome As String, Scrivibile As Boolean)
        Dim Cartella As String = Dato(Nome)
        Directory.CreateDirectory(Cartella)
        If R.Percorso.Length < 2 Then
            Dim Elenco As New JArray
            For Each Voce In Directory.GetFiles(Cartella).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)
                If String.Equals(Path.GetExtension(Voce), "." & R.Parametro("ext"), StringComparison.OrdinalIgnoreCase) Then Elenco.Add(New JObject From {{"name", Voce}})
            Next
            R.Rispondi(200, Elenco)
            Return
        End If
        Dim Percorso As String = Path.Combine(Cartella, Path.GetFileName(R.Percorso(1)))
        If R.Metodo = "GET" Then
            If File.Exists(Percorso) Then
                R.Invia(200, File.ReadAllBytes(Percorso), "application/octet-stream")
            Else
                R.Rispondi(404, New JObject From {{"error", "no such file"}})
            End If
        ElseIf Scrivibile Then
            File.WriteAllBytes(Percorso, R.FileInviato())
            R.Rispondi(200, New JObject From {{"result", "ok"}})
        Else
            R.Rispondi(405, New JObject From {{"error", "read only"}})
        End If
    End Sub

End Module
