' Makes sure a system's database exists and holds the common schema the program relies on. A
' system with no connection string gets a new Access (Jet OLE DB) file, copied from a template
' when missing, and Sistema.CN is opened on it. The so_, lo_ and info tables are then created or
' extended, gated by two flags. ControllaAnche turns on the long pass, and is set by a new
' database, a schema change made here, a missing or different stored version, or ForzaControllo.
' CtrlDB skips the so_dbversion block for a new cloud database. Each step returns False at the
' first failure, leaving the cause in errore, and ControllaDataBaseSpecifico runs last.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.IO
Imports Newtonsoft.Json

Partial Friend Class CDati
    ''' <summary>
    ''' Sistema is changed in place: NomeFile, StringaDataBase, TipoDB, PercorsoDataBase and CN may
    ''' all be set here. NomeUtente becomes the ut value of inserted rows and the name of the first
    ''' local user. PasswordUtente is that user's password, converted first when PasswordInChiaro is
    ''' True. ForzaControllo runs the full pass even when the stored version matches. Returns True
    ''' only when every step succeeds; any False return leaves a code in errore.
    ''' </summary>
    Public Function CreaDataBaseBase(ByRef Sistema As CSistema, NomeUtente As String, PasswordUtente As String, PasswordInChiaro As Boolean, ByRef errore As CPocketSell.CErrore, Optional ForzaControllo As Boolean = False) As Boolean
        errore.Reset()

        ' With no system name nothing else can be derived, so the call fails with E020 before any
        ' file or connection is touched.
        If Sistema.NomeSistema = "" Then
            errore.CodiceErrore = "E020"
            errore.MessaggioErrore = NT.TR("NONAMEDATABASE")
            Return False
        End If

        Try
            ' NuovoDB records that the connection string was built in this call, which later lets
            ' a new cloud database skip the so_dbversion block. ControllaAnche is the switch for
            ' the long schema pass below.
            Dim NuovoDB As Boolean = False
            Dim ControllaAnche As Boolean = False
            ' An empty connection string means the system has never had a database, so a new
            ' Access file path is set up and the full pass is forced.
            If Sistema.StringaDataBase = "" Then
                ControllaAnche = True
                NuovoDB = True
                ' NomeFile comes from the system name, and the .mdb file name is built from it:
                ' with NomeFile "shop" the data source ends in "Data\shop.mdb" under
                ' NT.PercorsoProgramma.
                Sistema.NomeFile = NT.CreaNomeSistema(Sistema.NomeSistema)
                If DebugMode = False Then
                    Sistema.StringaDataBase = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + NT.PercorsoProgramma + "Data\" + Sistema.NomeFile + ".mdb;Persist Security Info=False;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER"
                Else
                    If InStr(NT.PercorsoProgramma, "**VOLUME**") > 0 Then
                        Sistema.StringaDataBase = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Replace(NT.PercorsoProgramma, NT.VolumeProgramma, "**VOLUME**") + "Data\" + Sistema.NomeFile + ".mdb;Persist Security Info=False;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER"
                    Else
                        Sistema.StringaDataBase = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + NT.PercorsoProgramma + "Data\" + Sistema.NomeFile + ".mdb;Persist Security Info=False;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER"
                    End If
                End If
                ' Both values set here feed the existence check just below: TipoDB must be Access
                ' and PercorsoDataBase must name the file.
                Sistema.TipoDB = TipoDataBase.Access
                ' PercorsoDataBase is taken from the connection string just built, so the path and
                ' the string stay in step.
                Sistema.PercorsoDataBase = NT.EstraiPercorsoDBAcces(Sistema.StringaDataBase)
            End If

            ' A missing Access file is made by copying Data\DUMMY.mdb from the program folder.
            ' This also happens for an existing system whose file has gone. A failing copy, for
            ' example to a folder that does not exist, throws and ends in the E0212 catch.
            If File.Exists(Sistema.PercorsoDataBase) = False And Sistema.TipoDB = TipoDataBase.Access Then
                File.Copy(NT.PercorsoProgramma + "Data\DUMMY.mdb", Sistema.PercorsoDataBase)
            End If

            ' An open connection is reused as it stands. A closed or absent one is replaced by a
            ' new OleDbConnection, so the object made on this line is thrown away whenever it is
            ' not open.
            If IsNothing(Sistema.CN) Then Sistema.CN = New OleDbConnection
            If Sistema.CN.State <> ConnectionState.Open Then
                Sistema.CN = New OleDbConnection
                ' The **VOLUME** marker is replaced with NT.VolumeProgramma only in the string
                ' handed to the connection; Sistema.StringaDataBase keeps the marker.
                Sistema.CN.ConnectionString = Replace(Sistema.StringaDataBase, "**VOLUME**", NT.VolumeProgramma)
                Sistema.CN.Open()
            End If

            ' Comando is reused for every SQL statement that follows and is overwritten before
            ' each use.
            Dim Comando As String = ""

            'Controllo Esistenze Tabelle
            If EsisteTabella("so_tables", Sistema) = False Then
                ' so_tables, so_fields and so_users are built with raw Jet DDL rather than
                ' CreaTabella. Each has a gguid primary key plus tid, eli, arc and ut. Square
                ' brackets quote column names such as param, username and admin so Jet does not
                ' read them as keywords. Each call to EseguiSQL passes its own code string, "90"
                ' to "109", so the failing statement can be told apart.
                Comando = "CREATE TABLE so_tables (gguid VARCHAR(40) Not NULL Default '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,eli INTEGER NOT NULL DEFAULT 0,arc INTEGER NOT NULL DEFAULT 0,ut VARCHAR(255) NOT NULL DEFAULT '' , displayable DOUBLE NOT NULL DEFAULT 0,eliminable DOUBLE NOT NULL DEFAULT 0,editable DOUBLE NOT NULL DEFAULT 0 , tablename TEXT NOT NULL DEFAULT '',syncyes DOUBLE NOT NULL DEFAULT 0,syncsel DOUBLE NOT NULL DEFAULT 0,[param] TEXT NOT NULL DEFAULT '',expressions TEXT NOT NULL DEFAULT '',tablelabel TEXT NOT NULL DEFAULT '',newlabel TEXT NOT NULL DEFAULT '', ind INTEGER NOT NULL DEFAULT 0,lgroup TEXT NOT NULL DEFAULT '')"
                If Sistema.EseguiSQL(Comando, errore, "90", False) = False Then
                    Return False
                End If
                ' The gguid index is only built together with a newly created table, so an
                ' existing table without it is left as it is.
                If CreaIndice(Sistema, "nindex_so_tables", "so_tables", "gguid", errore) = False Then Return False
            End If
            If EsisteTabella("so_fields", Sistema) = False Then
                ' so_fields is keyed by gguid but is later read by tablename and fieldname, as in
                ' the UPDATE statements for so_counters further down.
                Comando = "CREATE TABLE so_fields(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,eli INTEGER NOT NULL DEFAULT 0,arc INTEGER NOT NULL DEFAULT 0,ut VARCHAR(255) NOT NULL DEFAULT '' , displayable DOUBLE NOT NULL DEFAULT 0,eliminable DOUBLE NOT NULL DEFAULT 0,editable DOUBLE NOT NULL DEFAULT 0 , tablename TEXT NOT NULL DEFAULT '', fieldname TEXT NOT NULL DEFAULT '', fieldlabel TEXT NOT NULL DEFAULT '', fieldtype INTEGER NOT NULL DEFAULT 0, viewcolumn INTEGER NOT NULL DEFAULT 0, columnwidth DOUBLE NOT NULL DEFAULT 0, obligatory INTEGER NOT NULL DEFAULT 0, [param] TEXT NOT NULL DEFAULT '', ofsystem INTEGER NOT NULL DEFAULT 0, expression TEXT NOT NULL DEFAULT '', style TEXT NOT NULL DEFAULT '', panel TEXT NOT NULL DEFAULT '', panelindex INTEGER NOT NULL DEFAULT 0, fieldlabel2 TEXT NOT NULL DEFAULT '', ind INTEGER NOT NULL DEFAULT 0, columnindex INTEGER NOT NULL DEFAULT 0)"
                If Sistema.EseguiSQL(Comando, errore, "91", False) = False Then
                    Return False
                End If
                If CreaIndice(Sistema, "nindex_so_fields", "so_fields", "gguid", errore) = False Then Return False
            End If
            If EsisteTabella("so_users", Sistema) = False Then
                Comando = "CREATE TABLE so_users(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,eli INTEGER NOT NULL DEFAULT 0,arc INTEGER NOT NULL DEFAULT 0,ut VARCHAR(255) NOT NULL DEFAULT '' , [username] TEXT NOT NULL DEFAULT '', [password_hash] TEXT NOT NULL DEFAULT '', [param] TEXT NOT NULL DEFAULT '', categories DOUBLE NOT NULL DEFAULT 0,[admin] INTEGER NOT NULL DEFAULT 0,id INTEGER NOT NULL DEFAULT 0, ind INTEGER NOT NULL DEFAULT 0)"
                If Sistema.EseguiSQL(Comando, errore, "92", False) = False Then
                    Return False
                End If
                If CreaIndice(Sistema, "nindex_so_users", "so_users", "gguid", errore) = False Then Return False
            End If
            ' lgroup is already part of the CREATE TABLE above, so this branch only fires for an
            ' older so_tables that lacks the column. The UPDATE that follows gives every existing
            ' row the empty string, and ControllaAnche is then raised so the rest of the schema is
            ' rechecked too.
            If EsisteCampo("so_tables", "lgroup", Sistema) = False Then
                Comando = "ALTER TABLE so_tables ADD lgroup TEXT NOT NULL DEFAULT ''"
                If Sistema.EseguiSQL(Comando, errore, "93", False) = False Then
                    Return False
                End If
                Comando = "UPDATE so_tables SET lgroup=''"
                If Sistema.EseguiSQL(Comando, errore, "94", False) = False Then
                    Return False
                End If
                ControllaAnche = True
            End If

            'SO_DASHBOARD

            If EsisteTabella("so_dashboard", Sistema) = False Then
                ' so_dashboard is built only when missing, and its two fields are added only then.
                ' An existing table is never rechecked here, but its creation does force the full
                ' pass.
                If CreaTabella("so_dashboard", Sistema, errore, True) = False Then Return False
                If SalvaCampo(New CCampo("username", "so_dashboard", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                If SalvaCampo(New CCampo("param", "so_dashboard", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                ControllaAnche = True
            End If

            'SO_SCRIPTSLUA

            If ForzaControllo Then ControllaAnche = True

            ' so_scriptslua gets its six fields only at creation. Neither ControllaAnche nor
            ' ForzaControllo causes them to be applied again to an existing table.
            If EsisteTabella("so_scriptslua", Sistema) = False Then
                If CreaTabella("so_scriptslua", Sistema, errore, True) = False Then Return False
                If SalvaCampo(New CCampo("scriptname", "so_scriptslua", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                If SalvaCampo(New CCampo("tablename", "so_scriptslua", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                If SalvaCampo(New CCampo("scriptbody", "so_scriptslua", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                If SalvaCampo(New CCampo("scriptenable", "so_scriptslua", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                If SalvaCampo(New CCampo("scriptclient", "so_scriptslua", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                ' scripttype is a plain integer, while scriptenable and scriptclient use the big
                ' integer type.
                If SalvaCampo(New CCampo("scripttype", "so_scriptslua", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False

            End If

            'SO_DBVERSION

            Dim CtrlDB As Boolean = True

            If NuovoDB = True And Sistema.Cloud = True Then
                CtrlDB = False
            End If

            ' ForzaControllo overrides the cloud skip, so a forced call always reaches the version
            ' check and the tables after it.
            If ForzaControllo = True Then CtrlDB = True
            If CtrlDB = True Then

                ' With no so_dbversion table, the table and its dbversion field are created and
                ' the full pass is forced. Unlike the other fields, this SalvaCampo call passes
                ' False as its fourth argument.
                If EsisteTabella("so_dbversion", Sistema) = False Then
                    If CreaTabella("so_dbversion", Sistema, errore, True) = False Then Return False
                    If SalvaCampo(New CCampo("dbversion", "so_dbversion", TipoCampo.Testo), Sistema, errore, False, False) = False Then Return False
                    ControllaAnche = True
                Else
                    Dim TDV As DataTable = Sistema.Tabella("SELECT dbversion FROM so_dbversion ORDER BY TID DESC")
                    If TDV.Rows.Count = 0 Then
                        ControllaAnche = True
                    Else
                        If TDV.Rows(0).Item("dbversion") <> My.Application.Info.Version.ToString Then
                            ControllaAnche = True
                        End If
                    End If
                    TDV = Nothing
                End If

                'SO_FORMS
                If ControllaAnche = True Then
                    ' From here on, each block creates its table only when it is missing. It then
                    ' calls SalvaCampo for every listed field on every full pass, not only when
                    ' the table is new.
                    If EsisteTabella("so_forms", Sistema) = False Then
                        If CreaTabella("so_forms", Sistema, errore, True) = False Then Return False
                    End If
                    ' displayable and clienttype are big integers here, as in so_reports. formtype
                    ' and formicon are plain integers, and barbutton is a Check field.
                    If SalvaCampo(New CCampo("displayable", "so_forms", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("clienttype", "so_forms", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("tablename", "so_forms", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("param", "so_forms", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("formlabel", "so_forms", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("formtype", "so_forms", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("formgroup", "so_forms", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("formicon", "so_forms", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("barbutton", "so_forms", TipoCampo.Check), Sistema, errore, True, False) = False Then Return False
                End If

                'SO_LISTS
                If ControllaAnche = True Then
                    If EsisteTabella("so_lists", Sistema) = False Then
                        If CreaTabella("so_lists", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_lists holds name and value pairs as two text fields.
                    If SalvaCampo(New CCampo("listname", "so_lists", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("listvalue", "so_lists", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                End If

                'SO_ALLOCATORS
                If ControllaAnche = True Then
                    If EsisteTabella("so_allocators", Sistema) = False Then
                        If CreaTabella("so_allocators", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_allocators follows the same two-text-field shape as so_lists.
                    If SalvaCampo(New CCampo("allocatorname", "so_allocators", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("allocatorvalue", "so_allocators", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                End If

                'SO_SO_SCRIPTS
                If ControllaAnche = True Then
                    If EsisteTabella("so_scripts", Sistema) = False Then
                        If CreaTabella("so_scripts", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_scripts mirrors so_scriptslua in its name, table and body fields, but
                    ' uses a plain integer for scriptenable and has no scriptclient. Unlike
                    ' so_scriptslua, its fields are reapplied on every full pass.
                    If SalvaCampo(New CCampo("scriptname", "so_scripts", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("tablename", "so_scripts", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("scriptbody", "so_scripts", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("scriptenable", "so_scripts", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("scripttype", "so_scripts", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False
                End If

                'SO_SO_CATEGORIES
                If ControllaAnche = True Then
                    If EsisteTabella("so_categories", Sistema) = False Then
                        If CreaTabella("so_categories", Sistema, errore, True) = False Then Return False
                    End If
                    If SalvaCampo(New CCampo("categoryname", "so_categories", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    ' bitwiseindex is a big integer, the same type as the categories column of
                    ' so_users.
                    If SalvaCampo(New CCampo("bitwiseindex", "so_categories", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                End If

                'SO_GRIDUSERS
                If ControllaAnche = True Then
                    If EsisteTabella("so_gridusers", Sistema) = False Then
                        If CreaTabella("so_gridusers", Sistema, errore, True) = False Then Return False
                    End If
                    ' This CCampo form takes type, table, field name and label in that order. The
                    ' calls above use the name, table and type form, which passes no label.
                    If SalvaCampo(New CCampo(TipoCampo.NumeroInteroBIG, "so_gridusers", "id", "id"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_gridusers", "tablename", "Nome Tabella"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_gridusers", "param", "parametri"), Sistema, errore, True, False) = False Then Return False

                End If

                'so_localusers
                If ControllaAnche = True Then

                    ' so_localusers is prepared before it is read: the SELECT below and the
                    ' password UPDATE after it both need the table to exist.
                    If crea_so_localusers(Sistema, errore) = False Then Return False

                    ' Only non-cloud systems get a first local user. One is inserted only when
                    ' so_localusers is completely empty, so later calls never add another.
                    If Sistema.Cloud = False Then
                        'Controllo Utente Amministratore
                        Dim TUS As DataTable = Sistema.Tabella("SELECT gguid FROM so_localusers")
                        If TUS.Rows.Count = 0 Then
                            ' The column list is built as "name," pieces, and Mid then drops the
                            ' last comma and closes the bracket. For example,
                            ' "...[admin],[categories]," becomes "...[admin],[categories])".
                            Comando = "INSERT INTO so_localusers("
                            Comando = Comando & "gguid,"
                            Comando = Comando & "tid,"
                            Comando = Comando & "eli,"
                            Comando = Comando & "arc,"
                            Comando = Comando & "ut,"
                            Comando = Comando & "uta,"
                            Comando = Comando & "exp,"
                            Comando = Comando & "gguidp,"
                            Comando = Comando & "ind,"
                            Comando = Comando & "[username],"
                            Comando = Comando & "optionsbase,"
                            Comando = Comando & "optionsadmin,"
                            Comando = Comando & "[param],"
                            Comando = Comando & "usermail,"
                            Comando = Comando & "color,"
                            Comando = Comando & "id,"
                            Comando = Comando & "tap,"
                            Comando = Comando & "dsp,"
                            Comando = Comando & "dsc,"
                            Comando = Comando & "dsq1,"
                            Comando = Comando & "dsq2,"
                            Comando = Comando & "utc,"
                            Comando = Comando & "tidc,"
                            Comando = Comando & "password_hash,"
                            Comando = Comando & "usercloud,"
                            Comando = Comando & "[admin],"
                            Comando = Comando & "[categories],"

                            Comando = Mid(Comando, 1, Len(Comando) - 1) + ")"
                            ' The values must line up one to one with the 27 columns above. Here
                            ' gguid is a new Guid, tid and tidc come from NT.NTID, and ut,
                            ' username and utc all carry NomeUtente.
                            Comando = Comando & " VALUES('" & Guid.NewGuid.ToString & "',"
                            Comando = Comando & NT.NTID & ","
                            Comando = Comando & "0,"
                            Comando = Comando & "0,"
                            ' Each single quote in the name is doubled so it stays inside the SQL
                            ' literal: O'Neil is written as 'O''Neil'.
                            Comando = Comando & "'" & Replace(NomeUtente, "'", "''") & "',"
                            Comando = Comando & "'',"
                            Comando = Comando & "'',"
                            Comando = Comando & "'',"
                            Comando = Comando & "0,"
                            Comando = Comando & "'" & Replace(NomeUtente, "'", "''") & "',"
                            ' optionsbase and optionsadmin are both 1, param starts as the empty
                            ' JSON object '{}', and color is -1.
                            Comando = Comando & "1,"
                            Comando = Comando & "1,"
                            Comando = Comando & "'{}',"
                            Comando = Comando & "'',"
                            Comando = Comando & "-1,"
                            ' id takes Settaggi.IdAccount when settings are loaded on the system,
                            ' and 0 otherwise.
                            If IsNothing(Sistema.Settaggi) = False Then
                                Comando = Comando & Sistema.Settaggi.IdAccount & ","
                            Else
                                Comando = Comando & "0,"
                            End If
                            Comando = Comando & "'',"
                            Comando = Comando & "'',"
                            Comando = Comando & "'',"
                            Comando = Comando & "0,"
                            Comando = Comando & "0,"
                            Comando = Comando & "'" & Replace(NomeUtente, "'", "''") & "',"
                            Comando = Comando & NT.NTID & ","

                            ' With PasswordInChiaro True, the raw password goes through
                            ' NT.ConvertiPassWordPHP before NT.CONVAP. Otherwise PasswordUtente is
                            ' taken as already converted and only NT.CONVAP is applied.
                            If PasswordInChiaro = True Then
                                Comando = Comando & "'" & NT.CONVAP(NT.ConvertiPassWordPHP(PasswordUtente)) & "',"
                            Else
                                Comando = Comando & "'" & NT.CONVAP(PasswordUtente) & "',"
                            End If


                            If Sistema.Cloud = False Then
                                Comando = Comando + "0,"
                            Else
                                Comando = Comando + "1,"
                            End If

                            ' The last two values are [admin] = 1 and [categories] = 1, so the
                            ' first local user is created as an administrator.
                            Comando = Comando & "1,"
                            Comando = Comando & "1,"

                            ' The same trim as for the column list: the trailing comma after the
                            ' last value is replaced by the closing bracket.
                            Comando = Mid(Comando, 1, Len(Comando) - 1) + ")"
                            If Sistema.EseguiSQL(Comando, errore, "99", False) = False Then Return False
                        End If
                    End If
                End If
                ' On every full pass, each so_users row copies its password_hash onto the
                ' so_localusers rows whose gguidp equals that user's gguid. A user with no
                ' matching local row just updates zero rows, which does not count as a failure.
                If ControllaAnche = True Then

                    'Aggiorno le password utenti
                    Dim TS As DataTable = Sistema.Tabella("SELECT * from so_users")

                    For Each R As DataRow In TS.Rows
                        If Sistema.EseguiSQL("UPDATE so_localusers SET password_hash='" + NT.CONVAP(R.Item("password_hash")) + "' WHERE gguidp='" & R.Item("gguid") & "'", errore, "97", False) = False Then Return False
                    Next

                End If

                'SO_SETTINGS
                If ControllaAnche = True Then

                    ' NuovaTabella remembers whether so_settings was created in this call, because
                    ' the seed row below is written only then.
                    Dim NuovaTabella As Boolean = False
                    If EsisteTabella("so_settings", Sistema) = False Then
                        If CreaTabella("so_settings", Sistema, errore, True) = False Then Return False
                        NuovaTabella = True
                    End If

                    If SalvaCampo(New CCampo("param", "so_settings", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False

                    If NuovaTabella = True Then
                        ' The seed row's param is the JSON object {"SEED": Sistema.Seme}. With
                        ' Seme "abc" it is {"SEED":"abc"}, and any single quotes in it are doubled
                        ' for the literal.
                        Dim DD As New Dictionary(Of String, String)
                        DD.Add("SEED", Sistema.Seme)
                        Dim Valore As String = Replace(JsonConvert.SerializeObject(DD), "'", "''")

                        ' ut comes from Sistema.NomeUtente rather than the NomeUtente argument,
                        ' utc is the fixed text 'admin', and uta is the text '0'.
                        Comando = "INSERT INTO so_settings (gguid,tid,ut,[param],eli,arc,uta,exp,gguidp,ind,tap,dsp,dsc,dsq1,dsq2,utc,tidc) VALUES ('" + Guid.NewGuid.ToString + "'," & NT.NTID & ",'" + NT.CONVAP(Sistema.NomeUtente) + "','" + Valore + "',0,0,'0','','',0,'','','',0,0,'admin'," & NT.NTID & ")"
                        If Sistema.EseguiSQL(Comando, errore, "98", False) = False Then Return False
                    End If
                End If

                'SO_MY
                If ControllaAnche = True Then

                    ' so_my collects text fields together with the Check flags released,
                    ' installed, updated and used, plus an integer type.
                    If EsisteTabella("so_my", Sistema) = False Then
                        If CreaTabella("so_my", Sistema, errore, True) = False Then Return False

                    End If
                    If SalvaCampo(New CCampo("url", "so_my", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("name", "so_my", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("seed", "so_my", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("released", "so_my", TipoCampo.Check), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("system", "so_my", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("product_code", "so_my", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("installed", "so_my", TipoCampo.Check), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("updated", "so_my", TipoCampo.Check), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("type", "so_my", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("used", "so_my", TipoCampo.Check), Sistema, errore, True, False) = False Then Return False


                End If


                'SO_COUNTERS
                If ControllaAnche = True Then

                    If EsisteTabella("so_counters", Sistema) = False Then
                        If CreaTabella("so_counters", Sistema, errore, True) = False Then Return False

                    End If
                    ' tidserver is a big integer, countervalue a plain integer, and countermask
                    ' and counterlabel are text.
                    If SalvaCampo(New CCampo("tidserver", "so_counters", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("countervalue", "so_counters", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("countermask", "so_counters", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("counterlabel", "so_counters", TipoCampo.Testo), Sistema, errore, True, False) = False Then Return False


                    ' These UPDATE statements run after SalvaCampo for the same three fields. They
                    ' make each field displayable, editable and shown as a column 200 wide in
                    ' so_fields. If no matching row exists, the statement changes nothing and does
                    ' not fail.
                    If Sistema.EseguiSQL("UPDATE so_fields SET displayable=1,editable=1,viewcolumn=1,columnwidth=200 WHERE tablename='so_counters' AND fieldname='countervalue'", errore, "101", False) = False Then Return False
                    If Sistema.EseguiSQL("UPDATE so_fields SET displayable=1,editable=1,viewcolumn=1,columnwidth=200 WHERE tablename='so_counters' AND fieldname='countermask'", errore, "102", False) = False Then Return False
                    If Sistema.EseguiSQL("UPDATE so_fields SET displayable=1,editable=1,viewcolumn=1,columnwidth=200 WHERE tablename='so_counters' AND fieldname='counterlabel'", errore, "103", False) = False Then Return False

                End If

                'SO_CONSTANT
                If ControllaAnche = True Then

                    If EsisteTabella("so_constant", Sistema) = False Then
                        If CreaTabella("so_constant", Sistema, errore, True) = False Then Return False
                    End If
                    ' Every field in so_constant is text: a description, a key and a value, each
                    ' with an Italian label.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_constant", "constantdescription", "Descrizione"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_constant", "constantkey", "Chiave"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_constant", "constantvalue", "Valore"), Sistema, errore, True, False) = False Then Return False

                End If

                'SO_ARCHIVES
                If ControllaAnche = True Then

                    If EsisteTabella("so_archives", Sistema) = False Then
                        If CreaTabella("so_archives", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_archives ties a table name to an integer arcindex and an archive name.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_archives", "tablename", "Nome Tabella"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.NumeroIntero, "so_archives", "arcindex", "Indice Archivio"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_archives", "archivename", "Nome Archivio"), Sistema, errore, True, False) = False Then Return False

                End If

                'SO_TREES
                If ControllaAnche = True Then

                    If EsisteTabella("so_trees", Sistema) = False Then
                        If CreaTabella("so_trees", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_trees holds a node name and a Check flag marking the root.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_trees", "nodename", "Nodo"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Check, "so_trees", "root", "Radice"), Sistema, errore, True, False) = False Then Return False

                End If

                'SO_REPORTS
                If ControllaAnche = True Then

                    If EsisteTabella("so_reports", Sistema) = False Then
                        If CreaTabella("so_reports", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_reports gets the same displayable and clienttype big integer fields as
                    ' so_forms, next to its text and type fields.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_reports", "reportname", "Nome Report"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_reports", "reportgroup", "Gruppo Report"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_reports", "reportbody", "Corpo Report"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.NumeroIntero, "so_reports", "reporttype", "Tipo Report"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("displayable", "so_reports", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("clienttype", "so_reports", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False


                End If

                'SO_PRINTS
                If ControllaAnche = True Then

                    If EsisteTabella("so_prints", Sistema) = False Then
                        If CreaTabella("so_prints", Sistema, errore, True) = False Then Return False
                    End If
                    ' printtype is stored as a Check field. printwindows and printmobile hold
                    ' separate text for each client kind.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_prints", "tablename", "Nome Tabella"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_prints", "printname", "Nome Stampa"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_prints", "printwindows", "Stampa Windows"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_prints", "printmobile", "Stampa Mobile"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Check, "so_prints", "printtype", "Tipo Stampa"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("displayable", "so_prints", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False

                End If

                'SO_MAILS
                If ControllaAnche = True Then

                    If EsisteTabella("so_mails", Sistema) = False Then
                        If CreaTabella("so_mails", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_mails has the same shape as so_prints but has no type field.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_mails", "tablename", "Nome Tabella"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_mails", "mailname", "Nome Mail"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_mails", "mailwindows", "Mail Windows"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_mails", "mailmobile", "Mail Mobile"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("displayable", "so_mails", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False

                End If

                'SO_SCHEMES
                If ControllaAnche = True Then

                    If EsisteTabella("so_schemes", Sistema) = False Then
                        If CreaTabella("so_schemes", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_schemes and so_schemesmo share the tablename, schemename and schemetable
                    ' fields. Only so_schemesmo adds an integer schemetype.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_schemes", "tablename", "Nome Tabella"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_schemes", "schemename", "Nome Schema"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_schemes", "schemetable", "Schema"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("displayable", "so_schemes", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False

                End If

                'SO_SCHEMESMO
                If ControllaAnche = True Then

                    If EsisteTabella("so_schemesmo", Sistema) = False Then
                        If CreaTabella("so_schemesmo", Sistema, errore, True) = False Then Return False
                    End If
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_schemesmo", "tablename", "Nome Tabella"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_schemesmo", "schemename", "Nome Schema"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_schemesmo", "schemetable", "Schema"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("displayable", "so_schemesmo", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("displayable", "so_schemesmo", TipoCampo.NumeroInteroBIG), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo("schemetype", "so_schemesmo", TipoCampo.NumeroIntero), Sistema, errore, True, False) = False Then Return False

                End If

                'SO_TEMPIMPORT
                If ControllaAnche = True Then

                    If EsisteTabella("so_tempimport", Sistema) = False Then
                        If CreaTabella("so_tempimport", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_tempimport has just a description and a param text field.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_tempimport", "timpdescription", "Descrizione"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_tempimport", "param", "Parametri"), Sistema, errore, True, False) = False Then Return False
                End If

                'SO_NOTIFICATIONS
                If ControllaAnche = True Then

                    If EsisteTabella("so_notifications", Sistema) = False Then
                        If CreaTabella("so_notifications", Sistema, errore, True) = False Then Return False
                    End If
                    ' so_notifications mixes text templates, Data fields such as noticedate, date,
                    ' dateb and datestop, and integer kinds. Its param label comes from
                    ' NT.TR("PARAMETER") rather than fixed text.
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_notifications", "notificationtitle", "Titolo"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_notifications", "notificationdescription", "Descrizione"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_notifications", "ttitle", "Template titolo"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_notifications", "tdescription", "Template descrizione"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_notifications", "param", NT.TR("PARAMETER")), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Data, "so_notifications", "noticedate", "Data Avviso"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.NumeroIntero, "so_notifications", "notificationtype", "Tipo"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Check, "so_notifications", "read", "Letto"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.NumeroIntero, "so_notifications", "repeat", "ripeti"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Data, "so_notifications", "date", "data"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Testo, "so_notifications", "fielddate", "fielddate"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Data, "so_notifications", "dateb", "datab"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.Data, "so_notifications", "datestop", "datestop"), Sistema, errore, True, False) = False Then Return False
                    If SalvaCampo(New CCampo(TipoCampo.NumeroIntero, "so_notifications", "remindertype", "remindertype"), Sistema, errore, True, False) = False Then Return False

                End If

                'INFO
                If ControllaAnche = True Then
                    ' The info table is created without any extra fields here.
                    If EsisteTabella("info", Sistema) = False Then
                        If CreaTabella("info", Sistema, errore, True) = False Then Return False
                    End If
                End If

            End If

            'SO_NOTIFICATIONS
            If EsisteTabella("so_notifications", Sistema) = True Then

                ' notificationsystem sits outside both flags, so it is checked on every call in
                ' which so_notifications exists. That includes calls where the version matched and
                ' the full pass was skipped.
                If SalvaCampo(New CCampo(TipoCampo.Testo, "so_notifications", "notificationsystem", "Sistema"), Sistema, errore, True, False) = False Then Return False
            End If


            ' The lo_ tables hang on ControllaAnche alone, not on CtrlDB, so a new cloud database
            ' still gets them. Like the first three tables, they are built with raw DDL plus a
            ' gguid index.
            If ControllaAnche = True Then

                'LO_SETTINGS
                If EsisteTabella("lo_settings", Sistema) = False Then
                    Comando = "CREATE TABLE lo_settings(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,[param] TEXT NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '')"
                    If Sistema.EseguiSQL(Comando, errore, "104", False) = False Then
                        Return False
                    End If
                    If CreaIndice(Sistema, "nindex_lo_settings", "lo_settings", "gguid", errore) = False Then Return False
                End If

                'LO_CLEANBOX
                If EsisteTabella("lo_cleanbox", Sistema) = False Then
                    ' gguidrif is a fixed-width CHAR(40), unlike the VARCHAR(40) gguid key.
                    Comando = "CREATE TABLE lo_cleanbox(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,uta VARCHAR(255) NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '',arc INTEGER NOT NULL DEFAULT 0,tablename TEXT NOT NULL DEFAULT '',gguidrif CHAR(40) NOT NULL DEFAULT '')"
                    If Sistema.EseguiSQL(Comando, errore, "105", False) = False Then
                        Return False
                    End If
                    If CreaIndice(Sistema, "nindex_lo_cleanbox", "lo_cleanbox", "gguid", errore) = False Then Return False
                End If

                'LO_CLEANFILE
                If EsisteTabella("lo_cleanfile", Sistema) = False Then
                    Comando = "CREATE TABLE lo_cleanfile(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,uta VARCHAR(255) NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '',arc INTEGER NOT NULL DEFAULT 0,tablename TEXT NOT NULL DEFAULT '',gguidrif CHAR(40) NOT NULL DEFAULT '',type INTEGER NOT NULL DEFAULT 0)"
                    If Sistema.EseguiSQL(Comando, errore, "106", False) = False Then
                        Return False
                    End If
                    If CreaIndice(Sistema, "nindex_lo_cleanfile", "lo_cleanfile", "gguid", errore) = False Then Return False
                End If

                'LO_FILE
                If EsisteTabella("lo_file", Sistema) = False Then
                    ' [file] is an OLEOBJECT column with no NOT NULL or default, unlike every
                    ' other column here. It sits next to filename and an integer [type].
                    Comando = "CREATE TABLE lo_file(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,uta VARCHAR(255) NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '',arc INTEGER NOT NULL DEFAULT 0,tablename TEXT NOT NULL DEFAULT '',gguidrif CHAR(40) NOT NULL DEFAULT '',[type] INTEGER NOT NULL DEFAULT 0,[file] OLEOBJECT,filename TEXT NOT NULL DEFAULT '')"
                    If Sistema.EseguiSQL(Comando, errore, "107", False) = False Then
                        Return False
                    End If
                    If CreaIndice(Sistema, "nindex_lo_file", "lo_file", "gguid", errore) = False Then Return False
                End If

            End If
            If ControllaAnche And CtrlDB Then
                Comando = "INSERT INTO so_dbversion("
                Comando = Comando & "gguid,"
                Comando = Comando & "tid,"
                Comando = Comando & "eli,"
                Comando = Comando & "arc,"
                Comando = Comando & "ut,"
                Comando = Comando & "uta,"
                Comando = Comando & "exp,"
                Comando = Comando & "gguidp,"
                Comando = Comando & "ind,"
                Comando = Comando & "tap,"
                Comando = Comando & "dsp,"
                Comando = Comando & "dsc,"
                Comando = Comando & "dsq1,"
                Comando = Comando & "dsq2,"
                Comando = Comando & "dbversion,"
                Comando = Mid(Comando, 1, Len(Comando) - 1) + ")"
                Comando = Comando & " VALUES('" & Guid.NewGuid.ToString & "',"
                Comando = Comando & NT.NTID & ","
                Comando = Comando & "0,"
                Comando = Comando & "0,"
                Comando = Comando & "'" & Replace(NomeUtente, "'", "''") & "',"
                Comando = Comando & "'',"
                Comando = Comando & "'',"
                Comando = Comando & "'',"
                Comando = Comando & "0,"
                Comando = Comando & "'',"
                Comando = Comando & "'',"
                Comando = Comando & "'',"
                Comando = Comando & "0,"
                Comando = Comando & "0,"
                Comando = Comando & "'" & My.Application.Info.Version.ToString & "',"
                Comando = Mid(Comando, 1, Len(Comando) - 1) + ")"
                If Sistema.EseguiSQL(Comando, errore, "109", False) = False Then Return False
            End If

            ' The database-specific check runs last on every path that gets this far, after all
            ' the common tables exist.
            If ControllaDataBaseSpecifico(Sistema, errore) = False Then Return False

        Catch ex As Exception
            ' Any exception, including one from File.Copy or Open above, is recorded in errore
            ' with code E0212 and the exception message, and the step fails.
            errore.CodiceErrore = "E0212"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        ' True is reached only when no step returned False and nothing threw.
        Return True

    End Function

End Class
