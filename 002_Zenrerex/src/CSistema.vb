' Holds the state of one open database session (the OleDb connection, the logged-in user, system
' and local settings, scripts and plug-in objects) and loads it from the so_* and lo_* tables.
' ApriSistema opens CN, finds the user in so_localusers and then runs ProcedureInizio, which fills
' everything else in a fixed order: categories, system settings (which set the seed), local
' settings, scripts, plug-in DLLs filtered by that seed, user and table lists, split confirmations
' and colours. Reads go through Tabella and ComandoSQL, which return rows, while EseguiSQL runs
' statements and raises the sync flag. The Carica, Leggi and Salva methods report failure by
' filling a CErrore with their own code and, except CaricaConfermeRipartitori, by returning False.
Imports System.IO
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every field is public and starts at its initialiser value; nothing is read from the database
''' until ApriSistema and ProcedureInizio run, and the loaders clear their own collections before
''' refilling them, so calling them again replaces rather than appends.
''' </summary>
Class CSistema
    ''' <summary>
    ''' Each entry is a four-item array: the DAT.TAA table name, NT.NPAR of DAT.PAA, the so_tables
    ''' tablename that holds the SPLIT configuration, and NT.NPAR of DAT.PAP, in that order.
    ''' </summary>
    Public ConfermeRipartitori As New List(Of Object())
    Public Cloud As Boolean = False
    ''' <summary>
    ''' Filled from the TCLOUD setting by LeggiSettaggiSO, which then clears it again whenever Cloud
    ''' is False, so Cloud must be set before the settings are read.
    ''' </summary>
    Public TaglioCloud As String = ""
    Public ScadenzaTid As Double = 0
    Public NomeSistema As String = ""
    Public NomeFile As String = ""
    Public Etichetta As String = ""
    Public Amministratore As Boolean = False
    ''' <summary>
    ''' On SQL Server, ComandoSQL, SalvaFile and EseguiSQL rewrite the SQL text; any other value
    ''' leaves the text as written.
    ''' </summary>
    Public TipoDB As CDati.TipoDataBase = CDati.TipoDataBase.Nessuno
    ''' <summary>
    ''' May contain the placeholder **VOLUME**, which ApriSistema and ControllaUtente replace with
    ''' NT.VolumeProgramma when building the connection string.
    ''' </summary>
    Public StringaDataBase As String = ""
    ''' <summary>
    ''' Used only in DebugMode, and only when the file it names does not exist, to re-root the
    ''' connection string on NT.VolumeProgramma.
    ''' </summary>
    Public PercorsoDataBase As String = ""
    Public DBCollegato As Boolean = False
    Public ColoreSfondoFasciaDB As Color = Color.Red
    Public ColoreTestoFasciaDB As Color = Color.White
    Public Prezzo_Per_Utenti As Boolean = False
    Public Quota_Utenti As Integer = 0
    Public CartellaBackup As String = ""
    Public TipoBackup As Integer = 0
    Public NomeUtente As String = ""
    Public PassWordUtente As String = ""
    Public IDUtente As Single = 0
    ''' <summary>
    ''' Used as a bit mask: CaricaElencoScript loads a Lua script only when this value and the
    ''' script's scriptenable bits share at least one bit.
    ''' </summary>
    Public CategoriaUtente As Double = 0
    Public GGUIDUtente As String = ""
    Public Settaggi As CPocketSell.CSettaggi = Nothing
    Public OpzioniAdmin As Boolean = False
    Public OpzioniBase As Boolean = False
    Public ParametriUtente As JObject
    ''' <summary>
    ''' Text snapshot of ParametriUtente taken at login; SalvaSettaggi writes so_localusers.param
    ''' only when the current parameters no longer match it, and refreshes it after writing.
    ''' </summary>
    Public ParametriUtenteOLD As String = ""
    ''' <summary>
    ''' Memorizza gli ultimi parametri letti dal SO
    ''' </summary>
    Public ParametriSOOLD As String = ""
    ''' <summary>
    ''' Set from the SEED setting by LeggiSettaggiSO; the plug-in loaders keep only DLL objects
    ''' whose seed equals this value or "*".
    ''' </summary>
    Public _Seme As String = ""
    Public LinkGuida As String = ""
    Public TitoloBenvenuto As String = ""
    Public DescrizioneBenvenuto As String = ""
    Public DarkModeLUA As Boolean = False
    Public FontLUA As New Font("Courier New", 10)
    Public TestoPulsanteBenvenuto As String = ""
    Public LinkPulsanteBenvenuto As String = ""
    Public TestoPulsanteBenvenuto2 As String = ""
    Public LinkPulsanteBenvenuto2 As String = ""
    Public AzionePulsanteBenvenuto As CBoxBenvenuto.TipoAzione = CBoxBenvenuto.TipoAzione.Nessuna
    Public ParametroPulsanteBenvenuto As String = ""
    Public AzionePulsanteBenvenuto2 As CBoxBenvenuto.TipoAzione = CBoxBenvenuto.TipoAzione.Nessuna
    Public ParametroPulsanteBenvenuto2 As String = ""
    Public ColoreSfondoBenvenuto As Color = Color.White
    Public ColoreTitoloBenvenuto As Color = Color.Black
    Public ColoreDescrizioneBenvenuto As Color = Color.Black
    Public ColorePulsanteBenvenuto As Color = Color.Black
    Public ColoreTestoPulsanteBenvenuto As Color = Color.White
    Public ColorePulsanteBenvenuto2 As Color = Color.Black
    Public ColoreTestoPulsanteBenvenuto2 As Color = Color.White
    Public IndiceImmagineBenvenuto As Integer = 0
    Public UtenteDefault As String = ""
    Public Eliminato As Boolean = False
    Public EliminatoCloud As Boolean = False
    Public DemoCloud As Boolean = True
    Public TID As Double = 0
    Public TIDPC As Double = 0
    Public TIDXFile As Double = 0
    Public TIDServer As Double = 0
    Public VediBenvenuto As Boolean = True
    ''' <summary>
    ''' Replaced by a new connection whenever it is not Open at login; ControllaUtente closes it
    ''' before returning, while ApriSistema leaves it open and shares it with MMain.N4.Database.
    ''' </summary>
    Public CN As System.Data.OleDb.OleDbConnection = Nothing
    ''' <summary>
    ''' Written under LIM through NT.CRIPTA by SalvaSettaggiSO and read back through NT.DECRIPTA by
    ''' LeggiSettaggiSO, so the two calls must stay paired.
    ''' </summary>
    Public LimitiDati As New JObject
    Public BoxBenvenuto As New JArray
    Public CategorieUtenti As New List(Of CDati.DatCategoriaBitWise)
    Public VersioneStandard As Boolean = False
    Public VersionePRO As Boolean = False
    ''' <summary>
    ''' Keyed by "tablename|gguid" as built in LeggiSettaggi; a key whose part after "|" is empty
    ''' marks a layout that SalvaSettaggi inserts as a new so_gridusers row.
    ''' </summary>
    Public FormeGriglie As New Dictionary(Of String, JArray)
    ''' <summary>
    ''' Keys of FormeGriglie to write on the next SalvaSettaggi; the list is cleared only after
    ''' every write has succeeded.
    ''' </summary>
    Public FormeGriglieDaSalvare As New List(Of String)
    Public RielaboraDatiCloud As Boolean = True
    Public SincronizzaSuSalva As Boolean = True
    Public SalvaFileInDB As Boolean = True
    Public ScaricaFileSubito As Boolean = False
    Public PercorsoSalvataggioFile As String = ""
    ''' <summary>
    ''' JArray of objects with PC and CH properties, stored in so_settings under KEY as an encoded
    ''' array of "PC|CH" strings.
    ''' </summary>
    Public PortaChiavi As New JArray
    ''' <summary>
    ''' Starts as a one-element array and is reset to one element by LeggiSettaggiSO when COLCU is
    ''' absent or null.
    ''' </summary>
    Public ColoriCustom(0) As Integer
    Public PannelliEsterni As New JObject
    Public ErroreTabella As String = ""
    ''' <summary>
    ''' Each entry is a six-item array: tablename, scripttype, scriptname, the compiled IScript,
    ''' scriptenable and gguid.
    ''' </summary>
    Public ElencoScript As New List(Of Object())
    ''' <summary>
    ''' Key is tablename &amp; "-" &amp; scripttype; only the first script loaded for a key is kept
    ''' here.
    ''' </summary>
    Public IndiceScript As New Dictionary(Of String, IScript)
    Public ElencoScriptLUA As New List(Of CLUA.CScriptLUA)
    ''' <summary>
    ''' Same key form as IndiceScript, but every matching Lua script is kept in the list, in the ind
    ''' order of so_scriptslua.
    ''' </summary>
    Public IndiceScriptLUA As New Dictionary(Of String, List(Of CLUA.CScriptLUA))
    Public ListaToolEsterni As New Dictionary(Of String, IToolE)
    Public ListaSezioniEsterne As New Dictionary(Of String, ISectionE)
    ''' <summary>
    ''' Lower-case names of tables that exist both in the database schema and in so_tables, as
    ''' returned by ElencoTabelle.
    ''' </summary>
    Public ListaTabelle As New List(Of String)
    ''' <summary>
    ''' Key is the user id as text and value the user name; local users win over so_users rows with
    ''' the same id.
    ''' </summary>
    Public ListaUtenti As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each entry is a two-item array: the panel's upper-case table names and the path of the DLL
    ''' it came from.
    ''' </summary>
    Public ListaPannelliEsterni As New List(Of Object())
    Public ListaReportEsterni As New Dictionary(Of String, IReportE)
    ''' <summary>
    ''' Saved under FIRSTTIME by SalvaSettaggi and read back by LeggiSettaggi.
    ''' </summary>
    Public PrimeVolte As New JObject
    ''' <summary>
    ''' Reads every so_tables row whose param contains SPLIT, parses param as JSON and walks its
    ''' SPLIT array. Only entries whose DAT.TAA is in ListaTabelle are kept, so CaricaListe must run
    ''' first, as ProcedureInizio does. The function returns True even when an exception was caught;
    ''' the failure shows only as code E308 in errore, and the entries added before it stay in the
    ''' list.
    ''' </summary>
    Public Function CaricaConfermeRipartitori(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        ConfermeRipartitori.Clear()
        Try
            Dim dttemp As DataTable = Tabella("SELECT param,tablename FROM so_tables WHERE param LIKE '%SPLIT%'")
            For Each drtemp As DataRow In dttemp.Rows
                If drtemp.RowState <> DataRowState.Deleted Then
                    ' A row whose JSON has no SPLIT property leaves jr as Nothing, and the For
                    ' Each then throws, ending the scan of all remaining rows.
                    Dim cfg As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(drtemp.Item("param"))
                    If IsNothing(cfg) = False Then
                        Dim jr As JArray = cfg.Item("SPLIT")
                        For Each jt As JObject In jr
                            ' List.Contains is case-sensitive and ListaTabelle holds lower-case
                            ' names, so a TAA value of "Clienti" does not match the table
                            ' "clienti".
                            If ListaTabelle.Contains(jt.Item("DAT").Item("TAA").ToString) Then
                                ConfermeRipartitori.Add({jt.Item("DAT").Item("TAA").ToString, MMain.NT.NPAR(jt.Item("DAT").Item("PAA").ToString), drtemp.Item("tablename"), MMain.NT.NPAR(jt.Item("DAT").Item("PAP").ToString)})
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E308"
            errore.MessaggioErrore = ex.Message
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same value as _Seme; CaricaToolEsterni and CaricaReportEsterni read the field, the other
    ''' plug-in loaders read this property.
    ''' </summary>
    Public Property Seme As String
        Get
            Return _Seme
        End Get
        Set(ByVal value As String)
            _Seme = value
        End Set
    End Property
    ''' <summary>
    ''' A command of StringaSQL on CN; Valori are the values of its @p0, @p1... markers, in order
    ''' ("?" on SQL Server, as in CSistema.SalvaFile), Nothing as NULL.
    ''' </summary>
    Public Function ComandoSQL(ByVal StringaSQL As String, ParamArray Valori() As Object) As System.Data.OleDb.OleDbCommand
        ' OleDb on SQL Server binds markers by position, so each @pN is turned into "?" and the
        ' values are bound in array order, not by number. For "WHERE a=@p0 AND b=@p1" with ("x",
        ' Nothing) the text becomes "WHERE a=? AND b=?", with "x" first and DBNull second. The
        ' rewrite happens only when values are passed, so Valori must list one value per marker in
        ' the order the markers appear.
        If TipoDB = CDati.TipoDataBase.SQLServer And Valori.Length > 0 Then StringaSQL = System.Text.RegularExpressions.Regex.Replace(StringaSQL, "@p\d+", "?")
        Dim Comando As New System.Data.OleDb.OleDbCommand(StringaSQL, CN)
        For i As Integer = 0 To Valori.Length - 1
            Comando.Parameters.Add(New System.Data.OleDb.OleDbParameter With {.ParameterName = "@p" & i, .Value = If(Valori(i), DBNull.Value)})
        Next
        Return Comando
    End Function
    ''' <summary>The rows StringaSQL reads; Valori are the values of its markers, as in ComandoSQL.</summary>
    Public Function Tabella(ByVal StringaSQL As String, ParamArray Valori() As Object) As DataTable
        ' Resets ErroreTabella and MMain.Errore first, so both describe only this query. On
        ' failure it returns the still-empty DataTable, with no rows and no columns; callers that
        ' test Rows.Count see a failed query exactly like an empty result, and only ErroreTabella
        ' tells them apart.
        ErroreTabella = ""
        MMain.Errore.Reset()
        Dim dt As New DataTable
        Try
            Dim dbcommand As New System.Data.OleDb.OleDbCommand
            dbcommand = ComandoSQL(StringaSQL, Valori)
            dbcommand.CommandType = CommandType.Text
            Dim dataadapter As New System.Data.OleDb.OleDbDataAdapter(dbcommand)
            ' AddWithKey also loads primary-key information into the table, so the returned rows
            ' carry the key columns of the source table.
            dataadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dataadapter.Fill(dt)
        Catch ex As Exception
            ErroreTabella = ex.Message
            ' The error is shown only when MMain.FM is set; otherwise the message is kept only in
            ' ErroreTabella.
            If IsNothing(MMain.FM) = False Then
                MMain.FM.VisualizzaErrore(ex.Message)
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Clears all four script collections before loading, so an exception part way through leaves
    ''' them holding only the scripts read so far and returns False with E309. Scripts from
    ''' so_scripts are loaded only for a super user or in the Standard or PRO version; Lua scripts
    ''' from so_scriptslua are loaded in every case, filtered by the user category.
    ''' </summary>
    Public Function CaricaElencoScript(ByVal SuperUtente As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        ElencoScript.Clear()
        IndiceScript.Clear()
        ElencoScriptLUA.Clear()
        IndiceScriptLUA.Clear()
        Dim VediTutto As Boolean = False
        VediTutto = SuperUtente
        If VediTutto = False Then
            If VersioneStandard Or VersionePRO Then
                VediTutto = True
            End If
        End If
        Try
            Dim dttemp As DataTable = Nothing
            If VediTutto Then
                dttemp = Tabella("SELECT * FROM so_scripts WHERE eli=0 ORDER BY ind")
                For Each drtemp As DataRow In dttemp.Rows
                    If drtemp.RowState <> DataRowState.Deleted Then
                        ' so_scripts needs scriptenable equal to exactly 1, unlike the Lua table
                        ' below, where scriptenable is a bit mask.
                        If drtemp.Item("scriptenable") = 1 Then 'Funziona solo se c'è il flag di abilitazione
                            Dim Script As IScript = MMain.NT.GeneraScript(drtemp.Item("scriptbody"), True, drtemp.Item("scripttype"), errore)
                            If IsNothing(Script) = False Then
                                ElencoScript.Add({drtemp.Item("tablename"), drtemp.Item("scripttype"), drtemp.Item("scriptname"), Script, drtemp.Item("scriptenable"), drtemp.Item("gguid")})
                                ' Scripts of the four action types go only into ElencoScript;
                                ' every other type is also indexed by table and type for lookup
                                ' through IndiceScript.
                                If drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneScheda And drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneRigaTabella And drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneProgramma And drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneStampaScheda Then
                                    If IndiceScript.ContainsKey(drtemp.Item("tablename") & "-" & drtemp.Item("scripttype")) = False Then 'Se puoi scriptare sulle azioni allora non puoi avere lo stesso codice di quello su tabella ed evento
                                        IndiceScript.Add(drtemp.Item("tablename") & "-" & drtemp.Item("scripttype"), Script)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            dttemp = Tabella("SELECT * FROM so_scriptslua WHERE eli=0 ORDER BY ind")
            For Each drtemp As DataRow In dttemp.Rows
                If drtemp.RowState <> DataRowState.Deleted Then
                    ' VB And on numbers is bitwise, and any non-zero result counts as True. With
                    ' scriptenable 5 and CategoriaUtente 4, 5 And 4 = 4, so the script loads; with
                    ' CategoriaUtente 2, 5 And 2 = 0, so it is skipped.
                    If drtemp.Item("scriptenable") And CategoriaUtente Then ''Funziona solo se c'è il flag di abilitazione e se la categoria è corretta
                        ' Only rows whose scriptclient has its lowest bit set are compiled here;
                        ' for example, 3 passes and 2 does not.
                        If drtemp.Item("scriptclient") And 1 Then
                            Dim ScriptLua As CLUA.CScriptLUA = MMain.LUA.GeneraScript(drtemp.Item("gguid"), drtemp.Item("scriptbody"), drtemp.Item("scripttype"), errore)
                            If IsNothing(ScriptLua) = False Then
                                ScriptLua.GGUID = drtemp.Item("gguid")
                                ScriptLua.Abilitati = drtemp.Item("scriptenable")
                                ScriptLua.NomeTabella = drtemp.Item("tablename")
                                ' A table name starting with "**" is rewritten to "**" plus
                                ' MMain.NomeProgramma on the script object, while the
                                ' IndiceScriptLUA key below still uses the raw tablename from the
                                ' row.
                                If Mid(ScriptLua.NomeTabella, 1, 2) = "**" Then
                                    ScriptLua.NomeTabella = "**" & MMain.NomeProgramma
                                End If
                                ScriptLua.NomeScript = drtemp.Item("scriptname")
                                ElencoScriptLUA.Add(ScriptLua)
                                If drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneScheda And drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneRigaTabella And drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneProgramma And drtemp.Item("scripttype") <> CEditorScript.TipoScript.AzioneStampaScheda Then
                                    If IndiceScriptLUA.ContainsKey(drtemp.Item("tablename") & "-" & drtemp.Item("scripttype")) = True Then
                                        ' Lua scripts sharing a table and type are appended to the
                                        ' same list rather than replacing each other, unlike
                                        ' IndiceScript.
                                        IndiceScriptLUA.Item(drtemp.Item("tablename") & "-" & drtemp.Item("scripttype")).Add(ScriptLua)
                                    Else
                                        Dim nv As New List(Of CLUA.CScriptLUA)
                                        nv.Add(ScriptLua)
                                        IndiceScriptLUA.Add(drtemp.Item("tablename") & "-" & drtemp.Item("scripttype"), nv)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E309"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Re-reads the so_localusers row for the current NomeUtente without checking the password or
    ''' the eli flag. When no row matches, it returns True and leaves every user field as it was.
    ''' ParametriUtenteOLD is not touched, so the next SalvaSettaggi compares the reloaded
    ''' parameters with the snapshot taken at login.
    ''' </summary>
    Public Function RicaricaUtenteCorrente(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            'Resetto le informazioni relative all'utente
            Dim dt As DataTable = Tabella("SELECT * FROM so_localusers WHERE username='" & MMain.NT.CONVAP(NomeUtente) & "'")
            If dt.Rows.Count = 0 Then
                Return True
            Else
                Dim dr As DataRow = dt.Rows(0)
                NomeUtente = dr.Item("username")
                PassWordUtente = dr.Item("password_hash")
                IDUtente = dr.Item("id")
                CategoriaUtente = dr.Item("categories")
                GGUIDUtente = dr.Item("gguid")
                Amministratore = MMain.NT.CONVBO(dr.Item("admin"))
                OpzioniAdmin = dr.Item("optionsadmin")
                OpzioniBase = dr.Item("optionsbase")
                dt.Dispose()
                'Parametri specifici dell'utente
                ParametriUtente = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(dr.Item("param"))
                ' A null or empty param column deserialises to Nothing, which is replaced with an
                ' empty object so CaricaColori and SalvaSettaggi can use ParametriUtente directly.
                If IsNothing(ParametriUtente) Then
                    ParametriUtente = New JObject
                End If
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E309A"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Checks a user name and password against so_localusers without loading any user data into the
    ''' fields. An empty name or password fails before the database is touched. The connection is
    ''' opened if needed and closed again on each return after the user check, so a caller that
    ''' needs CN open must reopen it; ApriSistema does, because it tests for a state that is not
    ''' Open.
    ''' </summary>
    Public Function ControllaUtente(ByVal Username As String, ByVal PassWord As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Username = "" Or PassWord = "" Then
                errore.MessaggioErrore = MMain.NT.TR("WRONGUSERPASSWORD")
                Return False
            End If
            If IsNothing(CN) Then
                CN = New System.Data.OleDb.OleDbConnection
            End If
            ' Any state other than Open, such as Closed or Broken, discards the old connection
            ' object and builds a new one from StringaDataBase.
            If CN.State <> ConnectionState.Open Then
                CN = New System.Data.OleDb.OleDbConnection
                CN.ConnectionString = Replace(StringaDataBase, "**VOLUME**", MMain.NT.VolumeProgramma)
                If MMain.DebugMode And PercorsoDataBase <> "" Then
                    Dim Percorso As String = PercorsoDataBase
                    If File.Exists(Percorso) = False Then
                        ' The first three characters of PercorsoDataBase are taken as its drive
                        ' root. For "D:\dati\db.accdb" with VolumeProgramma "E:", every "D:\" in
                        ' the connection string becomes "E:\", so the same folder path is used on
                        ' the program's volume.
                        CN.ConnectionString = Replace(CN.ConnectionString, Mid(Percorso, 1, 3), MMain.NT.VolumeProgramma & "\")
                    End If
                End If
                CN.Open()
            End If
            ' Guards against an Open call that returns without raising an error but leaves the
            ' connection closed.
            If CN.State = ConnectionState.Closed Then
                errore.MessaggioErrore = MMain.NT.TR("IMPOSSIBLECONNECTDB")
                Return False
            End If

            ' An empty result is reported with the " (0 USER)" suffix; because Tabella returns an
            ' empty table on failure, a failed query is reported the same way.
            Dim dt As DataTable = Tabella("SELECT * FROM so_localusers WHERE eli=0")
            If dt.Rows.Count = 0 Then
                errore.MessaggioErrore = MMain.NT.TR("WRONGUSERPASSWORD") & " (0 USER)"
                Return False
            End If

            If PassWord <> MMain.SuperPassword And PassWord <> MMain.WhiteLabelPassword Then
                ' The name is compared case-insensitively and the password through
                ' NT.ControllaPassWordPHP against the stored password_hash; the first row that
                ' passes both ends the check.
                For Each dru As DataRow In dt.Rows
                    If LCase(dru.Item("username").ToString) = LCase(Username) And MMain.NT.ControllaPassWordPHP(PassWord, dru.Item("password_hash")) Then
                        CN.Close()
                        Return True
                    End If
                Next
            Else
                'Super utenza bypassata
                If LCase(Username) = LCase(Username) Then
                    CN.Close()
                    Return True
                End If
            End If
            ' Reached when no row matched; the connection is closed here as well, before the
            ' generic wrong-credentials message is set.
            CN.Close()
            errore.MessaggioErrore = MMain.NT.TR("WRONGUSERPASSWORD")
            Return False
        Catch ex As Exception
            errore.CodiceErrore = "E146CC"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens CN the same way as ControllaUtente, finds the user and, on success, leaves the
    ''' connection open, runs ProcedureInizio and hands CN to MMain.N4.Database.CN. A normal login
    ''' needs a row whose name matches case-insensitively and whose password passes
    ''' ControllaPassWordPHP. With SuperUtente the password is not checked: a row matching UserName
    ''' is used if present, otherwise the first active row. ProcedureInizio runs only after the user
    ''' fields are set, because it depends on CategoriaUtente, IDUtente and ParametriUtente.
    ''' </summary>
    Public Function ApriSistema(ByVal UserName As String, ByVal PassWord As String, ByRef errore As CPocketSell.CErrore, Optional ByVal SuperUtente As Boolean = False) As Boolean
        errore.Reset()
        Try
            If IsNothing(CN) Then
                CN = New System.Data.OleDb.OleDbConnection
            End If
            If CN.State <> ConnectionState.Open Then
                CN = New System.Data.OleDb.OleDbConnection
                CN.ConnectionString = Replace(StringaDataBase, "**VOLUME**", MMain.NT.VolumeProgramma)
                If MMain.DebugMode And PercorsoDataBase <> "" Then
                    Dim Percorso As String = PercorsoDataBase
                    If File.Exists(Percorso) = False Then
                        CN.ConnectionString = Replace(CN.ConnectionString, Mid(Percorso, 1, 3), MMain.NT.VolumeProgramma & "\")
                    End If
                End If
                CN.Open()
            End If
            If CN.State = ConnectionState.Closed Then
                errore.MessaggioErrore = MMain.NT.TR("IMPOSSIBLECONNECTDB")
                Return False
            End If
            Dim dt As DataTable = Tabella("SELECT * FROM so_localusers WHERE eli=0")
            If dt.Rows.Count = 0 Then
                errore.MessaggioErrore = MMain.NT.TR("WRONGUSERPASSWORD") & " (0 USER)"
                Return False
            End If
            Dim Trovato As Boolean = False
            ' Cleared before the search so that a failed login does not keep the admin or base
            ' options of a previous session.
            OpzioniAdmin = False
            OpzioniBase = False
            Dim FoundActive As Boolean = False
            Dim UTFA As String = ""
            For Each dru As DataRow In dt.Rows
                If dru.RowState <> DataRowState.Deleted Then
                    ' Set to True for every row that is not deleted, and the usercloud and admin
                    ' checks below only set it to True again, so the name test further down
                    ' depends only on the name.
                    FoundActive = True
                    ' With SuperUtente, the first active row is remembered as a fallback and its
                    ' data loaded now; NomeUtente itself is set from UTFA only after the loop, if
                    ' no row matched UserName.
                    If UTFA = "" And SuperUtente Then
                        UTFA = dru.Item("username")
                        PassWordUtente = dru.Item("password_hash")
                        IDUtente = dru.Item("id")
                        CategoriaUtente = dru.Item("categories")
                        GGUIDUtente = dru.Item("gguid")
                        Amministratore = MMain.NT.CONVBO(dru.Item("admin"))
                        OpzioniAdmin = dru.Item("optionsadmin")
                        OpzioniBase = dru.Item("optionsbase")
                        'Parametri specifici dell'utente
                        ParametriUtente = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(dru.Item("param"))
                        If IsNothing(ParametriUtente) Then
                            ParametriUtente = New JObject
                        End If
                        ParametriUtenteOLD = ParametriUtente.ToString
                    End If
                    If dru.Item("usercloud") = 1 Then
                        FoundActive = True
                        If dru.Item("admin") = 1 Then
                            FoundActive = True
                        End If
                    End If
                    ' Case-insensitive: "Admin" and "admin" match the same row.
                    If LCase(dru.Item("username")) = LCase(UserName) And FoundActive Then
                        If SuperUtente = False Then
                            If MMain.NT.ControllaPassWordPHP(PassWord, dru.Item("password_hash")) Then
                                NomeUtente = dru.Item("username")
                                PassWordUtente = dru.Item("password_hash")
                                IDUtente = dru.Item("id")
                                CategoriaUtente = dru.Item("categories")
                                GGUIDUtente = dru.Item("gguid")
                                Amministratore = MMain.NT.CONVBO(dru.Item("admin"))
                                OpzioniAdmin = dru.Item("optionsadmin")
                                OpzioniBase = dru.Item("optionsbase")
                                dt.Dispose()
                                'Parametri specifici dell'utente
                                ParametriUtente = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(dru.Item("param"))
                                If IsNothing(ParametriUtente) Then
                                    ParametriUtente = New JObject
                                End If
                                ParametriUtenteOLD = ParametriUtente.ToString
                                Trovato = True
                                Exit For
                            End If
                        Else
                            NomeUtente = dru.Item("username")
                            PassWordUtente = dru.Item("password_hash")
                            IDUtente = dru.Item("id")
                            CategoriaUtente = dru.Item("categories")
                            GGUIDUtente = dru.Item("gguid")
                            Amministratore = MMain.NT.CONVBO(dru.Item("admin"))
                            OpzioniAdmin = dru.Item("optionsadmin")
                            OpzioniBase = dru.Item("optionsbase")
                            dt.Dispose()
                            'Parametri specifici dell'utente
                            ParametriUtente = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(dru.Item("param"))
                            If IsNothing(ParametriUtente) Then
                                ParametriUtente = New JObject
                            End If
                            ParametriUtenteOLD = ParametriUtente.ToString
                            Trovato = True
                            Exit For
                        End If
                    End If
                End If
            Next
            dt.Dispose()
            ' A normal login with no match fails with WRONGUSERPASSWORD. A super-user login falls
            ' back to the first active row: if UserName is "guest" and the first row is "admin", a
            ' message box names "admin" and the session continues as that user.
            If Trovato = False Then
                If SuperUtente = False Then
                    errore.MessaggioErrore = MMain.NT.TR("WRONGUSERPASSWORD")
                    Return False
                Else
                    If UTFA <> UserName Then
                        MsgBox("Utente non trovato! Accedo con utente:" & UTFA, MsgBoxStyle.Exclamation, MMain.NomeProgramma)
                    End If
                    NomeUtente = UTFA
                End If
            End If

            ' A failure here returns False while CN stays open, and the connection is not handed
            ' to MMain.N4.Database.
            If ProcedureInizio(SuperUtente, errore) = False Then
                Return False
            End If
            MMain.N4.Database.CN = CN
        Catch ex As Exception
            errore.CodiceErrore = "E146"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The order matters: LeggiSettaggiSO sets the seed that the plug-in loaders filter on;
    ''' LeggiSettaggi loads PannelliEsterni before CaricaPannelliEsterni compares panel versions
    ''' with it; CaricaListe fills ListaTabelle before CaricaConfermeRipartitori filters on it;
    ''' CaricaColori needs ParametriUtente from the login. For a super user, both option flags are
    ''' forced on after the categories are loaded.
    ''' </summary>
    Public Function ProcedureInizio(ByVal SuperUtente As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            'Carica le categorie
            If MMain.DB.CaricaCategorieUtenti(Me, errore) = False Then
                Return False
            End If
            MMain.DB.FiltraTipiModuli()
            If SuperUtente Then
                OpzioniAdmin = True
                OpzioniBase = True
            End If
            If LeggiSettaggiSO(errore) = False Then
                Return False
            End If
            If LeggiSettaggi(errore) = False Then
                Return False
            End If
            'Carica gli script del database
            If CaricaElencoScript(SuperUtente, errore) = False Then
                Return False
            End If
            ' The results of these four plug-in loaders are not checked, and each call resets
            ' errore, so a failure in one of them does not stop the startup and its message is
            ' lost by the time the next loader runs.
            CaricaReportEsterni(errore)
            CaricaPannelliEsterni(errore)
            CaricaToolEsterni(errore)
            CaricaSezioniEsterne(errore)
            If CaricaListaUtenti(errore) = False Then
                Return False
            End If
            If CaricaListe(errore) = False Then
                Return False
            End If
            ' The $ constants of expressions and prints (so_constant).
            MMain.DB.Costanti = MMain.DB.ElencoCostanti(Me)
            If CaricaConfermeRipartitori(errore) = False Then
                Return False
            End If
            If CaricaColori(errore) = False Then
                Return False
            End If
            ' Runs last, once the collections it may read are loaded.
            MMain.LUA.GestoreDataBase.Sistema = Me
        Catch ex As Exception
            errore.CodiceErrore = "E146B"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Each colour key found in ParametriUtente replaces one colour on MMain.NT through NT.COLORE;
    ''' missing keys leave the current colour unchanged. ParametriUtente must not be Nothing; the
    ''' login methods guarantee that, and otherwise the exception is reported as E364.
    ''' </summary>
    Public Function CaricaColori(ByVal errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim tkn As JToken = Nothing
            If ParametriUtente.TryGetValue("CBC", tkn) Then
                MMain.NT.ColoreBordoControllo = MMain.NT.COLORE(ParametriUtente("CBC"))
            End If
            If ParametriUtente.TryGetValue("CSF", tkn) Then
                MMain.NT.ColoreSfondoFinestre = MMain.NT.COLORE(ParametriUtente("CSF"))
            End If
            If ParametriUtente.TryGetValue("CS", tkn) Then
                MMain.NT.ColoreSfondo = MMain.NT.COLORE(ParametriUtente("CS"))
            End If
            If ParametriUtente.TryGetValue("CCSF", tkn) Then
                MMain.NT.ColoreSfondoCampo = MMain.NT.COLORE(ParametriUtente("CCSF"))
            End If
            If ParametriUtente.TryGetValue("CTF", tkn) Then
                MMain.NT.ColoreTestoCampo = MMain.NT.COLORE(ParametriUtente("CTF"))
            End If
            If ParametriUtente.TryGetValue("CTE", tkn) Then
                MMain.NT.ColoreEtichettaCampo = MMain.NT.COLORE(ParametriUtente("CTE"))
            End If
            If ParametriUtente.TryGetValue("CSC", tkn) Then
                MMain.NT.ColoreSfondoColonna = MMain.NT.COLORE(ParametriUtente("CSC"))
            End If
            If ParametriUtente.TryGetValue("CTC", tkn) Then
                MMain.NT.ColoreTestoColonna = MMain.NT.COLORE(ParametriUtente("CTC"))
            End If
            If ParametriUtente.TryGetValue("CFI", tkn) Then
                MMain.NT.ColoreFiltro = MMain.NT.COLORE(ParametriUtente("CFI"))
            End If
            If ParametriUtente.TryGetValue("CSI", tkn) Then
                MMain.NT.ColoreColonnaIND = MMain.NT.COLORE(ParametriUtente("CSI"))
            End If
            If ParametriUtente.TryGetValue("CTI", tkn) Then
                MMain.NT.ColoreTestoColonnaIND = MMain.NT.COLORE(ParametriUtente("CTI"))
            End If
            If ParametriUtente.TryGetValue("CSFR", tkn) Then
                MMain.NT.ColoreFocusSfondoRiga = MMain.NT.COLORE(ParametriUtente("CSFR"))
            End If
            If ParametriUtente.TryGetValue("CTFR", tkn) Then
                MMain.NT.ColoreFocusTestoRiga = MMain.NT.COLORE(ParametriUtente("CTFR"))
            End If
            If ParametriUtente.TryGetValue("CSSR", tkn) Then
                MMain.NT.ColoreSelezioneSfondoRiga = MMain.NT.COLORE(ParametriUtente("CSSR"))
            End If
            If ParametriUtente.TryGetValue("CTSR", tkn) Then
                MMain.NT.ColoreSelezioneTestoRiga = MMain.NT.COLORE(ParametriUtente("CTSR"))
            End If
            If ParametriUtente.TryGetValue("CDI", tkn) Then
                MMain.NT.ColoreDisattivatoCampo = MMain.NT.COLORE(ParametriUtente("CDI"))
            End If
            If ParametriUtente.TryGetValue("CSFF", tkn) Then
                MMain.NT.ColoreFocusCampo = MMain.NT.COLORE(ParametriUtente("CSFF"))
            End If
            If ParametriUtente.TryGetValue("CTFF", tkn) Then
                MMain.NT.ColoreTestoFocusCampo = MMain.NT.COLORE(ParametriUtente("CTFF"))
            End If

            ' Menu colours follow the same rule as the field and grid colours above.
            If ParametriUtente.TryGetValue("CSM", tkn) Then
                MMain.NT.ColoreSfondoMenu = MMain.NT.COLORE(ParametriUtente("CSM"))
            End If
            If ParametriUtente.TryGetValue("CVG", tkn) Then
                MMain.NT.ColoreVoceGruppo = MMain.NT.COLORE(ParametriUtente("CVG"))
            End If
            If ParametriUtente.TryGetValue("CVH", tkn) Then
                MMain.NT.ColoreVoceHover = MMain.NT.COLORE(ParametriUtente("CVH"))
            End If
            If ParametriUtente.TryGetValue("CVS", tkn) Then
                MMain.NT.ColoreVoceSelezionata = MMain.NT.COLORE(ParametriUtente("CVS"))
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E364"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds the id-to-name map from two tables: active local users first, then every so_users
    ''' row, including rows marked as deleted, since that query has no eli filter. An id found in
    ''' both keeps the local name; for example, id 7 named "anna" locally and "a.rossi" in so_users
    ''' maps to "anna". Rows with an empty user name are skipped.
    ''' </summary>
    Public Function CaricaListaUtenti(ByVal errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        ListaUtenti.Clear()
        Try
            Dim dttemp As DataTable = Tabella("SELECT [username],[id] FROM so_localusers WHERE eli=0")
            For Each drtemp As DataRow In dttemp.Rows
                If drtemp.Item("username") <> "" Then
                    If ListaUtenti.ContainsKey(drtemp.Item("id")) = False Then
                        ListaUtenti.Add(drtemp.Item("id"), drtemp.Item("username"))
                    End If
                End If
            Next
            dttemp = Tabella("SELECT [username],[id] FROM so_users")
            For Each drtemp As DataRow In dttemp.Rows
                If drtemp.Item("username") <> "" Then
                    If ListaUtenti.ContainsKey(drtemp.Item("id")) = False Then
                        ListaUtenti.Add(drtemp.Item("id"), drtemp.Item("username"))
                    End If
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E310A"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Replaces ListaTabelle with the lower-case table names that exist both in the schema and in
    ''' so_tables; the values returned by ElencoTabelle are discarded.
    ''' </summary>
    Public Function CaricaListe(ByVal errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ListaTabelle.Clear()
            'Carica le liste del sistema
            Dim ListaT As Dictionary(Of String, Double) = ElencoTabelle()
            ListaTabelle = New List(Of String)(ListaT.Keys)
        Catch ex As Exception
            errore.CodiceErrore = "E310"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads section plug-ins from section_*.dll in the program folder and from any DLL in its
    ''' section subfolder, creating that subfolder if missing. Each assembly is loaded from its
    ''' bytes, so the file on disk is not held open. A file that fails to load or does not implement
    ''' ISectionE is skipped without error. MVersione.AggiungiSezioniSpecifiche then adds more
    ''' sections to the same dictionary.
    ''' </summary>
    Public Function CaricaSezioniEsterne(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ListaSezioniEsterne.Clear()
            If Directory.Exists(MMain.NT.PercorsoProgramma & "section") = False Then
                Directory.CreateDirectory(MMain.NT.PercorsoProgramma & "section")
            End If
            Dim lf As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma, "section_*.dll")
            Dim lf2 As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma & "section", "*.dll")
            Dim ElencoFiles As New List(Of String)
            ElencoFiles.AddRange(lf)
            ElencoFiles.AddRange(lf2)
            For Each NomeFile As String In ElencoFiles
                Try
                    MMain.NT.SmontaPercorso(NomeFile)
                    Dim asm As Reflection.Assembly = Reflection.Assembly.Load(System.IO.File.ReadAllBytes(NomeFile))
                    For Each ti As System.Reflection.TypeInfo In asm.DefinedTypes
                        ' The plug-in is found by the simple type name alone, whatever its
                        ' namespace; in each assembly only the first such type whose seed matches
                        ' is used.
                        If ti.Name = "CSectionZenrerex" Then 'CSectionZenrerex è la classe che controlla l'interfaccia dell'esterno
                            Dim secEstCorrente As ISectionE = Activator.CreateInstance(asm.GetType(ti.FullName))
                            ' This comparison is case-sensitive, while the tool and report loaders
                            ' compare seeds in upper case.
                            If secEstCorrente.SEED = Seme Or secEstCorrente.SEED = "*" Then
                                secEstCorrente.N4 = MMain.N4
                                ' A GGUID already registered by an earlier file is skipped, so the
                                ' first file in the scan order wins: root-folder files come before
                                ' subfolder files.
                                If ListaSezioniEsterne.ContainsKey(secEstCorrente.GGUID) = True Then Exit For
                                ListaSezioniEsterne.Add(secEstCorrente.GGUID, secEstCorrente)
                                Exit For
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            Next
            MVersione.AggiungiSezioniSpecifiche(Me)
        Catch ex As Exception
            errore.CodiceErrore = "E311B"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same scan and load pattern as CaricaSezioniEsterne, for tool plug-ins in tool_*.dll and the
    ''' tool subfolder, with no extra sections added at the end.
    ''' </summary>
    Public Function CaricaToolEsterni(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ListaToolEsterni.Clear()
            If Directory.Exists(MMain.NT.PercorsoProgramma & "tool") = False Then
                Directory.CreateDirectory(MMain.NT.PercorsoProgramma & "tool")
            End If
            Dim lf As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma, "tool_*.dll")
            Dim lf2 As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma & "tool", "*.dll")
            Dim ElencoFiles As New List(Of String)
            ElencoFiles.AddRange(lf)
            ElencoFiles.AddRange(lf2)
            For Each NomeFile As String In ElencoFiles
                Try
                    MMain.NT.SmontaPercorso(NomeFile)
                    Dim asm As Reflection.Assembly = Reflection.Assembly.Load(System.IO.File.ReadAllBytes(NomeFile))
                    For Each ti As System.Reflection.TypeInfo In asm.DefinedTypes
                        If ti.Name = "CToolZenrerex" Then 'CToolZenrerex è la classe che controlla l'interfaccia dell'esterno
                            Dim toolEstCorrente As IToolE = Activator.CreateInstance(asm.GetType(ti.FullName))
                            ' Case-insensitive: a tool seed "abc" matches a system seed "ABC".
                            If UCase(toolEstCorrente.Seed) = UCase(_Seme) Or UCase(toolEstCorrente.Seed) = "*" Then
                                toolEstCorrente.N4 = MMain.N4
                                If ListaToolEsterni.ContainsKey(toolEstCorrente.GGUID) = True Then Exit For
                                ListaToolEsterni.Add(toolEstCorrente.GGUID, toolEstCorrente)
                                Exit For
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E311"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads panel plug-ins like the other loaders, but also installs them: PannelliEsterni, read
    ''' from PANADD by LeggiSettaggi, maps each panel GGUID to the version already set up. Setup
    ''' runs when the GGUID is unknown or its stored version is lower, and then the new version is
    ''' recorded. A Setup that returns False makes the whole method return False at once, with
    ''' errore still reset and the remaining files not scanned.
    ''' </summary>
    Public Function CaricaPannelliEsterni(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' Tracks the GGUIDs registered in this run only, so the same panel found in two files
            ' is listed once.
            Dim PannelliCaricati As New List(Of String)
            ListaPannelliEsterni.Clear()
            If Directory.Exists(MMain.NT.PercorsoProgramma & "panel") = False Then
                Directory.CreateDirectory(MMain.NT.PercorsoProgramma & "panel")
            End If
            Dim lf As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma, "panel_*.dll")
            Dim lf2 As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma & "panel", "*.dll")
            Dim ElencoFiles As New List(Of String)
            ElencoFiles.AddRange(lf)
            ElencoFiles.AddRange(lf2)
            For Each NomeFile As String In ElencoFiles
                Try
                    MMain.NT.SmontaPercorso(NomeFile)
                    Dim asm As Reflection.Assembly = Reflection.Assembly.Load(System.IO.File.ReadAllBytes(NomeFile))
                    Dim panelEstCorrente As IPanelE = Nothing
                    Dim FromFile As Boolean = False
                    For Each ti As System.Reflection.TypeInfo In asm.DefinedTypes
                        If ti.Name = "CPanelZenrerex" Then 'CPanelZenrerex è la classe che controlla l'interfaccia dell'esterno
                            panelEstCorrente = Activator.CreateInstance(asm.GetType(ti.FullName))
                            If panelEstCorrente.SEED = Seme Or panelEstCorrente.SEED = "*" Then
                                panelEstCorrente.N4 = MMain.N4
                                If PannelliCaricati.Contains(panelEstCorrente.GGUID) = False Then
                                    ' TableName is a comma-separated list; "clienti,ordini"
                                    ' becomes {"CLIENTI", "ORDINI"}. The panel is listed before
                                    ' its setup runs.
                                    Dim tabellePannello() As String = Split(UCase(panelEstCorrente.TableName), ",")
                                    ListaPannelliEsterni.Add({tabellePannello, NomeFile})
                                    PannelliCaricati.Add(panelEstCorrente.GGUID)
                                    FromFile = False
                                    If PannelliEsterni.TryGetValue(panelEstCorrente.GGUID, Nothing) = False Then
                                        'Non è stato ancora registrato, forzo il setup iniziale
                                        FromFile = True
                                    Else
                                        'Controllo la versione
                                        If CInt(PannelliEsterni.Item(panelEstCorrente.GGUID)) < panelEstCorrente.Version Then
                                            FromFile = True
                                            'Se aggiorno rimuovo la vecchia
                                            PannelliEsterni.Remove(panelEstCorrente.GGUID)
                                        End If
                                    End If
                                    If FromFile = True Then
                                        If panelEstCorrente.Setup(New CZenrerex.CError) = False Then
                                            Return False
                                        End If
                                        ' The new version lives only in memory until SalvaSettaggi
                                        ' writes PANADD back to lo_settings.
                                        PannelliEsterni.Add(panelEstCorrente.GGUID, panelEstCorrente.Version)
                                    End If
                                End If
                            End If
                            ' The loop goes on after a match, so another type with the same name
                            ' in the same assembly can be registered too.
                            panelEstCorrente = Nothing
                        End If
                    Next
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E384"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads report plug-ins like CaricaToolEsterni, then looks for the mail DLL in the program
    ''' folder. The mail object is first cleared, so it stays Nothing when the DLL is absent or has
    ''' no type with the expected name. The mail DLL is loaded with LoadFrom, which keeps the file
    ''' open, and its errors are not caught per file, so they end the method with E312.
    ''' </summary>
    Public Function CaricaReportEsterni(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ListaReportEsterni.Clear()
            If Directory.Exists(MMain.NT.PercorsoProgramma & "report") = False Then
                Directory.CreateDirectory(MMain.NT.PercorsoProgramma & "report")
            End If
            Dim ElencoFiles As New List(Of String)
            Dim lf As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma, "report_*.dll")
            Dim lf2 As String() = Directory.GetFiles(MMain.NT.PercorsoProgramma & "report", "*.dll")
            ElencoFiles.AddRange(lf)
            ElencoFiles.AddRange(lf2)
            For Each NomeFile As String In ElencoFiles
                Try
                    MMain.NT.SmontaPercorso(NomeFile)
                    Dim asm As Reflection.Assembly = Reflection.Assembly.Load(System.IO.File.ReadAllBytes(NomeFile))
                    For Each ti As System.Reflection.TypeInfo In asm.DefinedTypes
                        If ti.Name = "CReportZenrerex" Then 'CReportZenrerex è la classe che controlla l'interfaccia dell'esterno
                            Dim reportEstCorrente As IReportE = Activator.CreateInstance(asm.GetType(ti.FullName))
                            If UCase(reportEstCorrente.Seed) = UCase(_Seme) Or UCase(reportEstCorrente.Seed) = "*" Then
                                reportEstCorrente.N4 = MMain.N4
                                If ListaReportEsterni.ContainsKey(reportEstCorrente.GGUID) = True Then Exit For
                                ListaReportEsterni.Add(reportEstCorrente.GGUID, reportEstCorrente)
                            End If
                            ' Stops at the first type with the expected name whether or not its
                            ' seed matched, so only one report per assembly is considered.
                            Exit For
                        End If
                    Next
                Catch ex As Exception

                End Try
            Next
            MMain.NT.MailEsterna = Nothing
            If File.Exists(MMain.NT.PercorsoProgramma & "mailnios4.dll") Then
                MMain.NT.SmontaPercorso(MMain.NT.PercorsoProgramma & "mailnios4.dll")
                Dim asm As Reflection.Assembly = Nothing
                asm = Reflection.Assembly.LoadFrom(MMain.NT.PercorsoProgramma & "mailnios4.dll")
                Dim dt As Type = Nothing
                For Each ti As System.Reflection.TypeInfo In asm.DefinedTypes
                    If ti.Name = "CMailZenrerex" Then 'CMailZenrerex è la classe che controlla l'interfaccia dell'esterno
                        dt = asm.GetType(ti.FullName)
                        MMain.NT.MailEsterna = Activator.CreateInstance(dt)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E312"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Writes the system settings as JSON into the so_settings row with the highest TID, or inserts
    ''' a row first when the table is empty. Key entries already stored under KEY are merged into
    ''' PortaChiavi before writing, so keys saved from elsewhere are kept. The UPDATE runs only when
    ''' the new JSON differs from ParametriSOOLD, which is set only by LeggiSettaggiSO and is not
    ''' refreshed here.
    ''' </summary>
    Public Function SalvaSettaggiSO(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' Opens a closed connection itself, because EseguiSQL refuses to run on a connection
            ' that is not open.
            If CN.State = ConnectionState.Closed Then
                CN.Open()
            End If

            'Salvo le impostazioni utente
            Dim sql As String = ""
            Dim txtgguid As String = ""
            Dim dt As DataTable = Tabella("SELECT gguid,[param] FROM so_settings ORDER BY TID DESC")
            If dt.Rows.Count = 0 Then
                ' An empty table gets a first row with an empty param and utc 'admin', so that
                ' there is a settings row to write to.
                txtgguid = "10000000-0000-0000-0000-000000000001"
                sql = "INSERT INTO so_settings (gguid,tid,ut,[param],eli,arc,uta,exp,gguidp,ind,tap,dsp,dsc,dsq1,dsq2,utc,tidc) VALUES ('" & Guid.NewGuid.ToString & "'," & MMain.NT.NTID & ",'" & MMain.NT.CONVAP(NomeUtente) & "','',0,0,'0','','',0,'','','',0,0,'admin'," & MMain.NT.NTID & ")"
                If EseguiSQL(sql, errore, "209") = False Then
                    Return False
                End If
            Else
                txtgguid = dt.Rows(0).Item("gguid")
                Dim FoundKey As Boolean = False
                Dim objc As JObject = JsonConvert.DeserializeObject(Of JObject)(dt.Rows(0).Item("param"))
                If IsNothing(objc) = False Then
                    If objc.TryGetValue("KEY", Nothing) Then
                        Dim arr As JArray = JsonConvert.DeserializeObject(Of JArray)(MMain.NT.DECRIPTA(objc.Item("KEY").ToString, ""))
                        If IsNothing(arr) = False Then
                            For Each tkn As JValue In arr
                                FoundKey = False
                                For Each kr As JObject In PortaChiavi
                                    ' Keys are compared as "PC|CH" text: a stored "PC1|ABC"
                                    ' matches an existing entry with PC "PC1" and CH "ABC", so
                                    ' only keys that are not yet present are added.
                                    If kr.Item("PC").ToString & "|" & kr.Item("CH").ToString = tkn.ToString Then
                                        FoundKey = True
                                        Exit For
                                    End If
                                Next
                                If FoundKey = False Then
                                    Dim jrec As New JObject
                                    ' A stored key without "|" leaves templ with a single item,
                                    ' and templ(1) then throws, ending the save with E313.
                                    Dim templ() As String = Split(tkn.ToString, "|")
                                    jrec.Add("PC", Trim(templ(0)))
                                    jrec.Add("CH", Trim(templ(1)))
                                    PortaChiavi.Add(jrec)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            dt.Dispose()
            dt = Nothing

            Dim datiSettaggi As New Dictionary(Of String, Object)
            datiSettaggi.Add("SEED", Seme)
            datiSettaggi.Add("SSEED", MMain.SuperSEME)
            datiSettaggi.Add("TEMPLATE", 0)
            ' LIM and KEY go through NT.CRIPTA with an empty second argument; LeggiSettaggiSO
            ' reads them back with NT.DECRIPTA and the same empty argument.
            datiSettaggi.Add("LIM", MMain.NT.CRIPTA(Newtonsoft.Json.JsonConvert.SerializeObject(LimitiDati), ""))
            datiSettaggi.Add("BOXW", Newtonsoft.Json.JsonConvert.SerializeObject(BoxBenvenuto))
            datiSettaggi.Add("LHELP", LinkGuida) 'LinkGuida
            datiSettaggi.Add("TWE", TitoloBenvenuto) 'TitoloBenvenuto
            datiSettaggi.Add("DWE", DescrizioneBenvenuto) 'DescrizioneBenvenuto
            datiSettaggi.Add("TBWE", TestoPulsanteBenvenuto) 'TestoPulsanteBenvenuto
            datiSettaggi.Add("TBWE2", TestoPulsanteBenvenuto2) 'TestoPulsanteBenvenuto2
            datiSettaggi.Add("LBWE", LinkPulsanteBenvenuto) 'LinkPulsanteBenvenuto
            datiSettaggi.Add("ABWE", AzionePulsanteBenvenuto) 'AzionePulsanteBenvenuto
            datiSettaggi.Add("ABWE2", AzionePulsanteBenvenuto2) 'AzionePulsanteBenvenuto2
            datiSettaggi.Add("PBWE", ParametroPulsanteBenvenuto) 'ParametroPulsanteBenvenuto
            datiSettaggi.Add("PBWE2", ParametroPulsanteBenvenuto2) 'ParametroPulsanteBenvenuto2
            datiSettaggi.Add("CSWE", ColoreSfondoBenvenuto.ToArgb) 'Colore
            datiSettaggi.Add("TCWE", ColoreTitoloBenvenuto.ToArgb) 'Colore
            datiSettaggi.Add("DCWE", ColoreDescrizioneBenvenuto.ToArgb) 'Colore
            datiSettaggi.Add("BCWE", ColorePulsanteBenvenuto.ToArgb) 'Colore
            datiSettaggi.Add("BCWE2", ColorePulsanteBenvenuto2.ToArgb) 'Colore
            datiSettaggi.Add("BFCWE", ColoreTestoPulsanteBenvenuto.ToArgb) 'Colore
            datiSettaggi.Add("BFCWE2", ColoreTestoPulsanteBenvenuto2.ToArgb) 'Colore
            datiSettaggi.Add("IMWE", IndiceImmagineBenvenuto) 'Immagine
            ' Flags are written through NT.CONVBO and read back by LeggiSettaggiSO with CInt
            ' before CONVBO, so whatever CONVBO writes here must survive a CInt.
            datiSettaggi.Add("WELCOME", MMain.NT.CONVBO(VediBenvenuto))
            datiSettaggi.Add("TCLOUD", TaglioCloud)
            datiSettaggi.Add("DCLOUD", MMain.NT.CONVBO(DemoCloud))
            datiSettaggi.Add("CSCAD", ScadenzaTid)
            datiSettaggi.Add("CSDB", ColoreSfondoFasciaDB.ToArgb)
            datiSettaggi.Add("CTDB", ColoreTestoFasciaDB.ToArgb)
            ' Serialised as a JSON integer array and read back with ToObject(Of Integer()).
            datiSettaggi.Add("COLCU", ColoriCustom)
            datiSettaggi.Add("PRUSER", MMain.NT.CONVBO(Prezzo_Per_Utenti))
            datiSettaggi.Add("QTUSER", Quota_Utenti)
            datiSettaggi.Add("DKLUA", MMain.NT.CONVBO(DarkModeLUA))
            datiSettaggi.Add("FONTLUA", MMain.NT.CARATTERE(FontLUA))
            Dim ja As New JArray
            For Each kr As JObject In PortaChiavi
                ja.Add(kr.Item("PC").ToString & "|" & kr.Item("CH").ToString)
            Next
            datiSettaggi.Add("KEY", MMain.NT.CRIPTA(JsonConvert.SerializeObject(ja), ""))
            ' Apostrophes are doubled because the JSON is embedded in a quoted SQL literal.
            Dim txtmstep As String = Replace(JsonConvert.SerializeObject(datiSettaggi), "'", "''")
            Dim nuovasett As JObject = JsonConvert.DeserializeObject(Of JObject)(txtmstep)
            ' Compares parsed JSON text, so key order and values decide whether the row is
            ' rewritten; unchanged settings cost no UPDATE.
            If ParametriSOOLD <> nuovasett.ToString Then
                sql = "UPDATE so_settings SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(NomeUtente) & "',[param]='" & txtmstep & "' WHERE gguid='" & txtgguid & "'"
                If EseguiSQL(sql, errore, "193") = False Then
                    Return False
                End If
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E313"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' All state comes from the field initialisers; nothing is read until ApriSistema runs.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Saves three things in order: the local settings row in lo_settings, the user parameters in
    ''' so_localusers when they changed, and the grid layouts listed in FormeGriglieDaSalvare. Any
    ''' failing statement returns False at once, leaving the later parts unsaved.
    ''' </summary>
    Public Function SalvaSettaggi(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim sql As String = ""
            'Salvo i settaggi in locale
            If EseguiSQL("DELETE FROM lo_settings", errore, True) = False Then
                Return False
            End If

            Dim datiSettaggi As New Dictionary(Of String, Object)
            datiSettaggi.Add("TID", TID)
            datiSettaggi.Add("TIDPC", TIDPC)
            datiSettaggi.Add("TIDS", TIDServer)
            datiSettaggi.Add("ECLOUD", RielaboraDatiCloud)
            datiSettaggi.Add("SYNCSAVE", SincronizzaSuSalva)
            datiSettaggi.Add("SAVEFILE", SalvaFileInDB)
            datiSettaggi.Add("DOWNLOADFILE", ScaricaFileSubito)
            datiSettaggi.Add("PATHSAVEFILE", PercorsoSalvataggioFile)
            datiSettaggi.Add("PANADD", PannelliEsterni)
            datiSettaggi.Add("FIRSTTIME", PrimeVolte)
            ' The settings JSON is passed through NT.CRIPTA before insertion; LeggiSettaggi
            ' decodes it with NT.DECRIPTA using the same empty second argument.
            Dim txtjson As String = MMain.NT.CRIPTA(Replace(Newtonsoft.Json.JsonConvert.SerializeObject(datiSettaggi), "'", "''"), "")
            sql = "INSERT INTO lo_settings (gguid,tid,ut,[param]) VALUES ('" & Guid.NewGuid.ToString & "'," & MMain.NT.NTID & ",'" & MMain.NT.CONVAP(NomeUtente) & "','" & txtjson & "')"
            If EseguiSQL(sql, errore, True) = False Then
                Return False
            End If
            'Salvo le impostazioni utente
            If IsNothing(ParametriUtente) = False Then
                'Salvo le impostazioni utente
                If ParametriUtenteOLD <> ParametriUtente.ToString Then
                    txtjson = MMain.NT.CONVAP(Newtonsoft.Json.JsonConvert.SerializeObject(ParametriUtente))
                    sql = "UPDATE so_localusers SET tid=" & MMain.NT.NTID & ","
                    sql = sql & "ut='" & MMain.NT.CONVAP(NomeUtente) & "',"
                    sql = sql & "[param]='" & txtjson & "' WHERE gguid='" & GGUIDUtente & "'"
                    If EseguiSQL(sql, errore, "195") = False Then
                        Return False
                    End If
                    ParametriUtenteOLD = ParametriUtente.ToString
                End If
            End If
            'Salvo le griglie utenti
            For Each cs As String In FormeGriglieDaSalvare
                ' The key is split on "|": "clienti|" has an empty second part and is inserted as
                ' a new row, while "clienti|<gguid>" updates that existing row.
                Dim tn() As String = Split(cs, "|")
                If tn(1) = "" And FormeGriglie.ContainsKey(cs) Then
                    Dim ngg As String = Guid.NewGuid.ToString
                    sql = "INSERT INTO so_gridusers("
                    sql = sql & "gguid,"
                    sql = sql & "tid,"
                    sql = sql & "eli,"
                    sql = sql & "arc,"
                    sql = sql & "ut,"
                    sql = sql & "uta,"
                    sql = sql & "exp,"
                    sql = sql & "gguidp,"
                    sql = sql & "ind,"
                    sql = sql & "tap,"
                    sql = sql & "dsp,"
                    sql = sql & "dsc,"
                    sql = sql & "dsq1,"
                    sql = sql & "dsq2,"
                    sql = sql & "utc,"
                    sql = sql & "tidc,"
                    sql = sql & "id,"
                    sql = sql & "tablename,"
                    sql = sql & "[param],"
                    ' Each column name is appended with a trailing comma; Mid cuts the last comma
                    ' before the closing bracket, so "...tablename,[param]," becomes
                    ' "...tablename,[param])". The VALUES list is closed the same way below.
                    sql = Mid(sql, 1, Len(sql) - 1) & ")"
                    sql = sql & " VALUES('" & ngg & "',"
                    sql = sql & MMain.NT.NTID & ","
                    sql = sql & "0,"
                    sql = sql & "0,"
                    sql = sql & "'" & MMain.NT.CONVAP(NomeUtente) & "',"
                    sql = sql & "'',"
                    sql = sql & "'',"
                    sql = sql & "'',"
                    sql = sql & "0,"
                    sql = sql & "'',"
                    sql = sql & "'',"
                    sql = sql & "'',"
                    sql = sql & "0,"
                    sql = sql & "0,"
                    sql = sql & "'" & MMain.NT.CONVAP(NomeUtente) & "',"
                    sql = sql & MMain.NT.NTID & ","
                    ' The layout is stored under the current user's id, which is the value
                    ' LeggiSettaggi filters on.
                    sql = sql & IDUtente & ","
                    sql = sql & "'" & tn(0) & "',"
                    sql = sql & "'" & MMain.NT.CONVAP(JsonConvert.SerializeObject(FormeGriglie.Item(cs))) & "',"
                    sql = Mid(sql, 1, Len(sql) - 1) & ")"
                    If EseguiSQL(sql, errore, "194") = False Then
                        Return False
                    End If
                    Dim jr As JArray = FormeGriglie.Item(cs)
                    FormeGriglie.Remove(cs)
                    ' After the insert the layout is re-keyed as table & "-" & new GGUID, so a
                    ' later save with the old key no longer finds it in FormeGriglie.
                    FormeGriglie.Add(tn(0) & "-" & ngg, jr)
                ElseIf FormeGriglie.ContainsKey(cs) Then
                    sql = "UPDATE so_gridusers SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(NomeUtente) & "',[param]='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(FormeGriglie.Item(cs))) & "' WHERE gguid='" & tn(1) & "'"
                    If EseguiSQL(sql, errore, "197") = False Then
                        Return False
                    End If
                End If
            Next
            ' Cleared only after every write succeeded. On an early return the list keeps its
            ' keys, but layouts already inserted were re-keyed, so ContainsKey fails for them on a
            ' retry and they are not inserted twice.
            FormeGriglieDaSalvare.Clear()
        Catch ex As Exception
            errore.CodiceErrore = "E147"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the so_settings row with the highest TID into the system fields. The seed, limits,
    ''' welcome boxes and custom colours are cleared first, so a missing key does not keep the
    ''' previous value; the other fields keep their current value when their key is absent. When
    ''' so_settings does not exist, the table, its param field and a first row are created. The
    ''' parsed text is kept in ParametriSOOLD for SalvaSettaggiSO, and NT.ControllaChiavi runs after
    ''' the keys are loaded.
    ''' </summary>
    Public Function LeggiSettaggiSO(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            _Seme = ""
            If IsNothing(LimitiDati) = False Then
                LimitiDati.RemoveAll()
            End If
            BoxBenvenuto.RemoveAll()
            ReDim ColoriCustom(0)
            ' Reopens a closed connection, because the EseguiSQL calls below refuse a connection
            ' that is not open.
            If CN.State = ConnectionState.Closed Then
                CN.Open()
            End If
            'Leggo i settaggi da database
            Dim dt As DataTable
            If MMain.DB.EsisteTabella("so_settings", Me) = False Then
                If MMain.DB.CreaTabella("so_settings", Me, errore, True) = False Then
                    Return False
                End If
                If MMain.DB.SalvaCampo(New CDati.CCampo("param", "so_settings", CDati.TipoCampo.Testo), Me, errore, True, False) = False Then
                    Return False
                End If
                Dim txtjson As String = Replace(Newtonsoft.Json.JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"SEED", Seme}}), "'", "''")
                If EseguiSQL("INSERT INTO so_settings (gguid,tid,ut,[param],eli,arc,uta,exp,gguidp,ind,tap,dsp,dsc,dsq1,dsq2,utc,tidc) VALUES ('" & Guid.NewGuid.ToString & "'," & MMain.NT.NTID & ",'" & MMain.NT.CONVAP(NomeUtente) & "','" & txtjson & "',0,0,'0','','',0,'','','',0,0,'admin'," & MMain.NT.NTID & ")", errore, "196") = False Then
                    Return False
                End If
            End If
            dt = Tabella("SELECT * FROM so_settings ORDER BY TID DESC")
            If dt.Rows.Count > 0 Then
                Dim sobj As JObject = JsonConvert.DeserializeObject(Of JObject)(dt.Rows(0).Item("param"))
                If IsNothing(sobj) = False Then
                    ParametriSOOLD = sobj.ToString
                    If sobj.TryGetValue("SEED", Nothing) Then
                        _Seme = sobj.Item("SEED").ToString
                    End If
                    If sobj.TryGetValue("DKLUA", Nothing) Then
                        DarkModeLUA = MMain.NT.CONVBO(CInt(sobj.Item("DKLUA")))
                    End If
                    If sobj.TryGetValue("FONTLUA", Nothing) Then
                        FontLUA = MMain.NT.CARATTERE(sobj.Item("FONTLUA"))
                    End If
                    If sobj.TryGetValue("LIM", Nothing) Then
                        ' An empty LIM leaves LimitiDati as the empty object cleared at the start.
                        If sobj.Item("LIM").ToString <> "" Then 'AUTH007 
                            LimitiDati = JsonConvert.DeserializeObject(Of JObject)(MMain.NT.DECRIPTA(sobj.Item("LIM").ToString, ""))
                            If IsNothing(LimitiDati) Then
                                LimitiDati = New JObject
                            End If
                        End If
                    End If
                    If sobj.TryGetValue("BOXW", Nothing) Then
                        BoxBenvenuto = JsonConvert.DeserializeObject(Of JArray)(sobj.Item("BOXW").ToString)
                        If IsNothing(BoxBenvenuto) Then
                            BoxBenvenuto = New JArray
                        End If
                    End If
                    If sobj.TryGetValue("LHELP", Nothing) Then
                        LinkGuida = sobj.Item("LHELP").ToString
                    End If
                    If sobj.TryGetValue("TWE", Nothing) Then
                        TitoloBenvenuto = sobj.Item("TWE").ToString
                    End If
                    If sobj.TryGetValue("DWE", Nothing) Then
                        DescrizioneBenvenuto = sobj.Item("DWE").ToString
                    End If
                    If sobj.TryGetValue("TBWE", Nothing) Then
                        TestoPulsanteBenvenuto = sobj.Item("TBWE").ToString
                    End If
                    If sobj.TryGetValue("TBWE2", Nothing) Then
                        TestoPulsanteBenvenuto2 = sobj.Item("TBWE2").ToString
                    End If
                    If sobj.TryGetValue("LBWE", Nothing) Then
                        LinkPulsanteBenvenuto = sobj.Item("LBWE").ToString
                    End If
                    If sobj.TryGetValue("ABWE", Nothing) Then
                        ' The stored number is converted with CInt and assigned to the enum field,
                        ' so any integer is accepted, including one outside the defined actions.
                        AzionePulsanteBenvenuto = CInt(sobj.Item("ABWE").ToString)
                    End If
                    If sobj.TryGetValue("ABWE2", Nothing) Then
                        AzionePulsanteBenvenuto2 = CInt(sobj.Item("ABWE2").ToString)
                    End If
                    If sobj.TryGetValue("PBWE", Nothing) Then
                        ParametroPulsanteBenvenuto = sobj.Item("PBWE").ToString
                    End If
                    If sobj.TryGetValue("PBWE2", Nothing) Then
                        ParametroPulsanteBenvenuto2 = sobj.Item("PBWE2").ToString
                    End If
                    If sobj.TryGetValue("CSWE", Nothing) Then
                        ColoreSfondoBenvenuto = MMain.NT.COLORE(sobj.Item("CSWE"))
                    End If
                    If sobj.TryGetValue("TCWE", Nothing) Then
                        ColoreTitoloBenvenuto = MMain.NT.COLORE(sobj.Item("TCWE"))
                    End If
                    If sobj.TryGetValue("DCWE", Nothing) Then
                        ColoreDescrizioneBenvenuto = MMain.NT.COLORE(sobj.Item("DCWE"))
                    End If
                    If sobj.TryGetValue("BCWE", Nothing) Then
                        ColorePulsanteBenvenuto = MMain.NT.COLORE(sobj.Item("BCWE"))
                    End If
                    If sobj.TryGetValue("BCWE2", Nothing) Then
                        ColorePulsanteBenvenuto2 = MMain.NT.COLORE(sobj.Item("BCWE2"))
                    End If
                    If sobj.TryGetValue("BFCWE", Nothing) Then
                        ColoreTestoPulsanteBenvenuto = MMain.NT.COLORE(sobj.Item("BFCWE"))
                    End If
                    If sobj.TryGetValue("BFCWE2", Nothing) Then
                        ColoreTestoPulsanteBenvenuto2 = MMain.NT.COLORE(sobj.Item("BFCWE2"))
                    End If
                    If sobj.TryGetValue("IMWE", Nothing) Then
                        IndiceImmagineBenvenuto = sobj.Item("IMWE").ToObject(Of Integer)
                    End If
                    If sobj.TryGetValue("WELCOME", Nothing) Then
                        VediBenvenuto = MMain.NT.CONVBO(CInt(sobj.Item("WELCOME")))
                    End If
                    If sobj.TryGetValue("TCLOUD", Nothing) Then
                        TaglioCloud = sobj.Item("TCLOUD").ToString
                    End If
                    If sobj.TryGetValue("DCLOUD", Nothing) Then
                        DemoCloud = MMain.NT.CONVBO(CInt(sobj.Item("DCLOUD")))
                    End If
                    If sobj.TryGetValue("CSCAD", Nothing) Then
                        ScadenzaTid = sobj.Item("CSCAD").ToObject(Of Double)
                    End If
                    If sobj.TryGetValue("CSDB", Nothing) Then
                        ColoreSfondoFasciaDB = MMain.NT.COLORE(sobj.Item("CSDB"))
                    End If
                    If sobj.TryGetValue("CTDB", Nothing) Then
                        ColoreTestoFasciaDB = MMain.NT.COLORE(sobj.Item("CTDB"))
                    End If
                    If sobj.TryGetValue("PRUSER", Nothing) Then
                        Prezzo_Per_Utenti = MMain.NT.CONVBO(CInt(sobj.Item("PRUSER")))
                    End If
                    If sobj.TryGetValue("QTUSER", Nothing) Then
                        ' Assigned through an implicit conversion from the JSON token; a
                        ' non-numeric value throws and ends the read with E314.
                        Quota_Utenti = sobj.Item("QTUSER")
                    End If
                    If sobj.TryGetValue("COLCU", Nothing) Then
                        ColoriCustom = sobj.Item("COLCU").ToObject(Of Integer())
                        If IsNothing(ColoriCustom) Then
                            ReDim ColoriCustom(0)
                        End If
                    End If
                    ' Applied after TCLOUD was read, so a non-cloud system never keeps a stored
                    ' cut value.
                    If Cloud = False Then
                        TaglioCloud = ""
                    End If
                    ' Cleared even when KEY is absent, so keys from a previous system never carry
                    ' over.
                    PortaChiavi.Clear()
                    If sobj.TryGetValue("KEY", Nothing) Then
                        PortaChiavi = New JArray
                        Dim arr As JArray = JsonConvert.DeserializeObject(Of JArray)(MMain.NT.DECRIPTA(sobj.Item("KEY").ToString, ""))
                        If IsNothing(arr) = False Then
                            For Each tkn As JValue In arr
                                Dim jrec As New JObject
                                Dim templ() As String
                                ' The JValue is converted implicitly to its text before splitting;
                                ' a key without "|" makes templ(1) throw and ends the read with
                                ' E314.
                                templ = Split(tkn, "|")
                                jrec.Add("PC", Trim(templ(0)))
                                jrec.Add("CH", Trim(templ(1)))
                                PortaChiavi.Add(jrec)
                            Next
                        End If
                    End If

                    MMain.NT.ControllaChiavi(Me)
                End If
            End If
            dt.Dispose()
            dt = Nothing
        Catch ex As Exception
            errore.CodiceErrore = "E314"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the first lo_settings row, decoded with NT.DECRIPTA, into a dictionary. TID and TIDS
    ''' are required, and a missing one throws KeyNotFoundException, reported as E148; the other
    ''' keys are optional and keep the current field value when absent. Newtonsoft returns nested
    ''' objects as JObject inside a Dictionary(Of String, Object), which is what lets PANADD and
    ''' FIRSTTIME be assigned to JObject fields. It then reloads the current user's grid layouts.
    ''' </summary>
    Public Function LeggiSettaggi(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim dt As DataTable = Tabella("SELECT * FROM lo_settings")
            ' With no local settings only the two TIDs are reset; the early return also skips
            ' loading the grid layouts, so FormeGriglie keeps its previous content.
            If dt.Rows.Count = 0 Then
                TID = 0
                TIDServer = 0
                Return True
            End If
            Dim datiSettaggi As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(MMain.NT.DECRIPTA(dt.Rows(0).Item("param"), ""))
            TID = datiSettaggi("TID")
            TIDServer = datiSettaggi("TIDS")
            If datiSettaggi.ContainsKey("TIDPC") Then
                TIDPC = datiSettaggi("TIDPC")
            End If
            If datiSettaggi.ContainsKey("ECLOUD") Then
                RielaboraDatiCloud = datiSettaggi("ECLOUD")
            End If
            If datiSettaggi.ContainsKey("SYNCSAVE") Then
                SincronizzaSuSalva = datiSettaggi("SYNCSAVE")
            End If
            If datiSettaggi.ContainsKey("PANADD") Then
                PannelliEsterni = datiSettaggi("PANADD")
            End If
            If datiSettaggi.ContainsKey("FIRSTTIME") Then
                PrimeVolte = datiSettaggi("FIRSTTIME")
            End If
            If datiSettaggi.ContainsKey("SAVEFILE") Then
                SalvaFileInDB = datiSettaggi("SAVEFILE")
            End If
            If datiSettaggi.ContainsKey("PATHSAVEFILE") Then
                PercorsoSalvataggioFile = datiSettaggi("PATHSAVEFILE")
            End If
            If datiSettaggi.ContainsKey("DOWNLOADFILE") Then
                ScaricaFileSubito = datiSettaggi("DOWNLOADFILE")
            End If

            ' Layouts are read for IDUtente only, so this must run after the user fields are set,
            ' as ProcedureInizio ensures.
            FormeGriglie.Clear()
            'Parametri griglia utente
            Dim dttemp As DataTable = Tabella("SELECT gguid,tablename,[param] FROM so_gridusers WHERE id=" & IDUtente & " AND eli=0")
            For Each drtemp As DataRow In dttemp.Rows
                Dim jgrid As JArray = JsonConvert.DeserializeObject(Of JArray)(drtemp.Item("param"))
                'AUTH005 Aggiungo il campo SO se non è presente con valore 0
                For Each jo As JObject In jgrid
                    If jo.TryGetValue("SO", Nothing) = False Then
                        jo.Add("SO", 0)
                    End If
                Next
                ' A repeated tablename and gguid pair would make Add throw and end the whole read
                ' with E148.
                FormeGriglie.Add(drtemp.Item("tablename") & "|" & drtemp.Item("gguid"), jgrid)
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E148"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns one entry per field of type 2, 28 or 30, so a table with two such fields appears
    ''' twice, with names in their stored case.
    ''' </summary>
    Public Function ElencoTabelleConFileImmagini() As List(Of String)
        Dim listafile As New List(Of String)
        Dim dttemp As DataTable = Tabella("SELECT tablename,fieldtype FROM so_fields WHERE (fieldtype = 2 or fieldtype =28 or fieldtype =30) and eli=0")
        For Each drtemp As DataRow In dttemp.Rows
            If drtemp.RowState <> DataRowState.Deleted Then
                listafile.Add(drtemp.Item("tablename"))
            End If
        Next
        Return listafile
    End Function
    ''' <summary>
    ''' Each entry is a two-item array {fieldname, fieldtype} for the fields of types 2, 28 and 30
    ''' in the given table.
    ''' </summary>
    Public Function ElencoCampiFileImmaginiTabella(ByVal NomeTabella As String) As List(Of Object())
        Dim listafile As New List(Of Object())
        Dim dttemp As DataTable = Tabella("SELECT tablename,fieldname,fieldtype FROM so_fields WHERE (fieldtype = 2 or fieldtype =28 or fieldtype = 30) and eli=0 and tablename='" & MMain.NT.CONVAP(NomeTabella) & "'")
        For Each drtemp As DataRow In dttemp.Rows
            If drtemp.RowState <> DataRowState.Deleted Then
                listafile.Add({drtemp.Item("fieldname"), drtemp.Item("fieldtype")})
            End If
        Next
        Return listafile
    End Function
    ''' <summary>
    ''' Same selection as ElencoTabelleConFileImmagini, but lower-cased; duplicates are kept here
    ''' too.
    ''' </summary>
    Public Function ElencoTabelleFileImmagini() As List(Of String)
        Dim listafile As New List(Of String)
        Dim dttemp As DataTable = Tabella("SELECT tablename FROM so_fields WHERE (fieldtype = 2 or fieldtype =28 or fieldtype =30) and eli=0")
        For Each drtemp As DataRow In dttemp.Rows
            If drtemp.RowState <> DataRowState.Deleted Then
                listafile.Add(LCase(drtemp.Item("tablename")))
            End If
        Next
        Return listafile
    End Function
    ''' <summary>
    ''' Keyed by lower-case "table|field"; the same pair appearing twice makes Add throw, and with
    ''' no Try here the exception reaches the caller.
    ''' </summary>
    Public Function ElencoCampiFileImmagini() As Dictionary(Of String, CDati.TipoCampo)
        Dim listafile As New Dictionary(Of String, CDati.TipoCampo)
        Dim dttemp As DataTable = Tabella("SELECT tablename,fieldname,fieldtype FROM so_fields WHERE (fieldtype = 2 or fieldtype =28 or fieldtype =30) and eli=0")
        For Each drtemp As DataRow In dttemp.Rows
            If drtemp.RowState <> DataRowState.Deleted Then
                listafile.Add(LCase(drtemp.Item("tablename") & "|" & drtemp.Item("fieldname")), drtemp.Item("fieldtype"))
            End If
        Next
        Return listafile
    End Function
    ''' <summary>
    ''' Maps each gguid of the named table to its tid. The name is concatenated into the query as
    ''' given. A failed query yields an empty dictionary through Tabella, and a repeated gguid
    ''' throws inside the Try, so the map built up to that row is returned.
    ''' </summary>
    Public Function ElencoGGUID(ByVal NomeTabella As String) As Dictionary(Of String, Double)
        Dim dic As New Dictionary(Of String, Double)
        Try
            Dim dt As DataTable = Tabella("SELECT gguid,tid FROM " & NomeTabella)

            For Each drtemp As DataRow In dt.Rows
                If drtemp.RowState <> DataRowState.Deleted Then
                    dic.Add(drtemp.Item("gguid"), drtemp.Item("tid"))
                End If
            Next
        Catch ex As Exception

        End Try
        Return dic
    End Function
    ''' <summary>
    ''' Returns only fields that exist both in the physical schema and in so_fields. List.Contains
    ''' is case-sensitive, so a so_fields name "Nome" does not match a column "nome". When a field
    ''' has several active rows, the first one in fieldname order wins.
    ''' </summary>
    Public Function ElencoTipoCampi(ByVal NomeTabella As String) As Dictionary(Of String, CDati.TipoCampo)
        Dim lf As List(Of String) = ElencoCampi(NomeTabella)
        Dim ll As New Dictionary(Of String, CDati.TipoCampo)
        Dim dttemp As DataTable = Tabella("SELECT fieldname,fieldtype FROM so_fields WHERE tablename='" & MMain.NT.CONVAP(NomeTabella) & "' AND eli=0 ORDER BY fieldname")
        For Each drtemp As DataRow In dttemp.Rows
            If drtemp.RowState <> DataRowState.Deleted Then
                If lf.Contains(drtemp.Item("fieldname")) And ll.ContainsKey(drtemp.Item("fieldname")) = False Then
                    ll.Add(drtemp.Item("fieldname"), drtemp.Item("fieldtype"))
                End If
            End If
        Next
        Return ll
    End Function
    ''' <summary>
    ''' Reads the OleDb column schema for one table and keeps the columns whose DATA_TYPE code,
    ''' compared as text, equals "130".
    ''' </summary>
    Public Function ElencoCampiTesto(ByVal NomeTabella As String) As List(Of String)
        Dim ll As New List(Of String)
        Dim dt As DataTable = CN.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NomeTabella, Nothing})
        For i As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(i).Item("DATA_TYPE").ToString = "130" Then
                ll.Add(dt.Rows(i).Item("COLUMN_NAME").ToString)
            End If
        Next
        Return ll
    End Function
    ''' <summary>
    ''' Same schema scan, keeping columns whose DATA_TYPE code is "3" or "5".
    ''' </summary>
    Public Function ElencoCampiNumerici(ByVal NomeTabella As String) As List(Of String)
        Dim ll As New List(Of String)
        Dim dt As DataTable = CN.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NomeTabella, Nothing})
        For i As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(i).Item("DATA_TYPE").ToString = "3" Or dt.Rows(i).Item("DATA_TYPE").ToString = "5" Then
                ll.Add(dt.Rows(i).Item("COLUMN_NAME").ToString)
            End If
        Next
        Return ll
    End Function
    ''' <summary>
    ''' Column names as the schema reports them, in schema order, with no so_fields check.
    ''' </summary>
    Public Function ElencoCampi(ByVal NomeTabella As String) As List(Of String)
        Dim ll As New List(Of String)
        Dim dt As DataTable = CN.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NomeTabella, Nothing})
        For i As Integer = 0 To dt.Rows.Count - 1
            ll.Add(dt.Rows(i).Item("COLUMN_NAME").ToString)
        Next
        Return ll
    End Function
    ''' <summary>
    ''' Lower-cases the whole "table|column" text; the overload below keeps the column's case and
    ''' takes the table names already lower-cased by ElencoTabelle.
    ''' </summary>
    Public Function ElencoCampiEffettivi(ByVal NomeTabella As String) As List(Of String)
        Dim ll As New List(Of String)
        Dim dt As DataTable = CN.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NomeTabella, Nothing})
        For i As Integer = 0 To dt.Rows.Count - 1
            ll.Add(LCase(NomeTabella & "|" & dt.Rows(i).Item("COLUMN_NAME").ToString))
        Next
        Return ll
    End Function
    Public Function ElencoCampiEffettivi() As List(Of String)
        Dim dicl As Dictionary(Of String, Double) = ElencoTabelle()
        Dim tl As New List(Of String)(dicl.Keys)
        Dim ll As New List(Of String)
        For Each nt As String In tl
            Dim dt As DataTable = CN.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, nt, Nothing})
            For i As Integer = 0 To dt.Rows.Count - 1
                ll.Add(nt & "|" & dt.Rows(i).Item("COLUMN_NAME").ToString)
            Next
        Next

        Return ll
    End Function
    ''' <summary>
    ''' Each entry is a three-item array {gguid, schemename, displayable} for the active schemes of
    ''' one table.
    ''' </summary>
    Public Function ElencoSchemi(ByVal NomeTabella As String) As List(Of Object())
        Dim ll As New List(Of Object())
        Dim dt As DataTable = Tabella("SELECT * FROM so_schemes WHERE eli=0 AND tablename='" & MMain.NT.CONVAP(NomeTabella) & "'")
        For Each drtemp As DataRow In dt.Rows
            If drtemp.RowState <> DataRowState.Deleted Then
                ll.Add({drtemp.Item("gguid"), drtemp.Item("schemename"), drtemp.Item("displayable")})
            End If
        Next
        dt.Dispose()
        Return ll
    End Function
    ''' <summary>
    ''' Maps lower-case "table|field" to the tid of its so_fields row, deleted rows included since
    ''' the query has no eli filter, and then adds physical columns missing from so_fields with tid
    ''' 0. A physical column "Note" of "clienti" without a so_fields row becomes "clienti|note" with
    ''' 0. Any exception makes it return Nothing.
    ''' </summary>
    Public Function ElencoTabelleCampi(ByVal NomeTabella As String) As Dictionary(Of String, Double)
        Try
            Dim lf As New List(Of String)
            Dim ll As New Dictionary(Of String, Double)
            Dim dt As DataTable = CN.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NomeTabella, Nothing})
            For i As Integer = 0 To dt.Rows.Count - 1
                lf.Add(LCase(NomeTabella & "|" & dt.Rows(i).Item("COLUMN_NAME").ToString))
            Next
            Dim dttemp As DataTable = Tabella("SELECT tablename,tid,fieldname FROM so_fields WHERE tablename='" & MMain.NT.CONVAP(NomeTabella) & "'")
            For Each drtemp As DataRow In dttemp.Rows
                If drtemp.RowState <> DataRowState.Deleted Then
                    If ll.ContainsKey(LCase(drtemp.Item("tablename") & "|" & drtemp.Item("fieldname"))) = False Then
                        ll.Add(LCase(drtemp.Item("tablename") & "|" & drtemp.Item("fieldname")), drtemp.Item("tid"))
                    End If
                End If
            Next
            For Each cs As String In lf
                If ll.ContainsKey(cs) = False Then
                    ll.Add(cs, 0)
                End If
            Next
            Return ll
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Merges the per-table maps, keeping the first value for a repeated key. If any table yields
    ''' Nothing, reading its Keys throws, and the whole call returns Nothing.
    ''' </summary>
    Public Function ElencoTabelleCampi(ByVal NomiTabelle As List(Of String)) As Dictionary(Of String, Double)
        Try
            Dim ll As New Dictionary(Of String, Double)
            For Each s As String In NomiTabelle
                Dim eltemp As Dictionary(Of String, Double) = ElencoTabelleCampi(s)
                Dim ltlocal As New List(Of String)(eltemp.Keys)
                For Each sus As String In ltlocal
                    If ll.ContainsKey(sus) = False Then
                        ll.Add(sus, eltemp.Item(sus))
                    End If
                Next
            Next
            Return ll
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    Public Function ElencoTabelleCampi() As Dictionary(Of String, Double)
        Dim dicl As Dictionary(Of String, Double) = ElencoTabelle()
        Dim TL As New List(Of String)(dicl.Keys)
        Return ElencoTabelleCampi(TL)
    End Function
    ''' <summary>
    ''' Lists the schema's user tables, skipping names that start with "~", lower-cases them and
    ''' keeps only those also present in so_tables, mapped to their tid. For example, a schema table
    ''' "Clienti" with a so_tables row "clienti" gives "clienti"; a table with no so_tables row is
    ''' left out.
    ''' </summary>
    Public Function ElencoTabelle() As Dictionary(Of String, Double)
        Dim TL As New List(Of String)
        Dim dt As DataTable = CN.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        Dim dttemp As DataTable
        Dim dic As Dictionary(Of String, Double)
        For i As Integer = 0 To dt.Rows.Count - 1
            If Mid(dt.Rows(i).Item("TABLE_NAME").ToString, 1, 1) = "~" Then
            Else
                TL.Add(LCase(dt.Rows(i).Item("TABLE_NAME").ToString))
            End If
        Next
        dttemp = Tabella("SELECT tablename,tid FROM so_tables ORDER BY tablename")
        dic = New Dictionary(Of String, Double)
        For Each drtemp As DataRow In dttemp.Rows
            If drtemp.RowState <> DataRowState.Deleted Then
                If TL.Contains(LCase(drtemp.Item("tablename"))) And dic.ContainsKey(LCase(drtemp.Item("tablename"))) = False Then
                    dic.Add(LCase(drtemp.Item("tablename")), drtemp.Item("tid"))
                End If
            End If
        Next
        Return dic
    End Function
    Public Function SalvaFile(ByVal StringaSQL As String, ByVal Tipo As CDati.CTEMPFile.TipoFile, ByVal File As Object, ByVal gguidrif As String, ByVal salvadb As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If salvadb Then
                If Tipo = CDati.CTEMPFile.TipoFile.Immagine Then
                    If TipoDB = CDati.TipoDataBase.SQLServer Then
                        StringaSQL = Replace(StringaSQL, "@f", "?")
                    End If
                    Dim dbcommand As New OleDb.OleDbCommand(StringaSQL, CN)
                    Dim b() As Byte
                    If TypeOf File Is Byte() Then
                        b = File
                    Else
                        Dim ms As New System.IO.MemoryStream
                        Dim im As Image
                        im = File
                        im.Save(ms, MMain.NT.TipoImmagine(im))
                        b = ms.ToArray
                    End If
                    Dim ft As New OleDb.OleDbParameter("@f", SqlDbType.Image)
                    ft.Value = b
                    dbcommand.Parameters.Add(ft)
                    dbcommand.ExecuteNonQuery()
                Else
                    If TipoDB = CDati.TipoDataBase.SQLServer Then
                        StringaSQL = Replace(StringaSQL, "@f", "?")
                    End If
                    Dim dbcommand As New OleDb.OleDbCommand(StringaSQL, CN)
                    Dim ft As New OleDb.OleDbParameter("@f", SqlDbType.Image)
                    ft.Value = File
                    dbcommand.Parameters.Add(ft)
                    dbcommand.ExecuteNonQuery()
                End If
            Else
                'Controllo che sia impostato il percorso e che esista il percorso impostato
                If PercorsoSalvataggioFile = "" Then
                    errore.CodiceErrore = "E152PP"
                    errore.MessaggioErrore = MMain.NT.TR("NOPATHFILE")
                    Return False
                End If
                If Directory.Exists(PercorsoSalvataggioFile) = False Then
                    errore.CodiceErrore = "E152PP"
                    errore.MessaggioErrore = MMain.NT.TR("NOPATHFILE")
                    Return False
                End If
                'Converto il file in binario
                Dim b() As Byte
                If Tipo = CDati.CTEMPFile.TipoFile.Immagine Then
                    Dim ms As New System.IO.MemoryStream
                    Dim im As Image
                    im = File
                    im.Save(ms, MMain.NT.TipoImmagine(im))
                    b = ms.ToArray
                Else
                    ' For non-image types the value must already be a byte array; anything else
                    ' fails the assignment and is reported as E152X.
                    b = File
                End If
                'Cancello eventuali file precedenti
                Try
                    If System.IO.File.Exists(PercorsoSalvataggioFile & "\" & gguidrif & ".filenios4") Then
                        System.IO.File.Delete(PercorsoSalvataggioFile & "\" & gguidrif & ".filenios4")
                    End If
                Catch ex As Exception
                End Try
                'Salvo il file
                Using zip As ZipFile = New ZipFile()
                    zip.Password = "dif33"
                    zip.AddEntry(gguidrif, b)
                    zip.Save(PercorsoSalvataggioFile & "\" & gguidrif & ".filenios4")
                End Using
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E152X"
            errore.MessaggioErrore = ex.Message & " (" & StringaSQL & ")"
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Runs a statement on CN without opening it: an empty text, a missing connection and a
    ''' connection that is not open give E149, E150 and E151, and execution errors give E152, each
    ''' followed by "-" and SottoCodice, as in "E152-193". Callers that may have a closed connection
    ''' open it first, as the settings methods do. After a successful run MMain.DB.DASINCRONIZZARE
    ''' is set unless BloccaSinc is True.
    ''' </summary>
    Public Function EseguiSQL(ByVal StringaSQL As String, ByRef errore As CPocketSell.CErrore, ByVal SottoCodice As String, Optional ByVal BloccaSinc As Boolean = False) As Boolean
        errore.Reset()
        If StringaSQL = "" Then
            errore.CodiceErrore = "E149-" & SottoCodice
            errore.MessaggioErrore = MMain.NT.TR("")
            Return False
        End If
        If IsNothing(CN) Then
            errore.CodiceErrore = "E150-" & SottoCodice
            errore.MessaggioErrore = MMain.NT.TR("CONNECTIONCLOSED")
            Return False
        End If
        If CN.State <> ConnectionState.Open Then
            errore.CodiceErrore = "E151-" & SottoCodice
            errore.MessaggioErrore = MMain.NT.TR("CONNECTIONCLOSED")
            Return False
        End If
        ' On SQL Server, type keywords that follow a space are rewritten across the whole text,
        ' quoted values included: "ALTER TABLE t ADD note MEMO" becomes "ALTER TABLE t ADD note
        ' NVARCHAR(MAX)".
        If TipoDB = CDati.TipoDataBase.SQLServer Then
            StringaSQL = Replace(StringaSQL, " DOUBLE", " FLOAT")
            StringaSQL = Replace(StringaSQL, " SINGLE", " FLOAT")
            StringaSQL = Replace(StringaSQL, " MEMO", " NVARCHAR(MAX)")
            StringaSQL = Replace(StringaSQL, " TEXT", " NVARCHAR(MAX)")
            StringaSQL = Replace(StringaSQL, " OLEOBJECT", " VARBINARY(MAX)")
        End If

        Try
            Dim dbcommand As OleDb.OleDbCommand = CN.CreateCommand
            dbcommand.CommandText = StringaSQL
            Dim nrecord As Integer = dbcommand.ExecuteNonQuery()
            ' The flag is raised only after ExecuteNonQuery succeeded, including a statement that
            ' affected no rows; the row count itself is not used.
            If BloccaSinc = False Then
                MMain.DB.DASINCRONIZZARE = True
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E152-" & SottoCodice
            errore.MessaggioErrore = ex.Message & " (" & StringaSQL & ")"
            Return False
        End Try
        Return True
    End Function
End Class
