Imports System.Net
Imports DevExpress.XtraBars.Navigation
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The cloud part of CSincro. Every call is a POST of a JSON object to the cloud service at
''' NT.IndirizzoServer, "?action=cloud_…&amp;token=" the account's token; a refusal comes back as
''' {"error": code, "message": text}, the code going into errore.CodiceErrore ("not_logged" for a
''' token the service doesn't know; 413 space used up, 414 users over the plan, 420 plan expired,
''' 415 no room for another cloud user).
''' A sync sends what changed here since the last one (Sistema.TID, the time it started): the
''' rows of so_tables, so_fields, so_users and of the other tables whose tid is not older, the
''' deletions logged in lo_cleanbox (a row as command "delete", gguidrif "1" a table, "2" a
''' "table|field") and the attachments of lo_file and lo_cleanfile; the service keeps the latest
''' of each (by tid) and answers with what changed there since this installation's last answer
''' (Sistema.TIDServer, the service's own count), a package that InstallaPacchetto applies.
''' </summary>
Partial Friend Class CSincro

    ''' <summary>Tables that each installation keeps for itself; so_tables, so_fields and so_users travel as tables, fields and users.</summary>
    Private Shared ReadOnly TabelleNonSincronizzate As String() = {"so_tables", "so_fields", "so_users", "so_dbversion", "so_my", "so_tempimport"}
    Private Shared ReadOnly FileBenvenuto As String() = {"welcome", "welcome1", "welcome2", "welcome3", "welcome4", "welcome5"}

    Public Function Sincronizza(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore, TIDInizio As Double, NavEtichetta As NavButton, BarraEtichetta As TileNavPane, Invisibile As Boolean) As Boolean
        errore.Reset()
        If NT.SINCRONIZZO Then
            errore.MessaggioErrore = NT.TR("SYNCONWORK")
            Return False
        End If
        NT.SINCRONIZZO = True
        Try
            If Not Invisibile AndAlso Not IsNothing(NavEtichetta) Then NavEtichetta.Caption = NT.TR("SYNCINPROGRESS")
            Dim Inizio As Double = NT.NTID
            ' A forced sync sends and takes again everything since TIDInizio; a database never
            ' synchronised here only takes: what its new file holds is the program's own, and it
            ' first gets the system tables that a local database has after CreaDataBaseBase.
            Dim Dati As New JObject From {{"db", Sistema.NomeSistema}, {"tids", Sistema.TIDServer}, {"since", TIDInizio}}
            If TIDInizio >= 0 OrElse Sistema.TID <> 0 OrElse Sistema.TIDServer <> 0 Then
                Dim Invio As JObject = Modifiche(Sistema, If(TIDInizio >= 0, TIDInizio, Sistema.TID), errore)
                If IsNothing(Invio) Then Return False
                Dati("package") = Invio
            ElseIf Not DB.CreaDataBaseBase(Sistema, "", "", True, errore, True) Then
                Return False
            End If
            Dim Risposta As JObject = Chiama("cloud_sync", Settaggi, Dati, errore)
            If IsNothing(Risposta) Then Return False
            If Not InstallaPacchetto(Settaggi, Sistema, True, Risposta("package").ToObject(Of Dictionary(Of String, Object)), True, True, False, True, errore, NavEtichetta, BarraEtichetta, Invisibile) Then Return False
            For Each F As JObject In Risposta("files")
                If Not RiceviFile(Settaggi, Sistema, F, errore) Then Return False
            Next
            EseguiScriptRicezione(Sistema)
            Sistema.TID = Inizio
            Sistema.TIDServer = Risposta.Value(Of Double)("tids")
            If Sistema Is NT.Sistema Then DB.DASINCRONIZZARE = False
            Return Sistema.SalvaSettaggi(errore)
        Catch ex As Exception
            errore.CodiceErrore = "E497"
            errore.MessaggioErrore = ex.Message
            Return False
        Finally
            NT.SINCRONIZZO = False
        End Try
    End Function

    ''' <summary>What changed here from tid Dal on (all of it for 0), as a package with its "files".</summary>
    Private Function Modifiche(Sistema As CSistema, Dal As Double, ByRef errore As CPocketSell.CErrore) As JObject
        Dim Dove As New List(Of Object) From {Dal}
        Dim Tabelle As List(Of Object) = Righe(Leggi(Sistema, "SELECT * FROM so_tables WHERE tid>=@p0", Dove))
        Dim Campi As List(Of Object) = Righe(Leggi(Sistema, "SELECT * FROM so_fields WHERE tid>=@p0", Dove))
        Dim SyncBox As New List(Of Object)
        For Each NomeTabella As String In Sistema.ElencoTabelle().Keys
            If Mid(NomeTabella, 1, 3) = "lo_" OrElse TabelleNonSincronizzate.Contains(NomeTabella) Then Continue For
            Dim Lista As List(Of Object) = Estrai_RigheXSynBOX(Sistema, Leggi(Sistema, "SELECT * FROM " & NomeTabella & " WHERE tid>=@p0", Dove), NomeTabella, errore)
            If IsNothing(Lista) Then Return Nothing
            SyncBox.AddRange(Lista)
        Next
        For Each R As DataRow In Leggi(Sistema, "SELECT * FROM lo_cleanbox WHERE tid>=@p0", Dove).Rows
            Dim Nome() As String = Split(LCase(R("tablename").ToString), "|")
            Dim Rif As String = Trim(R("gguidrif").ToString)
            If Rif = "1" Then
                Tabelle.Add(New Dictionary(Of String, Object) From {{"tablename", Nome(0)}, {"eli", 1}, {"tid", R("tid")}})
            ElseIf Rif = "2" AndAlso Nome.Length = 2 Then
                Campi.Add(New Dictionary(Of String, Object) From {{"tablename", Nome(0)}, {"fieldname", Nome(1)}, {"eli", 1}, {"tid", R("tid")}})
            Else
                SyncBox.Add(New Dictionary(Of String, Object) From {{"gguid", Rif}, {"tid", R("tid")}, {"tablename", Nome(0)}, {"command", "delete"}})
            End If
        Next
        Dim Files As New List(Of Object)
        For Each R As DataRow In Leggi(Sistema, "SELECT tid,tablename,gguidrif,[type],filename FROM lo_file WHERE tid>=@p0", Dove).Rows
            Dim Contenuto As Byte() = DB.RecuperaFile(Sistema, R("tablename"), R("gguidrif"))
            If IsNothing(Contenuto) Then Continue For
            Files.Add(New Dictionary(Of String, Object) From {{"gguidrif", Trim(R("gguidrif"))}, {"tablename", R("tablename")}, {"type", R("type")}, {"filename", R("filename")}, {"tid", R("tid")}, {"data", Convert.ToBase64String(Contenuto)}})
        Next
        For Each R As DataRow In Leggi(Sistema, "SELECT tid,tablename,gguidrif FROM lo_cleanfile WHERE tid>=@p0", Dove).Rows
            Files.Add(New Dictionary(Of String, Object) From {{"gguidrif", Trim(R("gguidrif"))}, {"tablename", R("tablename")}, {"tid", R("tid")}, {"deleted", True}})
        Next
        Return JObject.FromObject(New Dictionary(Of String, Object) From {{"data", DatiSeme(Sistema)}, {"tables", Tabelle}, {"fields", Campi}, {"users", Righe(Leggi(Sistema, "SELECT * FROM so_users WHERE tid>=@p0", Dove))}, {"sync_box", SyncBox}, {"files", Files}})
    End Function

    ''' <summary>
    ''' An attachment changed on the service: a deleted one goes here too; a new one is taken at
    ''' once for the welcome page or with ScaricaFileSubito, else when it is opened (ScaricaFile).
    ''' </summary>
    Private Function RiceviFile(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, F As JObject, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Rif As String = F("gguidrif").ToString
        If F.Value(Of Boolean)("deleted") Then
            If Sistema.PercorsoSalvataggioFile <> "" AndAlso IO.File.Exists(Sistema.PercorsoSalvataggioFile & "\" & Rif & ".filenios4") Then IO.File.Delete(Sistema.PercorsoSalvataggioFile & "\" & Rif & ".filenios4")
            Return Esegui(Sistema, "DELETE FROM lo_file WHERE gguidrif=@p0", New List(Of Object) From {Rif}, errore)
        End If
        If Not Sistema.ScaricaFileSubito AndAlso F("tablename").ToString <> "*welcome*" Then Return True
        Dim Contenuto As Byte() = ScaricaFile(Settaggi, Sistema, F("tablename").ToString, Rif, False, errore)
        Return Not IsNothing(Contenuto) AndAlso SalvaFileScaricato(Sistema, F, Contenuto, errore)
    End Function

    ''' <summary>Stores the service's bytes as they are, with its type and tid, so that the next sync finds nothing new in them.</summary>
    Private Function SalvaFileScaricato(Sistema As CSistema, F As JObject, Contenuto As Byte(), ByRef errore As CPocketSell.CErrore) As Boolean
        If Not DB.InserisciFile(Sistema, F("tablename").ToString, F("gguidrif").ToString, F.Value(Of String)("filename"), Contenuto, CDati.CTEMPFile.TipoFile.File, errore) Then Return False
        Return Esegui(Sistema, "UPDATE lo_file SET [type]=@p0,tid=@p1 WHERE gguidrif=@p2", New List(Of Object) From {F.Value(Of Integer)("type"), F.Value(Of Double)("tid"), F("gguidrif").ToString}, errore)
    End Function

    ''' <summary>The scripts on data received (new, updated, deleted), VB for each row and Lua with the list.</summary>
    Private Sub EseguiScriptRicezione(Sistema As CSistema)
        Dim Errore As New CPocketSell.CErrore
        For Each Voce As Object() In {New Object() {CEditorScript.TipoScript.RicezioneNuoviDatiSync, ListaNuoviDati}, New Object() {CEditorScript.TipoScript.RicezioneAggiornamentiDatiSync, ListaAggiornamentiDati}, New Object() {CEditorScript.TipoScript.RicezioneEliminazioneDatiSync, ListaEliminatiDati}}
            Dim Chiave As String = "**" & NomeProgramma & "-" & CInt(Voce(0))
            Dim Lista As List(Of List(Of String)) = Voce(1)
            If Lista.Count = 0 Then Continue For
            For Each Riga As List(Of String) In Lista
                If Sistema.IndiceScript.ContainsKey(Chiave) AndAlso Not Sistema.IndiceScript(Chiave).Execute(FM, NT, DB, Riga(0), Riga(1), Errore) AndAlso Not IsNothing(FM) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            Next
            If Not Sistema.IndiceScriptLUA.ContainsKey(Chiave) Then Continue For
            For Each Script As CLUA.CScriptLUA In Sistema.IndiceScriptLUA(Chiave)
                If Voce(0) <> CEditorScript.TipoScript.RicezioneEliminazioneDatiSync Then
                    CType(Script.Script.Globals("datasync"), CLUA.DataSync).ListaDati = Lista
                    If Not LUA.Esegui(Script, Errore, True) AndAlso Not IsNothing(FM) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Continue For
                End If
                For Each Riga As List(Of String) In Lista
                    Script.Script.Globals("tablename") = Riga(0)
                    Script.Script.Globals("gguid") = Riga(1)
                    If Not LUA.Esegui(Script, Errore, True) AndAlso Not IsNothing(FM) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                Next
            Next
        Next
    End Sub

    ''' <summary>An attachment as the service holds it; every caller asks for the whole file.</summary>
    Public Function ScaricaFile(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, NomeTabella As String, GGUIDFile As String, Miniatura As Boolean, ByRef errore As CPocketSell.CErrore) As Byte()
        errore.Reset()
        Return Invia("cloud_file", Settaggi, New JObject From {{"db", Sistema.NomeSistema}, {"tablename", NomeTabella}, {"gguidfile", GGUIDFile}}, errore)
    End Function

    ''' <summary>The welcome pictures that this copy of the database lacks.</summary>
    Public Function ScaricaWelcome(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema) As Boolean
        Dim Errore As New CPocketSell.CErrore
        Dim Presi As Boolean = False
        For Each Rif As String In FileBenvenuto
            If Not IsNothing(DB.RecuperaFile(Sistema, "*welcome*", Rif)) Then Continue For
            Dim Contenuto As Byte() = ScaricaFile(Settaggi, Sistema, "*welcome*", Rif, False, Errore)
            If IsNothing(Contenuto) Then Continue For
            Dim F As New JObject From {{"tablename", "*welcome*"}, {"gguidrif", Rif}, {"filename", Rif & ".png"}, {"type", CInt(CDati.CTEMPFile.TipoFile.Immagine)}, {"tid", NT.NTID}}
            Presi = SalvaFileScaricato(Sistema, F, Contenuto, Errore) OrElse Presi
        Next
        Return Presi
    End Function

    ''' <summary>The places whose address fits, each {formatted, location: {lat, lng}}.</summary>
    Public Function RecuperaGPS(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Indirizzo As String, ByRef errore As CPocketSell.CErrore) As JArray
        errore.Reset()
        Return Chiama("cloud_geocoding", Settaggi, New JObject From {{"address", Indirizzo}}, errore)?("results")
    End Function

    Public Function RecuperaGPSReverse(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Latitudine As Double, Longitudine As Double, ByRef errore As CPocketSell.CErrore) As JArray
        errore.Reset()
        Return Chiama("cloud_geocoding", Settaggi, New JObject From {{"lat", Latitudine}, {"lng", Longitudine}}, errore)?("results")
    End Function

    ''' <summary>The counter's next number, given by the service to every installation in turn: valore (with the counter's mask, as CDati.ValoreNuovoContatore gives it), numero, and data (its tid).</summary>
    Public Function RecuperaValoreContatore(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, GGUIDContatore As String, ByRef errore As CPocketSell.CErrore) As Dictionary(Of String, Object)
        errore.Reset()
        Dim R As JObject = Chiama("cloud_counter", Settaggi, New JObject From {{"db", Sistema.NomeSistema}, {"gguid", GGUIDContatore}}, errore)
        If IsNothing(R) Then Return Nothing
        Dim Numero As Single = R.Value(Of Single)("numero")
        Dim Maschera As String = If(R.Value(Of String)("mask"), "")
        Return New Dictionary(Of String, Object) From {{"valore", If(Maschera = "", Numero.ToString, DB.FormattaMascheraContatore(Numero, Maschera))}, {"numero", Numero}, {"data", R.Value(Of Double)("data")}}
    End Function

    ''' <summary>Sets the service's counters (gguid, countervalue, countermask, counterlabel), as an imported structure brings them.</summary>
    Public Function InviaContatori(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Contatori As List(Of Object), ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Return Not IsNothing(Chiama("cloud_counters", Settaggi, New JObject From {{"db", Sistema.NomeSistema}, {"counters", JArray.FromObject(Contatori)}}, errore))
    End Function

    ''' <summary>The account and its cloud databases from the service, kept in MCP.</summary>
    Public Function AggiornaAccount(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        Return AggiornaAccountVeloce(Settaggi, errore) AndAlso NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, errore)
    End Function

    ''' <summary>
    ''' The account and its cloud databases from the service, the caller saving them: one that is
    ''' new here is added with its file in the Data folder, to be filled when it is first opened;
    ''' one that the account no longer has is dropped unless it was downloaded.
    ''' </summary>
    Public Function AggiornaAccountVeloce(Settaggi As CPocketSell.CSettaggi, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Dim R As JObject = Chiama("cloud_account", Settaggi, New JObject, errore)
        If IsNothing(R) Then Return False
        Settaggi.IdAccount = R("user").Value(Of Integer)("id")
        Settaggi.MailAccount = R("user").Value(Of String)("user_mail")
        Settaggi.UtenteRegistrato = True
        Dim Elenco As JArray = R("databases")
        For Each D As JObject In Elenco
            Dim S As CSistema = Settaggi.Sistemi.Find(Function(x) x.Cloud AndAlso x.NomeSistema = D("db").ToString)
            If IsNothing(S) Then
                S = New CSistema With {.NomeSistema = D("db").ToString, .Cloud = True, .Seme = D("seed").ToString, .Amministratore = D.Value(Of Boolean)("admin"), .UtenteDefault = D("user").ToString, .Settaggi = Settaggi, .IDUtente = Settaggi.IdAccount, .TipoDB = CDati.TipoDataBase.Access}
                If Not DB.CreaDataBaseBase(S, "", "", False, errore, False) Then Return False
                Settaggi.Sistemi.Add(S)
            End If
            S.Etichetta = D("label").ToString
            S.TaglioCloud = D("tier").ToString
            S.ScadenzaTid = D.Value(Of Double)("expiry")
            S.Quota_Utenti = D.Value(Of Integer)("users")
            S.Prezzo_Per_Utenti = LCase(S.TaglioCloud) = "per_user"
        Next
        Settaggi.Sistemi.RemoveAll(Function(x) x.Cloud AndAlso x.TID = 0 AndAlso Not Elenco.Any(Function(d) d("db").ToString = x.NomeSistema))
        Return True
    End Function

    ''' <summary>Signs in again with the account's mail and password (asked for when none is kept), for a token the service no longer takes.</summary>
    Public Function AggiornaPasswordAccount(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Dim Password As String = Settaggi.PasswordAccount
        If Password = "" Then Password = NT.CINPUT(NT.TR("PASSWORD"), "", True)
        If Password = "" Then Return False
        Dim R As JObject = Chiama("user_login", New CPocketSell.CSettaggi, New JObject From {{"user_mail", If(Settaggi.MailAccount <> "", Settaggi.MailAccount, Settaggi.NomeAccount)}, {"password", Password}}, errore)
        If IsNothing(R) Then Return False
        Settaggi.TokenAccount = R("user")("token").ToString
        Settaggi.PasswordAccount = Password
        Return AggiornaAccount(Settaggi, Sistema, errore)
    End Function

    ''' <summary>
    ''' Gives the account of the mail access to the cloud database, the service making it when
    ''' there is none (and sending it its password): {gguid, tid_sync, categories, user_grant:
    ''' {id, email, password (hash)}}, the user's rows, which the service also keeps.
    ''' </summary>
    Public Function AggiungiAccountOspite(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Email As String, Categorie As Double, ByRef errore As CPocketSell.CErrore) As Dictionary(Of String, Object)
        errore.Reset()
        Return Chiama("cloud_guest_add", Settaggi, New JObject From {{"db", Sistema.NomeSistema}, {"email", Email}, {"categories", Categorie}}, errore)?.ToObject(Of Dictionary(Of String, Object))
    End Function

    Public Function RimuoviAccountOspite(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, GGUIDUtente As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Return Not IsNothing(Chiama("cloud_guest_remove", Settaggi, New JObject From {{"db", Sistema.NomeSistema}, {"gguid", GGUIDUtente}}, errore))
    End Function

    Public Function RinominaSistema(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, NuovaEtichetta As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Return Not IsNothing(Chiama("cloud_rename", Settaggi, New JObject From {{"db", Sistema.NomeSistema}, {"label", NuovaEtichetta}}, errore))
    End Function

    ''' <summary>
    ''' Takes the database off the service (its owner alone may), after a last sync unless Forza;
    ''' what it holds here stays, as a local database.
    ''' </summary>
    Public Function TrasformaSistemaInLocale(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore, Forza As Boolean) As Boolean
        If Not Forza AndAlso Not Sincronizza(Settaggi, Sistema, errore, -1, Nothing, Nothing, True) Then Return False
        errore.Reset()
        If IsNothing(Chiama("cloud_tolocal", Settaggi, New JObject From {{"db", Sistema.NomeSistema}}, errore)) Then Return False
        Sistema.Cloud = False
        Sistema.TaglioCloud = ""
        Sistema.TID = 0
        Sistema.TIDServer = 0
        Return Sistema.SalvaSettaggi(errore)
    End Function

    ''' <summary>Makes the local database a cloud database of the account on the free plan, sending all it holds.</summary>
    Public Function TrasformaInCloudZero(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Dim Inizio As Double = NT.NTID
        Dim Pacchetto As JObject = Modifiche(Sistema, 0, errore)
        If IsNothing(Pacchetto) Then Return False
        Dim R As JObject = Chiama("cloud_create", Settaggi, New JObject From {{"label", Sistema.Etichetta}, {"seed", Sistema.Seme}, {"package", Pacchetto}}, errore)
        If IsNothing(R) Then Return False
        If NT.DBDefault = Sistema.NomeSistema Then NT.DBDefault = R("db").ToString
        Sistema.NomeSistema = R("db").ToString
        Sistema.Cloud = True
        Sistema.Amministratore = True
        Sistema.TaglioCloud = R("tier").ToString
        Sistema.TID = Inizio
        Sistema.TIDServer = R.Value(Of Double)("tids")
        Return Sistema.SalvaSettaggi(errore)
    End Function

    ''' <summary>
    ''' A new cloud database of the account on the free plan, with the seed given (else the open
    ''' database's) and the current user as its administrator; its file in the Data folder is
    ''' filled when it is opened.
    ''' </summary>
    Public Function CreaNuovoCloudZero(Settaggi As CPocketSell.CSettaggi, Seme As String, Etichetta As String, ByRef errore As CPocketSell.CErrore) As CSistema
        errore.Reset()
        If Settaggi.IdAccount <= 0 AndAlso Not AggiornaAccountVeloce(Settaggi, errore) Then Return Nothing
        If Seme = "" Then Seme = NT.Sistema.Seme
        Dim Utente As DataTable = Leggi(NT.Sistema, "SELECT * FROM so_localusers WHERE gguid=@p0", New List(Of Object) From {NT.Sistema.GGUIDUtente})
        For Each R As DataRow In Utente.Rows
            For Each C As String In {"admin", "optionsadmin", "optionsbase", "usercloud"}
                R(C) = 1
            Next
            R("id") = Settaggi.IdAccount
        Next
        Dim Righe As List(Of Object) = Estrai_RigheXSynBOX(NT.Sistema, Utente, "so_localusers", errore)
        If IsNothing(Righe) Then Return Nothing
        Dim Risposta As JObject = Chiama("cloud_create", Settaggi, New JObject From {{"label", Etichetta}, {"seed", Seme}, {"package", New JObject From {{"sync_box", JArray.FromObject(Righe)}}}}, errore)
        If IsNothing(Risposta) Then Return Nothing
        Dim Nuovo As New CSistema With {.NomeSistema = Risposta("db").ToString, .Etichetta = Etichetta, .Seme = Seme, .Cloud = True, .Amministratore = True, .TaglioCloud = Risposta("tier").ToString, .Settaggi = Settaggi, .IDUtente = Settaggi.IdAccount, .TipoDB = CDati.TipoDataBase.Access, .UtenteDefault = NT.Sistema.NomeUtente}
        If Not DB.CreaDataBaseBase(Nuovo, "", "", False, errore, False) Then Return Nothing
        Return Nuovo
    End Function

    ''' <summary>Keeps the package among the account's items on the service (its My page lists them).</summary>
    Public Function InviaPacchettoMyIxrirex(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Etichetta As String, Pacchetto As Dictionary(Of String, Object), Tipo As Integer, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Return Not IsNothing(Chiama("cloud_package", Settaggi, New JObject From {{"name", Etichetta}, {"seed", Sistema.Seme}, {"system", Sistema.NomeSistema}, {"type", Tipo}, {"package", JObject.FromObject(Pacchetto)}}, errore))
    End Function

    ''' <summary>Tells the service that the account made a database here.</summary>
    Public Function InformaCreazionedbCloud(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema) As Boolean
        Return Not IsNothing(Chiama("cloud_db_created", Settaggi, New JObject From {{"db", Sistema.NomeSistema}, {"label", Sistema.Etichetta}}, New CPocketSell.CErrore))
    End Function

    Private Function Chiama(Azione As String, Settaggi As CPocketSell.CSettaggi, Dati As JObject, ByRef errore As CPocketSell.CErrore) As JObject
        Dim Risposta As Byte() = Invia(Azione, Settaggi, Dati, errore)
        If IsNothing(Risposta) Then Return Nothing
        Return JObject.Parse(Text.Encoding.UTF8.GetString(Risposta))
    End Function

    ''' <summary>POSTs Dati to the action and gives the answer's bytes, or Nothing with errore set.</summary>
    Private Function Invia(Azione As String, Settaggi As CPocketSell.CSettaggi, Dati As JObject, ByRef errore As CPocketSell.CErrore) As Byte()
        Try
            Dim Richiesta As HttpWebRequest = NT.CreaConnessioneHTTP(NT.IndirizzoServer & "/_cloud/?action=" & Azione & "&token=" & Uri.EscapeDataString(Settaggi.TokenAccount))
            Richiesta.Method = "POST"
            Richiesta.ContentType = "application/json"
            Richiesta.Timeout = 300000
            Dim Corpo As Byte() = Text.Encoding.UTF8.GetBytes(Dati.ToString(Formatting.None))
            Using Flusso As IO.Stream = Richiesta.GetRequestStream()
                Flusso.Write(Corpo, 0, Corpo.Length)
            End Using
            Using Risposta As WebResponse = Richiesta.GetResponse(), Memoria As New IO.MemoryStream
                Risposta.GetResponseStream().CopyTo(Memoria)
                Return Memoria.ToArray
            End Using
        Catch ex As WebException When Not IsNothing(ex.Response)
            Dim Rifiuto As JObject = Nothing
            Try
                Using Lettore As New IO.StreamReader(ex.Response.GetResponseStream())
                    Rifiuto = JObject.Parse(Lettore.ReadToEnd)
                End Using
            Catch
            End Try
            errore.CodiceErrore = If(Rifiuto?.Value(Of String)("error"), CInt(CType(ex.Response, HttpWebResponse).StatusCode).ToString)
            errore.MessaggioErrore = If(Rifiuto?.Value(Of String)("message"), ex.Message)
        Catch ex As Exception
            errore.CodiceErrore = "E496"
            errore.MessaggioErrore = ex.Message
        End Try
        Return Nothing
    End Function

End Class
