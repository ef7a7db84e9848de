' Part of the server stand-in (stubs/Server, see MServer.vb): the online accounts. No sign-in service
' is rebuilt: the only accounts are those made on this server (the option --account mail:password, or
' the action admin_account), kept in accounts.json of the data folder with a hash of the password.
'   user_login     by the query's token (FMain's clock refreshes the account) or by the body
'                  {"user_mail","password"} (FLoginServer): {"user": {"id","user_mail","name","token",
'                  "assistenza_minuti"}}, or 401 {"error": "not_logged"};
'   user_items     by token: {"items": [...]}, what the account holds, listed on its page (CMyIxrirex);
'   admin_account  makes or replaces (by mail) an account from the body {"user_mail","password"
'                  [,"name","assistenza_minuti","items"]}, and answers as user_login does.

Module Account

    Private ReadOnly Blocco As New Object

    Private Function Conti() As JArray
        Return If(File.Exists(Dato("accounts.json")), JArray.Parse(File.ReadAllText(Dato("accounts.json"))), New JArray)
    End Function

    Private Function Impronta(Password As String) As String
        Using Sha = Security.Cryptography.SHA256.Create()
            Return BitConverter.ToString(Sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Password))).Replace("-", "")
        End Using
    End Function

    ''' <summary>The account as sign-in gives it: no password, no items.</summary>
    Private Function Pubblico(Conto As JObject) As JObject
        Dim Copia = CType(Conto.DeepClone(), JObject)
        Copia.Remove("password")
        Copia.Remove("items")
        Return Copia
    End Function

    Public Function Crea(Dati As JObject) As JObject
        SyncLock Blocco
            Dim Elenco As JArray = Conti()
            Dim Mail As String = Dati.Value(Of String)("user_mail")
            Dim Vecchio = Elenco.FirstOrDefault(Function(c) String.Equals(c.Value(Of String)("user_mail"), Mail, StringComparison.OrdinalIgnoreCase))
            Dim Conto As New JObject
            Conto("id") = If(Vecchio Is Nothing, Elenco.Select(Function(c) c.Value(Of Integer)("id")).DefaultIfEmpty(0).Max() + 1, Vecchio.Value(Of Integer)("id"))
            Conto("user_mail") = Mail
            Conto("name") = If(Dati.Value(Of String)("name"), Mail)
            Conto("password") = Impronta(Dati.Value(Of String)("password"))
            Conto("token") = If(Vecchio Is Nothing, Guid.NewGuid().ToString("N"), Vecchio.Value(Of String)("token"))
            Conto("assistenza_minuti") = If(Dati("assistenza_minuti"), New JValue(0))
            Conto("items") = If(Dati("items"), New JArray)
            If Vecchio IsNot Nothing Then Vecchio.Remove()
            Elenco.Add(Conto)
            File.WriteAllText(Dato("accounts.json"), Elenco.ToString())
            Return Pubblico(Conto)
        End SyncLock
    End Function

    ''' <summary>The account of the query's token, or else of the body's mail and password.</summary>
    Private Function Cerca(R As CRichiesta) As JObject
        Dim Token As String = R.Parametro("token")
        Dim Corpo As JObject = If(Token = "", R.CorpoJson(), New JObject)
        For Each Conto As JObject In Conti()
            If Token <> "" Then
                If Conto.Value(Of String)("token") = Token Then Return Conto
            ElseIf String.Equals(Conto.Value(Of String)("user_mail"), Corpo.Value(Of String)("user_mail"), StringComparison.OrdinalIgnoreCase) AndAlso
                   Conto.Value(Of String)("password") = Impronta(If(Corpo.Value(Of String)("password"), "")) Then
                Return Conto
            End If
        Next
        Return Nothing
    End Function

    <Azione("user_login")>
    Private Sub Accesso(R As CRichiesta)
        Dim Conto As JObject = Cerca(R)
        If Conto Is Nothing Then
            R.Rispondi(401, New JObject From {{"error", "not_logged"}})
        Else
            R.Rispondi(200, New JObject From {{"user", Pubblico(Conto)}})
        End If
    End Sub

    <Azione("user_items")>
    Private Sub Elementi(R As CRichiesta)
        Dim Conto As JObject = If(R.Parametro("token") = "", Nothing, Cerca(R))
        If Conto Is Nothing Then
            R.Rispondi(401, New JObject From {{"error", "not_logged"}})
        Else
            R.Rispondi(200, New JObject From {{"items", Conto("items")}})
        End If
    End Sub

    <Azione("admin_account")>
    Private Sub NuovoConto(R As CRichiesta)
        R.Rispondi(200, New JObject From {{"user", Crea(R.CorpoJson())}})
    End Sub

End Module
