' Part of the server stand-in (stubs/Server, see MServer.vb): the cloud databases that Zenrerex's
' CSincro syncs with. Each is data\cloud\<db>.json (its owner, guests, plan and, by key, the latest
' of its tables, fields, users, rows and attachments, each with the count "seq" of the change that
' put it there and the time "time" it came) and data\cloud\<db>\ (the attachments' bytes).
' Every action takes the account's token in the query and a JSON body, and answers JSON or, on a
' refusal, {"error": code, "message": text}: 401 not_logged, 403 not the database's owner or guest,
' 404 no such database, file or counter, 413 space used up, 414 users over the plan, 415 no room for
' another guest, 420 plan expired.
'   cloud_account     {} -> {"user", "databases": [{db, label, seed, admin, tier, expiry, users, user}]}
'   cloud_create      {label, seed, package} -> {db, tier, tids}: a new database (its name the service's) on the free
'                     plan "0" of the account, holding the package (the caller's rows)
'   cloud_sync        {db, tids, since, [package]} -> {tids, package, files}: keeps the package's
'                     items that are not older (by tid) than what it holds and answers what changed
'                     since the count tids (or, with since >= 0, came from the time since on), what
'                     the caller lost included, with the count it is now at
'   cloud_file        {db, gguidfile} -> the attachment's bytes
'   cloud_counter     {db, gguid} -> {numero, mask, data}: the counter's next number
'   cloud_counters    {db, counters: [{gguid, countervalue, countermask, counterlabel}]} sets them
'   cloud_guest_add   {db, email, categories} -> {gguid, tid_sync, categories, user_grant}; an account
'                     that does not exist is made, its password recorded in cloud_mail.jsonl (its BCrypt hash in cloud_passwords.json)
'   cloud_guest_remove {db, gguid}; cloud_rename {db, label}; cloud_tolocal {db} (deletes it)
'   cloud_geocoding   {address} or {lat, lng} -> {"results": [{formatted, location: {lat, lng}}]}
'                     from geocoding.json of the data folder: [{"formatted", "lat", "lng"}]
'   cloud_package     {name, seed, system, type, package}: kept in packages\, listed in the account's items
'                     (user_items) as {type, name, description: the system, date, product_code, seed}
'   cloud_db_created  {db, label}: recorded in cloud_created.jsonl
'   admin_cloud       {db, [tier], [space], [users], [expiry]}: the plan of a database
Imports Newtonsoft.Json

