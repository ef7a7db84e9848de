' Loads account and system registrations from the first row of the MCP table, and runs table-bound
' scripts when a detail view closes or a field value changes. CaricaSettaggiMCP decrypts and
' parses the stored JSON, sets class-level defaults and edition flags, and builds a dictionary of
' CSettaggi keyed by account name, each holding its CSistema list. ChiusuraDettaglio,
' CampoConfermato and CampoLasciato look up scripts by a key made of the table name, a dash and a
' script type, running the compiled script before the Lua scripts. Failures are reported through a
' CErrore carrying codes E135, E136, E299 or E299B.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net.Mail
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Class CPocketSell



    ''' <summary>
    ''' Returns an empty dictionary when MCP has no rows, and Nothing with errore set to E135 on any
    ''' exception, including a missing required JSON key. Only the first row of MCP is read, and an
    ''' account is returned only if at least one of its systems survives the filtering below.
    ''' </summary>
    Public Function CaricaSettaggiMCP(CN As Data.OleDb.OleDbConnection, ByRef errore As CErrore) As Dictionary(Of String, CSettaggi)
        ' Reset first so that a successful call leaves no error from an earlier call in the shared
        ' CErrore.
        errore.Reset()
        Dim ListaAccount As New Dictionary(Of String, CSettaggi)
        Dim UtenteConSistema As Boolean
        Try
            Dim TabellaMCP As New DataTable
            Dim Comando As New OleDbCommand

            Comando = New OleDbCommand("SELECT * FROM MCP", CN)
            Comando.CommandType = CommandType.Text
            Dim ad As New OleDbDataAdapter(Comando)
            ' AddWithKey also loads the table's primary key information into the DataTable along
            ' with the rows.
            ad.MissingSchemaAction = MissingSchemaAction.AddWithKey
            ad.Fill(TabellaMCP)


            If TabellaMCP.Rows.Count > 0 Then
                ' The Data column is read as bytes, turned into base64 text, passed to DECRIPTA
                ' and parsed as a JSON object; ADEF, DBDEF and IDA are read without a presence
                ' check, so a missing one throws and ends the load with E135.
                Dim data As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(DECRIPTA(Convert.ToBase64String(TabellaMCP.Rows(0)("Data")), ""))
                AccountDefault = data("ADEF")
                DBDefault = data("DBDEF")
                IDAnonimo = data("IDA")

                If data.ContainsKey("LANGUAGE") Then
                    Lingua = data("LANGUAGE")
                End If
                If data.ContainsKey("PROXY") Then
                    Proxy = data("PROXY")
                End If
                If data.ContainsKey("PPROXY") Then
                    PortaProxy = data("PPROXY")
                End If
                If data.ContainsKey("VSTD") Then
                    ' VSTD is stored as "serial|flag", and the flag is used only when the serial
                    ' matches SerialePC; for example "ABC|1" on a PC whose serial is ABC gives
                    ' CONVBO("1"), any other serial gives False. When the key is absent,
                    ' VersioneStandard keeps its earlier value.
                    Dim x = Split(data("VSTD"), "|")

                    If x(0) = SerialePC Then
                        VersioneStandard = MMain.NT.CONVBO(x(1))
                    Else
                        VersioneStandard = False
                    End If
                End If
                ' Same "serial|flag" rule as VSTD, applied to the professional edition flag.
                If data.ContainsKey("VPRO") Then
                    Dim x = Split(data("VPRO"), "|")
                    If x(0) = SerialePC Then
                        VersionePro = MMain.NT.CONVBO(x(1))
                    Else
                        VersionePro = False
                    End If
                End If
                SuperU = False
                ' CLCOUNT follows the same "serial|value" layout: a matching serial takes the
                ' second part, a different serial falls back to 20, and an absent key leaves
                ' ContaCloud unchanged. A matching value with no "|" makes x(1) throw, which ends
                ' the load with E135.
                If data.ContainsKey("CLCOUNT") Then
                    Dim x = Split(data("CLCOUNT"), "|")
                    If x(0) = SerialePC Then
                        ContaCloud = x(1)
                    Else
                        ContaCloud = 20
                    End If
                End If
                Dim SistemiMcp As JArray = CType(data("SIST"), JArray)
                ' UtenteIterno ends as the last non-zero SU across all accounts read, including
                ' accounts later dropped for having no usable system.
                UtenteIterno = 0
                Dim AccountI As CSettaggi
                Dim SistemaI As CSistema
                ' Each entry of SIST is one account; NU, PU, MU, IU, TK, ISP and SIS are required,
                ' while the keys checked with TryGetValue are optional.
                For Each RegistrazioneI As JObject In SistemiMcp
                    AccountI = New CSettaggi
                    AccountI.NomeAccount = RegistrazioneI("NU").ToString()
                    AccountI.PasswordAccount = RegistrazioneI("PU").ToString()
                    AccountI.MailAccount = RegistrazioneI("MU").ToString
                    AccountI.IdAccount = RegistrazioneI("IU").ToString
                    AccountI.TokenAccount = RegistrazioneI("TK").ToString
                    ' TryGetValue is used here only as a presence test; the value is then read
                    ' again by indexer.
                    If RegistrazioneI.TryGetValue("SU", Nothing) = True Then
                        AccountI.UtenteInterno = CInt(RegistrazioneI("SU"))
                    End If
                    If AccountI.UtenteInterno <> 0 Then
                        UtenteIterno = AccountI.UtenteInterno
                    End If
                    AccountI.UtenteRegistrato = CBool(RegistrazioneI("ISP"))
                    AccountI.MinutiAssistenza = 0
                    If RegistrazioneI.TryGetValue("MIN", Nothing) = True Then
                        AccountI.MinutiAssistenza = CSng(RegistrazioneI("MIN"))
                    End If
                    If RegistrazioneI.TryGetValue("WLABEL", Nothing) = True Then
                        AccountI.WhiteLabel = CBool(RegistrazioneI("WLABEL"))
                    End If
                    If RegistrazioneI.TryGetValue("CDATA", Nothing) = True Then
                        ' A CDATA holding the JSON literal null deserializes to Nothing, so it is
                        ' replaced with an empty dictionary and readers can index it without a
                        ' null check. When CDATA is absent, CustomData keeps whatever CSettaggi
                        ' sets by default.
                        AccountI.CustomData = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(RegistrazioneI("CDATA").ToString())
                        If IsNothing(AccountI.CustomData) Then
                            AccountI.CustomData = New Dictionary(Of String, Object)
                        End If
                    End If

                    AccountI.Sistemi = New List(Of CSistema)
                    UtenteConSistema = False
                    ' When SemiCompatibili is empty every system is accepted; otherwise only
                    ' systems whose SEED appears in it are kept, the rest are skipped entirely.
                    For Each RegistrazioneISistema As JObject In RegistrazioneI("SIS")
                        UtenteConSistema = True
                        If MMain.SemiCompatibili.Count > 0 Then
                            UtenteConSistema = MMain.SemiCompatibili.Contains(RegistrazioneISistema("SEED").ToString)
                        End If
                        If UtenteConSistema Then
                            SistemaI = New CSistema
                            ' Back-reference so code holding only the system can reach its owning
                            ' account.
                            SistemaI.Settaggi = AccountI
                            SistemaI.NomeSistema = RegistrazioneISistema("N").ToString
                            SistemaI.NomeFile = RegistrazioneISistema("NF").ToString
                            SistemaI.NomeUtente = RegistrazioneISistema("NU").ToString
                            SistemaI.Seme = RegistrazioneISistema("SEED").ToString
                            SistemaI.Etichetta = RegistrazioneISistema("E").ToString
                            SistemaI.StringaDataBase = RegistrazioneISistema("S").ToString
                            SistemaI.DBCollegato = CBool(RegistrazioneISistema("COL"))
                            SistemaI.Amministratore = CBool(RegistrazioneISistema("A"))
                            SistemaI.Cloud = CBool(RegistrazioneISistema("ISP"))
                            ' LIM is decrypted and parsed only when present and non-empty; a null
                            ' parse result becomes an empty JObject.
                            If RegistrazioneISistema.TryGetValue("LIM", Nothing) = True AndAlso RegistrazioneISistema("LIM").ToString <> "" Then
                                SistemaI.LimitiDati = JsonConvert.DeserializeObject(Of JObject)(MMain.NT.DECRIPTA(RegistrazioneISistema("LIM").ToString, ""))
                                If IsNothing(SistemaI.LimitiDati) Then
                                    SistemaI.LimitiDati = New JObject
                                End If
                            End If
                            ' Both edition flags start False so that only an explicit VPRO or VSTD
                            ' key turns them on.
                            SistemaI.VersionePRO = False
                            SistemaI.VersioneStandard = False
                            If RegistrazioneISistema.TryGetValue("VPRO", Nothing) = True Then
                                SistemaI.VersionePRO = MMain.NT.CONVBO(RegistrazioneISistema("VPRO").ToObject(Of Integer))
                            End If
                            If RegistrazioneISistema.TryGetValue("VSTD", Nothing) = True Then
                                SistemaI.VersioneStandard = MMain.NT.CONVBO(RegistrazioneISistema("VSTD").ToObject(Of Integer))
                            End If
                            ' CLOUD, when present, overrides the value already taken from ISP.
                            If RegistrazioneISistema.TryGetValue("CLOUD", Nothing) = True Then
                                SistemaI.Cloud = MMain.NT.CONVBO(RegistrazioneISistema("CLOUD").ToObject(Of Integer))
                            End If
                            If RegistrazioneISistema.TryGetValue("TCLOUD", Nothing) = True Then
                                SistemaI.TaglioCloud = RegistrazioneISistema("TCLOUD").ToString()
                            End If
                            If RegistrazioneISistema.TryGetValue("PRUSER", Nothing) = True Then
                                SistemaI.Prezzo_Per_Utenti = MMain.NT.CONVBO(RegistrazioneISistema("PRUSER").ToObject(Of Integer))
                            End If
                            If RegistrazioneISistema.TryGetValue("QTUSER", Nothing) = True Then
                                SistemaI.Quota_Utenti = RegistrazioneISistema("QTUSER")
                            End If

                            ' Runs after the CLOUD override, so TaglioCloud is cleared according
                            ' to the final cloud flag.
                            If SistemaI.Cloud = False Then
                                SistemaI.TaglioCloud = ""
                            End If
                            If RegistrazioneISistema.TryGetValue("CSCAD", Nothing) = True Then
                                SistemaI.ScadenzaTid = RegistrazioneISistema("CSCAD").ToObject(Of Double)
                            End If
                            ' T is required; for Access databases the file path is extracted from
                            ' the connection string for the existence check further down.
                            SistemaI.TipoDB = RegistrazioneISistema("T").ToObject(Of Integer)
                            If SistemaI.TipoDB = CDati.TipoDataBase.Access Then
                                SistemaI.PercorsoDataBase = EstraiPercorsoDBAcces(SistemaI.StringaDataBase)
                            End If
                            If RegistrazioneISistema.TryGetValue("FOLBK", Nothing) = True Then
                                SistemaI.CartellaBackup = RegistrazioneISistema("FOLBK").ToString
                            End If

                            If RegistrazioneISistema.TryGetValue("TBK", Nothing) = True Then
                                SistemaI.TipoBackup = RegistrazioneISistema("TBK").ToObject(Of Integer)
                            End If


                            ' TID and UTDEF are required keys assigned straight from their JSON
                            ' tokens.
                            SistemaI.TID = RegistrazioneISistema("TID")
                            SistemaI.IDUtente = AccountI.IdAccount
                            SistemaI.UtenteDefault = RegistrazioneISistema("UTDEF")
                            SistemaI.Eliminato = False
                            If SistemaI.TipoDB = CDati.TipoDataBase.Access Then
                                ' Each "data source" part of an Access connection string triggers
                                ' a file check, after replacing the **VOLUME** placeholder with
                                ' the program's volume.
                                For Each Parte In Split(SistemaI.StringaDataBase, ";")
                                    If Parte.ToLower.Contains("data source") Then
                                        Dim percorso As String = Replace(SistemaI.PercorsoDataBase, "**VOLUME**", MMain.NT.VolumeProgramma)
                                        ' In debug mode a Dropbox path that is not a UNC path (not
                                        ' starting with "\\") is moved onto the program's volume
                                        ' by replacing its first three characters; for example
                                        ' "D:\Dropbox\a.mdb" with VolumeProgramma "C:" becomes
                                        ' "C:\Dropbox\a.mdb". The path is then extracted and
                                        ' resolved again from the rewritten string.
                                        If MMain.DebugMode = True And InStr(LCase(percorso), "dropbox") > 0 And Mid(percorso, 1, 2) <> "\\" Then
                                            'servono appunto per testare il programma
                                            'devo stare attento solo a non lanciarlo su alcune cartelle di rete dove potrei danneggiare il dato originale
                                            SistemaI.StringaDataBase = Replace(SistemaI.StringaDataBase, Mid(SistemaI.PercorsoDataBase, 1, 3), MMain.NT.VolumeProgramma & "\")
                                            SistemaI.PercorsoDataBase = EstraiPercorsoDBAcces(SistemaI.StringaDataBase)
                                            percorso = Replace(SistemaI.PercorsoDataBase, "**VOLUME**", MMain.NT.VolumeProgramma)
                                        End If
                                        ' A missing file, or any exception while checking, marks
                                        ' the system Eliminato; it is still added to the account's
                                        ' list.
                                        Try
                                            If File.Exists(percorso) = False Then
                                                SistemaI.Eliminato = True
                                            End If
                                        Catch ex As Exception
                                            SistemaI.Eliminato = True

                                        End Try
                                    End If
                                Next
                            End If

                            AccountI.Sistemi.Add(SistemaI)

                        End If
                    Next
                    ' The account is kept if any of its systems is not Eliminato; eliminated
                    ' systems stay in the list of a kept account.
                    UtenteConSistema = False
                    For Each SistemaI In AccountI.Sistemi
                        If SistemaI.Eliminato = False Then
                            UtenteConSistema = True
                            Exit For
                        End If
                    Next
                    If UtenteConSistema Then
                        ' A duplicate account name makes Add throw, and the whole load fails with
                        ' E135.
                        ListaAccount.Add(AccountI.NomeAccount, AccountI)
                    End If


                Next
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E135"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
        Return ListaAccount
    End Function


    ''' <summary>
    ''' Returns False when a close script fails and the user chooses not to close, or with E136 on
    ''' an exception; otherwise it clears the edit flags and removes the menu entry, tab page and
    ''' form tied to the detail.
    ''' </summary>
    Public Function ChiusuraDettaglio(Dettaglio As IDettaglio, ByRef errore As CErrore) As Boolean
        errore.Reset()
        Try

            ' The compiled close script runs before any Lua close script bound to the same key.
            If MMain.NT.Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ChiudiScheda) Then
                With MMain.NT.Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ChiudiScheda)
                    If .Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, errore) = False Then
                        ' After a script failure the user is asked whether to close anyway;
                        ' answering Yes carries on as if the script had succeeded.
                        If MsgBox(errore.MessaggioErrore & vbCrLf & MMain.NT.TR("CLOSE") & "?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, MMain.NomeProgramma) = MsgBoxResult.No Then
                            Return False
                        End If
                    End If
                End With


            End If
            If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ChiudiScheda) Then
                For Each s In MMain.NT.Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ChiudiScheda)
                    ' The shared dataview global is pointed at this detail before each Lua script
                    ' runs, so the script acts on the view being closed.
                    CType(s.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio


                    If MMain.LUA.Esegui(s, errore, True) = False Then
                        If MsgBox(errore.MessaggioErrore & vbCrLf & MMain.NT.TR("CLOSE") & "?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, MMain.NomeProgramma) = MsgBoxResult.No Then
                            Return False
                        End If
                    End If

                Next
            End If
            ' Clears the modified flag, then sets the NN column to False on every row of each
            ' additional table.
            Dettaglio.MODATT = False
            'resetto sulle tabelle secondarie
            Dim ListaTableName = New List(Of String)(Dettaglio.TabelleAggiuntive.Keys())
            ' The keys are copied into a list first, so the loop does not enumerate the
            ' dictionary's live key collection.
            For Each TName In ListaTableName

                For Each DataR As DataRow In Dettaglio.TabelleAggiuntive(TName).TabellaDati.Rows
                    ' Deleted rows are skipped because reading or writing fields of a deleted
                    ' DataRow throws.
                    If DataR.RowState <> DataRowState.Deleted Then
                        DataR("NN") = False
                    End If
                Next

            Next
            ' Once the last open-menu entry is removed, the whole group is removed from the
            ' accordion, disposed and set to Nothing, so code adding a later entry must create it
            ' again.
            If IsNothing(Dettaglio.VoceMenu) = False Then
                MMain.FM.MenuAperti.Elements.Remove(Dettaglio.VoceMenu)
                Dettaglio.VoceMenu.Dispose()
                Dettaglio.VoceMenu = Nothing
                If MMain.FM.MenuAperti.Elements.Count = 0 Then
                    MMain.FM.AccordionControl1.Elements.Remove(MMain.FM.MenuAperti)
                    MMain.FM.MenuAperti.Dispose()

                    MMain.FM.MenuAperti = Nothing
                End If
            End If
            If IsNothing(Dettaglio.PaginaTAB) = False Then


                MMain.FM.ContenitoreTAB.TabPages.Remove(Dettaglio.PaginaTAB)
                Dettaglio.PaginaTAB.Dispose()
                Dettaglio.PaginaTAB = Nothing
            End If
            ' After the tab page is removed, the tab that was active before this detail opened is
            ' selected again.
            If IsNothing(Dettaglio.TABPrecedente) = False Then
                MMain.FM.ContenitoreTAB.SelectedTabPage = Dettaglio.TABPrecedente
            End If
            ' A detail shown in its own form is closed as well.
            If IsNothing(Dettaglio.FORMD) = False Then
                Dettaglio.FORMD.Close()
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E136"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Runs the value-changed scripts of the detail's table only when the field's value differs
    ''' from its previous value. The first failing script shows its message and stops the rest;
    ''' errors go through MMain.Errore and nothing is returned.
    ''' </summary>
    Public Sub CampoConfermato(Dettaglio As IDettaglio, Campo As CDati.CCampoControllo)
        If IsNothing(MMain.NT.Sistema) = False Then

            Try
                If Campo.ValoreCampo <> Campo.ValoreCampoOLD Then
                    If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda) Then
                        With Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda)
                            Dim retVal = .Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, Campo, MMain.Errore)
                            If retVal = False Then
                                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                                Exit Sub
                            End If
                        End With
                    End If
                    If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda) Then

                        For Each s In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda)
                            CType(s.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                            ' Both globals are set before each Lua script so it sees the current
                            ' detail and the field just confirmed.
                            CType(s.Script.Globals("datafield"), CLUA.DataField).Campo = Campo
                            If MMain.LUA.Esegui(s, MMain.Errore, True) = False Then
                                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                                Exit Sub
                            End If

                        Next
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are shown to the user with code E299 instead of being passed to the
                ' caller.
                Errore.Reset()
                Errore.CodiceErrore = "E299"
                Errore.MessaggioErrore = ex.Message
                MMain.FM.VisualizzaErrore(Errore.MessaggioErrore)
            End Try


        End If

    End Sub

    ''' <summary>
    ''' Same checks as CampoConfermato, but skipped while BLOCCAMODATT is True. A failing compiled
    ''' script shows its message and the Lua scripts still run, while a failing Lua script stops the
    ''' remaining ones.
    ''' </summary>
    Public Sub CampoLasciato(Dettaglio As IDettaglio, Campo As CDati.CCampoControllo)
        If Dettaglio.BLOCCAMODATT = False Then

            If IsNothing(MMain.NT.Sistema) = False Then
                Try
                    If Campo.ValoreCampo <> Campo.ValoreCampoOLD Then
                        If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda) Then
                            With Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda)
                                Dim retVal = .Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, Campo, MMain.Errore)
                                If retVal = False Then
                                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                                End If
                            End With
                        End If
                        If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda) Then
                            For Each s In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.ValoreCambiatoScheda)
                                CType(s.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                                CType(s.Script.Globals("datafield"), CLUA.DataField).Campo = Campo
                                If MMain.LUA.Esegui(s, MMain.Errore, True) = False Then
                                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                                    Exit Sub
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    Errore.Reset()
                    ' E299B tells this path apart from the E299 raised by CampoConfermato.
                    Errore.CodiceErrore = "E299B"
                    Errore.MessaggioErrore = ex.Message
                    MMain.FM.VisualizzaErrore(Errore.MessaggioErrore)

                End Try


            End If
        End If


    End Sub


End Class