Module Cloud

    Private ReadOnly Blocco As New Object
    ''' <summary>The plans: space in bytes and users (the owner included).</summary>
    Private ReadOnly Piani As New Dictionary(Of String, Long()) From {{"0", {50L << 20, 3}}, {"s", {500L << 20, 5}}, {"m", {2L << 30, 10}}, {"l", {10L << 30, 20}}, {"per_user", {10L << 30, 1}}}
    Private ReadOnly Sezioni As String() = {"tables", "fields", "users", "sync_box"}

    Private Class CRifiuto
        Inherits Exception
        Public ReadOnly Stato As Integer, Codice As String
        Public Sub New(Stato As Integer, Codice As String, Messaggio As String)
            MyBase.New(Messaggio)
            Me.Stato = Stato
            Me.Codice = Codice
        End Sub
    End Class

    Private Function Ora() As Double
        Return CDbl(DateTime.UtcNow.ToString("yyyyMMddHHmmss"))
    End Function

    ''' <summary>Runs an action on the account of the token, under the lock; a CRifiuto is its refusal.</summary>
    Private Sub Esegui(R As CRichiesta, Azione As Func(Of JObject, JObject, Object))
        Try
            Dim Risposta As Object
            SyncLock Blocco
                Dim Conto As JObject = If(R.Parametro("token") = "", Nothing, ContoDi("token", R.Parametro("token")))
                If Conto Is Nothing Then Throw New CRifiuto(401, "not_logged", "not logged in")
                Risposta = Azione(Conto, R.CorpoJson())
            End SyncLock
            If TypeOf Risposta Is Byte() Then R.Invia(200, Risposta, "application/octet-stream") Else R.Rispondi(200, Risposta)
        Catch ex As CRifiuto
            R.Rispondi(ex.Stato, New JObject From {{"error", ex.Codice}, {"message", ex.Message}})
        End Try
    End Sub

    Private Function Conti() As JArray
        Return If(File.Exists(Dato("accounts.json")), JArray.Parse(File.ReadAllText(Dato("accounts.json"))), New JArray)
    End Function

    Private Function ContoDi(Chiave As String, Valore As String) As JObject
        Return Conti().OfType(Of JObject).FirstOrDefault(Function(c) String.Equals(c.Value(Of String)(Chiave), Valore, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function Percorso(Db As String) As String
        Return Dato("cloud", Db & ".json")
    End Function

    Private Function Elenco() As IEnumerable(Of JObject)
        Directory.CreateDirectory(Dato("cloud"))
        Return Directory.GetFiles(Dato("cloud"), "*.json").Select(Function(f) JObject.Parse(File.ReadAllText(f)))
    End Function

    ''' <summary>The database, if the account is its owner or (unless SoloProprietario) a guest.</summary>
    Private Function Apri(Conto As JObject, Db As String, Optional SoloProprietario As Boolean = False) As JObject
        If Db Is Nothing OrElse Db = "" OrElse Db.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse Not File.Exists(Percorso(Db)) Then Throw New CRifiuto(404, "404", "no such database")
        Dim D As JObject = JObject.Parse(File.ReadAllText(Percorso(Db)))
        If Not Proprietario(D, Conto) AndAlso (SoloProprietario OrElse Not Ospite(D, Conto)) Then Throw New CRifiuto(403, "403", "the account has no access to this database")
        Return D
    End Function

    Private Function Proprietario(D As JObject, Conto As JObject) As Boolean
        Return D.Value(Of Integer)("owner") = Conto.Value(Of Integer)("id")
    End Function

    Private Function Ospite(D As JObject, Conto As JObject) As Boolean
        Return D("guests").Any(Function(g) g.Value(Of Integer)("id") = Conto.Value(Of Integer)("id"))
    End Function

    Private Sub Salva(D As JObject)
        File.WriteAllText(Percorso(D("db").ToString), D.ToString(Formatting.None))
    End Sub

    ''' <summary>Bytes held: the rows as text and the attachments.</summary>
    Private Function Occupato(D As JObject) As Long
        Dim Totale As Long = 0
        For Each S As String In Sezioni
            Totale += CType(D(S), JObject).Properties.Sum(Function(p) CLng(p.Value("row").ToString(Formatting.None).Length))
        Next
        Return Totale + CType(D("files"), JObject).Properties.Sum(Function(p) p.Value("row").Value(Of Long)("size"))
    End Function

    ''' <summary>Users that may log in (so_localusers not deleted).</summary>
    Private Function Utenti(D As JObject) As Integer
        Return CType(D("sync_box"), JObject).Properties.Where(Function(p) p.Name.StartsWith("so_localusers|") AndAlso p.Value("row").Value(Of String)("command") <> "delete" AndAlso Valori(p.Value("row")).Value(Of Double)("eli") = 0).Count()
    End Function

    Private Function Valori(Riga As JToken) As JObject
        Return If(JsonConvert.DeserializeObject(Of JObject)(If(Riga.Value(Of String)("cvalues"), "")), New JObject)
    End Function

    ''' <summary>Puts an item under its key when it is not older than the one there and differs from it; Fatti and Persi take the keys kept and refused.</summary>
    Private Sub Metti(D As JObject, Sezione As String, Chiave As String, Riga As JObject, Quando As Double, Fatti As HashSet(Of String), Persi As HashSet(Of String))
        Dim Voci As JObject = D(Sezione)
        Dim Vecchia As JToken = Voci(Chiave)
        Dim Tid As Double = If(Riga.Value(Of Double?)("tid"), 0)
        If Vecchia IsNot Nothing AndAlso Vecchia.Value(Of Double)("tid") > Tid Then
            Persi.Add(Sezione & ":" & Chiave)
            Return
        End If
        If Vecchia IsNot Nothing AndAlso JToken.DeepEquals(Vecchia("row"), Riga) Then Return
        D("seq") = D.Value(Of Long)("seq") + 1
        Voci(Chiave) = New JObject From {{"seq", D("seq")}, {"time", Quando}, {"tid", Tid}, {"row", Riga}}
        Fatti.Add(Sezione & ":" & Chiave)
        Persi.Remove(Sezione & ":" & Chiave)
    End Sub

    ''' <summary>Applies a package: a deleted table takes its fields and rows with it; a counter never goes back.</summary>
    Private Sub Applica(D As JObject, Pacchetto As JObject, Fatti As HashSet(Of String), Persi As HashSet(Of String))
        If Pacchetto Is Nothing Then Return
        Dim Quando As Double = Ora()
        For Each T As JObject In If(Pacchetto("tables"), New JArray)
            Dim Nome As String = LCase(T("tablename").ToString)
            Metti(D, "tables", Nome, T, Quando, Fatti, Persi)
            If T.Value(Of Double?)("eli") = 1 AndAlso Fatti.Contains("tables:" & Nome) Then
                For Each S As String In {"fields", "sync_box"}
                    For Each P In CType(D(S), JObject).Properties.Where(Function(x) x.Name.StartsWith(Nome & "|")).ToList()
                        P.Remove()
                    Next
                Next
            End If
        Next
        For Each C As JObject In If(Pacchetto("fields"), New JArray)
            Metti(D, "fields", LCase(C("tablename").ToString & "|" & C("fieldname").ToString), C, Quando, Fatti, Persi)
        Next
        For Each U As JObject In If(Pacchetto("users"), New JArray)
            Metti(D, "users", U("gguid").ToString, U, Quando, Fatti, Persi)
        Next
        For Each Riga As JObject In If(Pacchetto("sync_box"), New JArray)
            Dim Nome As String = LCase(Riga("tablename").ToString)
            ' One settings row per database, whichever installation made it.
            Dim Chiave As String = Nome & "|" & If(Nome = "so_settings", "*", Riga("gguid").ToString)
            Dim Vecchia As JToken = CType(D("sync_box"), JObject)(Chiave)
            If Nome = "so_counters" AndAlso Vecchia IsNot Nothing AndAlso Riga.Value(Of String)("command") <> "delete" Then
                Dim Nuovi As JObject = Valori(Riga), Vecchi As JObject = Valori(Vecchia("row"))
                Nuovi("countervalue") = Math.Max(Nuovi.Value(Of Double)("countervalue"), Vecchi.Value(Of Double)("countervalue"))
                Riga("cvalues") = Nuovi.ToString(Formatting.None)
            End If
            Metti(D, "sync_box", Chiave, Riga, Quando, Fatti, Persi)
        Next
        Directory.CreateDirectory(Dato("cloud", D("db").ToString))
        For Each F As JObject In If(Pacchetto("files"), New JArray)
            Dim Rif As String = F("gguidrif").ToString
            If Rif.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Continue For
            Dim Voce As New JObject From {{"gguidrif", Rif}, {"tablename", F("tablename")}, {"type", If(F("type"), 0)}, {"filename", If(F("filename"), "")}, {"tid", F("tid")}, {"deleted", F.Value(Of Boolean)("deleted")}, {"size", 0}, {"hash", ""}}
            Dim Contenuto As Byte() = If(Voce.Value(Of Boolean)("deleted"), {}, Convert.FromBase64String(F.Value(Of String)("data")))
            If Contenuto.Length > 0 Then
                Voce("size") = Contenuto.Length
                Using Sha = Security.Cryptography.SHA1.Create()
                    Voce("hash") = Convert.ToBase64String(Sha.ComputeHash(Contenuto))
                End Using
            End If
            ' The same bytes sent again change nothing.
            Dim Vecchia As JToken = CType(D("files"), JObject)(Rif)
            If Vecchia IsNot Nothing AndAlso Vecchia("row")("hash").ToString = Voce("hash").ToString AndAlso Vecchia("row").Value(Of Boolean)("deleted") = Voce.Value(Of Boolean)("deleted") Then Continue For
            Metti(D, "files", Rif, Voce, Quando, Fatti, Persi)
            If Not Fatti.Contains("files:" & Rif) Then Continue For
            Dim Nome As String = Dato("cloud", D("db").ToString, Rif)
            If Contenuto.Length > 0 Then File.WriteAllBytes(Nome, Contenuto) Else File.Delete(Nome)
        Next
    End Sub

    ''' <summary>Refuses a package that takes the database over its plan, by space (413) or users (414), or an expired plan (420).</summary>
    Private Sub ControllaPiano(D As JObject, Spazio As Long, NumeroUtenti As Integer)
        Dim Piano As JToken = D("plan")
        If Piano.Value(Of Double)("expiry") <> 0 AndAlso Piano.Value(Of Double)("expiry") < Ora() Then Throw New CRifiuto(420, "420", "the cloud plan has expired")
        Dim Occupati As Long = Occupato(D)
        If Occupati > Piano.Value(Of Long)("space") AndAlso Occupati > Spazio Then Throw New CRifiuto(413, "413", "the cloud space is used up")
        Dim Presenti As Integer = Utenti(D)
        If Presenti > Piano.Value(Of Integer)("users") AndAlso Presenti > NumeroUtenti Then Throw New CRifiuto(414, "414", "the cloud plan has no room for more users")
    End Sub

    ''' <summary>What changed since the count Tids (or came from the time Dal on, for Dal >= 0), less what the caller just gave, with what it lost.</summary>
    Private Function Risposta(D As JObject, Tids As Double, Dal As Double, Fatti As HashSet(Of String), Persi As HashSet(Of String)) As JObject
        Dim Pacchetto As New JObject From {{"data", New JObject From {{"SEED", D("seed")}}}}
        For Each S As String In Sezioni.Concat({"files"})
            Dim Lista As New JArray
            For Each P As JProperty In CType(D(S), JObject).Properties
                Dim Nuova As Boolean = If(Dal >= 0, P.Value.Value(Of Double)("time") >= Dal, P.Value.Value(Of Double)("seq") > Tids)
                If (Nuova AndAlso Not Fatti.Contains(S & ":" & P.Name)) OrElse Persi.Contains(S & ":" & P.Name) Then Lista.Add(P.Value("row"))
            Next
            Pacchetto(S) = Lista
        Next
        Dim Files As JToken = Pacchetto("files")
        Pacchetto.Remove("files")
        Return New JObject From {{"tids", D("seq")}, {"package", Pacchetto}, {"files", Files}}
    End Function

    ''' <summary>A row of the sync box holding the values of one table row.</summary>
    Private Function RigaSyncBox(Tabella As String, Valori As JObject) As JObject
        Return New JObject From {{"gguid", Valori("gguid")}, {"tid", Valori("tid")}, {"arc", 0}, {"ut", ""}, {"uta", ""}, {"client", 0}, {"tablename", Tabella}, {"command", "insert"}, {"cvalues", Valori.ToString(Formatting.None)}}
    End Function

    ''' <summary>The BCrypt hash of an account's password, which a database's users hold: the account's own, or that of the password this service made for it.</summary>
    Private Function Hash(Conto As JObject) As String
        If Conto.Value(Of String)("password_hash") IsNot Nothing Then Return Conto.Value(Of String)("password_hash")
        Return Hashes().Value(Of String)(LCase(Conto.Value(Of String)("user_mail")))
    End Function

    Private Function Hashes() As JObject
        Return If(File.Exists(Dato("cloud_passwords.json")), JObject.Parse(File.ReadAllText(Dato("cloud_passwords.json"))), New JObject)
    End Function

    <Azione("cloud_account")>
    Private Sub Conto(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim Basi As New JArray
                      For Each D As JObject In Elenco().Where(Function(x) Proprietario(x, Utente) OrElse Ospite(x, Utente))
                          ' The user name the account logs in with: its row among the users.
                          Dim Riga As JObject = CType(D("sync_box"), JObject).Properties.Where(Function(p) p.Name.StartsWith("so_localusers|")).Select(Function(p) Valori(p.Value("row"))).FirstOrDefault(Function(v) v.Value(Of Double)("id") = Utente.Value(Of Integer)("id"))
                          Basi.Add(New JObject From {{"db", D("db")}, {"label", D("label")}, {"seed", D("seed")}, {"admin", Proprietario(D, Utente)}, {"tier", D("plan")("tier")}, {"expiry", D("plan")("expiry")}, {"users", D("plan")("users")}, {"user", If(Riga?.Value(Of String)("username"), Utente.Value(Of String)("user_mail"))}})
                      Next
                      Return New JObject From {{"user", New JObject From {{"id", Utente("id")}, {"user_mail", Utente("user_mail")}, {"name", Utente("name")}}}, {"databases", Basi}}
                  End Function)
    End Sub

    <Azione("cloud_create")>
    Private Sub Crea(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      ' The service names it: a local database's name (made from its label) may be taken on another installation.
                      Dim Db As String = "cloud_" & Guid.NewGuid().ToString("N").Substring(0, 12)
                      Directory.CreateDirectory(Dato("cloud"))
                      Dim Piano As Long() = Piani("0")
                      Dim D As New JObject From {{"db", Db}, {"label", Corpo("label")}, {"seed", If(Corpo.Value(Of String)("seed"), "")}, {"owner", Utente("id")},
                                                 {"plan", New JObject From {{"tier", "0"}, {"space", Piano(0)}, {"users", Piano(1)}, {"expiry", 0}}}, {"seq", 0}, {"guests", New JArray},
                                                 {"tables", New JObject}, {"fields", New JObject}, {"users", New JObject}, {"sync_box", New JObject}, {"files", New JObject}}
                      Try
                          Applica(D, TryCast(Corpo("package"), JObject), New HashSet(Of String), New HashSet(Of String))
                          ControllaPiano(D, 0, 0)
                      Catch
                          If Directory.Exists(Dato("cloud", Db)) Then Directory.Delete(Dato("cloud", Db), True)
                          Throw
                      End Try
                      Salva(D)
                      Return New JObject From {{"db", Db}, {"tier", "0"}, {"tids", D("seq")}}
                  End Function)
    End Sub

    <Azione("cloud_sync")>
    Private Sub Sincronizza(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim D As JObject = Apri(Utente, Corpo.Value(Of String)("db"))
                      Dim Fatti As New HashSet(Of String), Persi As New HashSet(Of String)
                      Dim Spazio As Long = Occupato(D), NumeroUtenti As Integer = Utenti(D)
                      Applica(D, TryCast(Corpo("package"), JObject), Fatti, Persi)
                      ControllaPiano(D, Spazio, NumeroUtenti)
                      If Fatti.Count > 0 Then Salva(D)
                      Return Risposta(D, Corpo.Value(Of Double)("tids"), If(Corpo.Value(Of Double?)("since"), -1), Fatti, Persi)
                  End Function)
    End Sub

    <Azione("cloud_file")>
    Private Sub Allegato(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim D As JObject = Apri(Utente, Corpo.Value(Of String)("db"))
                      Dim Voce As JToken = CType(D("files"), JObject)(If(Corpo.Value(Of String)("gguidfile"), ""))
                      If Voce Is Nothing OrElse Voce("row").Value(Of Boolean)("deleted") Then Throw New CRifiuto(404, "404", "no such file")
                      Return File.ReadAllBytes(Dato("cloud", D("db").ToString, Voce("row")("gguidrif").ToString))
                  End Function)
    End Sub

    ''' <summary>The counter's row with its values changed by Cambia, kept as the latest; Nothing when there is none and Crea is False.</summary>
    Private Function CambiaContatore(D As JObject, GGUID As String, Cambia As Action(Of JObject), Crea As Boolean) As JObject
        Dim Chiave As String = "so_counters|" & GGUID
        Dim Voce As JToken = CType(D("sync_box"), JObject)(Chiave)
        If Voce Is Nothing OrElse Voce("row").Value(Of String)("command") = "delete" Then
            If Not Crea Then Return Nothing
            Voce = New JObject From {{"tid", 0}, {"row", RigaSyncBox("so_counters", New JObject From {{"gguid", GGUID}, {"eli", 0}, {"arc", 0}})}}
        End If
        Dim Adesso As Double = Math.Max(Ora(), Voce.Value(Of Double)("tid"))
        Dim Dati As JObject = Valori(Voce("row"))
        Cambia(Dati)
        Dati("tidserver") = Adesso
        Dati("tid") = Adesso
        Metti(D, "sync_box", Chiave, RigaSyncBox("so_counters", Dati), Adesso, New HashSet(Of String), New HashSet(Of String))
        Return Dati
    End Function

    <Azione("cloud_counter")>
    Private Sub Contatore(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim D As JObject = Apri(Utente, Corpo.Value(Of String)("db"))
                      Dim Dati As JObject = CambiaContatore(D, Corpo.Value(Of String)("gguid"), Sub(v) v("countervalue") = v.Value(Of Double)("countervalue") + 1, False)
                      If Dati Is Nothing Then Throw New CRifiuto(404, "404", "no such counter")
                      Salva(D)
                      Return New JObject From {{"numero", Dati("countervalue")}, {"mask", If(Dati("countermask"), "")}, {"data", Dati("tidserver")}}
                  End Function)
    End Sub

    <Azione("cloud_counters")>
    Private Sub Contatori(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim D As JObject = Apri(Utente, Corpo.Value(Of String)("db"))
                      For Each C As JObject In If(Corpo("counters"), New JArray)
                          CambiaContatore(D, C("gguid").ToString, Sub(v)
                                                                      For Each K As String In {"countervalue", "countermask", "counterlabel"}
                                                                          If C(K) IsNot Nothing Then v(K) = C(K)
                                                                      Next
                                                                  End Sub, True)
                      Next
                      Salva(D)
                      Return New JObject From {{"result", "ok"}}
                  End Function)
    End Sub

    <Azione("cloud_guest_add")>
    Private Sub AggiungiOspite(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim D As JObject = Apri(Utente, Corpo.Value(Of String)("db"), True)
                      Dim Mail As String = LCase(Trim(If(Corpo.Value(Of String)("email"), "")))
                      If Mail = "" Then Throw New CRifiuto(400, "400", "no e-mail address")
                      Dim Nuovo As JObject = ContoDi("user_mail", Mail)
                      If Nuovo IsNot Nothing AndAlso Proprietario(D, Nuovo) Then Throw New CRifiuto(409, "409", "the account owns this database")
                      Dim Gia As JToken = If(Nuovo Is Nothing, Nothing, D("guests").FirstOrDefault(Function(g) g.Value(Of Integer)("id") = Nuovo.Value(Of Integer)("id")))
                      Dim Riga As JObject
                      If Gia IsNot Nothing Then
                          Riga = Valori(D("sync_box")("so_localusers|" & Gia("gguid").ToString)("row"))
                      Else
                          If Utenti(D) >= D("plan").Value(Of Integer)("users") Then Throw New CRifiuto(415, "415", "the cloud plan has no room for another user")
                          If Nuovo Is Nothing Then
                              ' The account is made and its password sent to it.
                              Dim Password As String = Guid.NewGuid().ToString("N").Substring(0, 10)
                              Account.Crea(New JObject From {{"user_mail", Mail}, {"password", Password}})
                              Nuovo = ContoDi("user_mail", Mail)
                              Dim Elenco As JObject = Hashes()
                              Elenco(Mail) = BCrypt.Net.BCrypt.HashPassword(Password)
                              File.WriteAllText(Dato("cloud_passwords.json"), Elenco.ToString())
                              Registra("cloud_mail.jsonl", New JObject From {{"to", Mail}, {"subject", "You are a user of " & D.Value(Of String)("label")}, {"password", Password}})
                          End If
                          If Hash(Nuovo) Is Nothing Then Throw New CRifiuto(409, "409", "the account's password is not known to the cloud")
                          Dim Adesso As Double = Ora(), GGUID As String = Guid.NewGuid().ToString()
                          Riga = New JObject From {{"gguid", GGUID}, {"tid", Adesso}, {"eli", 0}, {"arc", 0}, {"ut", Utente("user_mail")}, {"uta", ""}, {"exp", ""}, {"gguidp", ""}, {"ind", 0}, {"username", Mail},
                                                   {"optionsbase", 0}, {"optionsadmin", 0}, {"param", ""}, {"usermail", Mail}, {"color", -1}, {"id", Nuovo("id")}, {"tap", ""}, {"dsp", ""}, {"dsc", ""}, {"dsq1", 0}, {"dsq2", 0},
                                                   {"utc", Utente("user_mail")}, {"tidc", Adesso}, {"password_hash", Hash(Nuovo)}, {"usercloud", 1}, {"admin", 0}, {"categories", If(Corpo("categories"), 1)}}
                          Dim Fatti As New HashSet(Of String), Persi As New HashSet(Of String)
                          Metti(D, "sync_box", "so_localusers|" & GGUID, RigaSyncBox("so_localusers", Riga), Adesso, Fatti, Persi)
                          Metti(D, "users", GGUID, New JObject From {{"gguid", GGUID}, {"tid", Adesso}, {"eli", 0}, {"arc", 0}, {"ut", Utente("user_mail")}, {"username", Mail}, {"password_hash", Hash(Nuovo)},
                                                                     {"param", "{}"}, {"categories", Riga("categories")}, {"admin", 0}, {"id", Nuovo("id")}, {"ind", 0}}, Adesso, Fatti, Persi)
                          CType(D("guests"), JArray).Add(New JObject From {{"id", Nuovo("id")}, {"gguid", GGUID}})
                          Salva(D)
                      End If
                      Return New JObject From {{"gguid", Riga("gguid")}, {"tid_sync", Riga("tid")}, {"categories", Riga("categories")},
                                               {"user_grant", New JObject From {{"id", Riga("id")}, {"email", Mail}, {"password", Riga("password_hash")}}}}
                  End Function)
    End Sub

    <Azione("cloud_guest_remove")>
    Private Sub RimuoviOspite(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim D As JObject = Apri(Utente, Corpo.Value(Of String)("db"), True)
                      For Each G As JToken In D("guests").Where(Function(x) x.Value(Of String)("gguid") = Corpo.Value(Of String)("gguid")).ToList()
                          G.Remove()
                      Next
                      Salva(D)
                      Return New JObject From {{"result", "ok"}}
                  End Function)
    End Sub

    <Azione("cloud_rename")>
    Private Sub Rinomina(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim D As JObject = Apri(Utente, Corpo.Value(Of String)("db"), True)
                      D("label") = Corpo("label")
                      Salva(D)
                      Return New JObject From {{"result", "ok"}}
                  End Function)
    End Sub

    <Azione("cloud_tolocal")>
    Private Sub InLocale(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim Db As String = Apri(Utente, Corpo.Value(Of String)("db"), True)("db").ToString
                      File.Delete(Percorso(Db))
                      If Directory.Exists(Dato("cloud", Db)) Then Directory.Delete(Dato("cloud", Db), True)
                      Return New JObject From {{"result", "ok"}}
                  End Function)
    End Sub

    <Azione("cloud_geocoding")>
    Private Sub Geocodifica(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim Luoghi As JArray = If(File.Exists(Dato("geocoding.json")), JArray.Parse(File.ReadAllText(Dato("geocoding.json"))), New JArray)
                      Dim Scelti As IEnumerable(Of JToken)
                      If Corpo("address") IsNot Nothing Then
                          ' Every word of the address is in the place's.
                          Dim Parole As String() = LCase(Corpo("address").ToString).Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                          Scelti = Luoghi.Where(Function(l) Parole.Length > 0 AndAlso Parole.All(Function(p) LCase(l.Value(Of String)("formatted")).Contains(p)))
                      Else
                          ' The nearest place, within about a kilometre.
                          Dim Distanza As Func(Of JToken, Double) = Function(l) Math.Abs(l.Value(Of Double)("lat") - Corpo.Value(Of Double)("lat")) + Math.Abs(l.Value(Of Double)("lng") - Corpo.Value(Of Double)("lng"))
                          Scelti = Luoghi.Where(Function(l) Distanza(l) < 0.01).OrderBy(Distanza).Take(1)
                      End If
                      Return New JObject From {{"results", New JArray(Scelti.Select(Function(l) New JObject From {{"formatted", l("formatted")}, {"location", New JObject From {{"lat", l("lat")}, {"lng", l("lng")}}}}))}}
                  End Function)
    End Sub

    <Azione("cloud_package")>
    Private Sub Pacchetto(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Dim Codice As String = Guid.NewGuid().ToString("N")
                      Directory.CreateDirectory(Dato("packages"))
                      File.WriteAllText(Dato("packages", Codice & ".json"), Corpo("package").ToString(Formatting.None))
                      Dim Elenco As JArray = Conti()
                      Dim Voce As JObject = Elenco.OfType(Of JObject).First(Function(c) c.Value(Of Integer)("id") = Utente.Value(Of Integer)("id"))
                      If Voce("items") Is Nothing Then Voce("items") = New JArray
                      CType(Voce("items"), JArray).Add(New JObject From {{"type", Corpo("type")}, {"name", Corpo("name")}, {"description", Corpo("system")}, {"date", DateTime.UtcNow.ToString("yyyy-MM-dd")}, {"product_code", Codice}, {"seed", Corpo("seed")}})
                      File.WriteAllText(Dato("accounts.json"), Elenco.ToString())
                      Return New JObject From {{"product_code", Codice}}
                  End Function)
    End Sub

    <Azione("cloud_db_created")>
    Private Sub DatabaseCreato(R As CRichiesta)
        Esegui(R, Function(Utente, Corpo)
                      Registra("cloud_created.jsonl", New JObject From {{"account", Utente("id")}, {"db", Corpo("db")}, {"label", Corpo("label")}})
                      Return New JObject From {{"result", "ok"}}
                  End Function)
    End Sub

    <Azione("admin_cloud")>
    Private Sub Piano(R As CRichiesta)
        Dim Corpo As JObject = R.CorpoJson()
        SyncLock Blocco
            Dim Db As String = If(Corpo.Value(Of String)("db"), "")
            If Db = "" OrElse Db.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse Not File.Exists(Percorso(Db)) Then
                R.Rispondi(404, New JObject From {{"error", "404"}, {"message", "no such database"}})
                Return
            End If
            Dim D As JObject = JObject.Parse(File.ReadAllText(Percorso(Db)))
            Dim Tier As String = If(Corpo.Value(Of String)("tier"), "")
            If Piani.ContainsKey(Tier) Then D("plan") = New JObject From {{"tier", Tier}, {"space", Piani(Tier)(0)}, {"users", Piani(Tier)(1)}, {"expiry", D("plan")("expiry")}}
            For Each K As String In {"space", "users", "expiry"}
                If Corpo(K) IsNot Nothing Then D("plan")(K) = Corpo(K)
            Next
            Salva(D)
            R.Rispondi(200, New JObject From {{"plan", D("plan")}})
        End SyncLock
    End Sub

End Module
