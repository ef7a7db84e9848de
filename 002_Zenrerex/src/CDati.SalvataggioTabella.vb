' Saves an edited table back to the database in one pass over its rows. After the grid edit is
' committed and the duplicate and mandatory-field checks pass, each row flagged in column NN is
' stamped with the GGUIDP, TAP, UTA and Eli values and given any missing counter numbers, either
' locally or through CSincro when Sistema.Cloud is set. The row is then run through the compiled
' and LUA scripts keyed by table name and number, stored with MMain.DB.SalvaDatiRiga, and used to
' move document states and fire the table's write triggers. Pending temporary files are then
' written or removed, and quantities of suspended documents are updated. Rows in RigheEliminate
' are then removed through EliminaDefinitivamente or EliminaPerCestino, and the table's modified
' flag is cleared and a fresh copy taken.
Imports System.IO
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BCrypt.Net

Partial Friend Class CDati
    ''' <summary>
    ''' Returns True only when every step succeeds. Most failures fill errore and return False at
    ''' once, but some only display errore.MessaggioErrore and carry on. This method opens no
    ''' transaction, so writes already executed before an early return stay in the database and
    ''' Tabella.MODATT keeps its value. UTA is taken by value but reassigned inside the row loop, so
    ''' a user found for one row is still in UTA for every later row.
    ''' </summary>
    Public Function SalvaTabella(Sistema As CSistema, Tabella As CTabella, GGUIDP As String, TAP As String, UTA As String, Eli As Integer, EliminazioneDefinitiva As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Riga As DataRow

        ' errore is reset first so that a True result never carries a message left over from an
        ' earlier call.
        errore.Reset()

        Try
            ' Closing and posting the grid editor pushes the cell still being edited into
            ' TabellaDati, so that the checks and the row loop below see that value.
            Tabella.VistaGriglia.CloseEditor()
            Tabella.VistaGriglia.PostEditor()

            ' Both checks run before any database write, so a rejected table leaves the database
            ' untouched.
            If Not Tabella.ControllaCampiNONDuplicabili(errore) Then Return False
            If Not Tabella.ControllaCampiObbligatori(errore) Then Return False

            ' Collects the saved rows whose dsc column is not empty. After all rows are written,
            ' they go to AggiornaQtaRigheDocumentoInSospeso.
            Dim ListaRigheDocConQtaDaAggiornare = New List(Of DataRow)
            Dim RigaEsistente As Boolean
            ' Handed by reference to AggiornaPromemoriaTabella for each saved row and read only
            ' after the loop, where True triggers a refresh of CNotifiche1.
            Dim AggiornaPromemoria As Boolean = False

            ' Rows marked Deleted are skipped here; removals are handled later from
            ' Tabella.RigheEliminate.
            For Each Riga In Tabella.TabellaDati.Rows
                If Riga.RowState <> DataRowState.Deleted Then
                    ' When the table declares user columns, the first one, ListaUtenti(0), holds a
                    ' value that is looked up among the values of Sistema.ListaUtenti. The key of
                    ' the first match becomes UTA; with no match UTA keeps its current value.
                    If Tabella.ListaUtenti.Count > 0 Then
                        ' The keys are copied into a list so that the loop walks a fixed snapshot
                        ' of the dictionary.
                        Dim KeysUtente = New List(Of String)(Sistema.ListaUtenti.Keys)
                        For Each KeyUtente In KeysUtente
                            If Riga(Tabella.ListaUtenti(0)) = Sistema.ListaUtenti(KeyUtente) Then
                                UTA = KeyUtente
                                Exit For
                            End If
                        Next
                    End If

                    ' A row whose stored uta differs from the user being saved is flagged in NN,
                    ' so it is written even if none of its other values changed.
                    If Riga("uta") <> UTA Then
                        Riga("NN") = True
                    End If
                    ' Only tables that have an eli column take part. Any row whose eli differs
                    ' from the Eli argument is overwritten and flagged, so one call can move every
                    ' row to the same eli value.
                    If Tabella.TabellaDati.Columns.Contains("eli") Then
                        If Riga("eli") <> Eli Then
                            Riga("eli") = Eli
                            Riga("NN") = True
                        End If
                    End If

                    ' Only rows flagged in NN are processed; unflagged rows are neither written
                    ' nor passed to scripts or triggers.
                    If Riga("NN") = True Then
                        Tabella.DatiModificati = True

                        ' gguidp is filled only when empty, so a row that already has one keeps
                        ' it.
                        If Riga("gguidp") = "" Then
                            Riga("gguidp") = GGUIDP
                        End If

                        If Riga("tap") <> TAP Then Riga("tap") = TAP
                        If Riga("uta") <> UTA Then Riga("uta") = UTA

                        ' Rows are queued here, before counters and scripts run, so the quantity
                        ' update later sees each saved row with a non-empty dsc.
                        If Riga("dsc") <> "" Then ListaRigheDocConQtaDaAggiornare.Add(Riga)

                        ' Without Cloud, counter values come from ValoreNuovoContatore and are
                        ' written straight to so_counters. With Cloud, they are fetched through
                        ' CSincro.
                        If Sistema.Cloud = False Then
                            ' A gguid that is empty or exactly six characters long is treated the
                            ' same way throughout this method. Only such rows get counters, and
                            ' the same test decides RigaEsistente below.
                            If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                                ' Each counter field that is still empty gets its own value. A
                                ' field that already holds text keeps it, so saving the row again
                                ' does not renumber it.
                                For Each KeyCampo In Tabella.Contatori
                                    If Riga(KeyCampo) = "" Then
                                        Dim GGUIDCounter As String
                                        Dim Counter As Single
                                        Dim SQL As String

                                        ' The gcounter parameter of the field names the
                                        ' so_counters row that supplies the number.
                                        GGUIDCounter = Tabella.ElencoCampi(KeyCampo).Parametri("gcounter").ToString
                                        ' Counter starts at 0 and is handed to
                                        ' ValoreNuovoContatore together with the counter gguid.
                                        ' The value Counter holds after the call is the one
                                        ' written to countervalue below.
                                        Counter = 0
                                        Riga(KeyCampo) = ValoreNuovoContatore(Sistema, GGUIDCounter, Counter)

                                        ' The UPDATE stamps the counter row with NTID and the
                                        ' current user name, quoted through CONVAP. Its failure
                                        ' aborts the save before any script runs for this field.
                                        SQL = "UPDATE so_counters SET tid=" & MMain.NT.NTID & ","
                                        SQL = SQL & "ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                        SQL = SQL & "[countervalue]=" & Counter.ToString & " WHERE gguid='" & MMain.NT.CONVAP(GGUIDCounter) & "'"

                                        If Sistema.EseguiSQL(SQL, errore, "128", False) = False Then
                                            Return False
                                        End If

                                        ' The compiled script under key table-name plus "-40" runs
                                        ' once for each counter field just assigned. A False
                                        ' result aborts the whole save.
                                        If Sistema.IndiceScript.ContainsKey(Tabella.NomeTabella & "-" & 40) Then
                                            Dim ret2 As Object
                                            Dim Script As IScript

                                            Script = Sistema.IndiceScript(Tabella.NomeTabella & "-" & 40)

                                            ret2 = Script.Execute(MMain.FM, MMain.NT, MMain.DB, Tabella, Riga, errore)

                                            If ret2 = False Then
                                                Return False
                                            End If
                                        End If

                                        ' Every LUA script under the same "-40" key gets the table
                                        ' and the current row through its tableview and datarow
                                        ' globals before it runs, and the first failing one aborts
                                        ' the save.
                                        If Sistema.IndiceScriptLUA.ContainsKey(Tabella.NomeTabella & "-" & 40) Then
                                            For Each Script In Sistema.IndiceScriptLUA(Tabella.NomeTabella & "-" & 40)
                                                CType(Script.Script.Globals.Item("tableview"), CLUA.TableView).Tabella = Tabella
                                                CType(Script.Script.Globals.Item("datarow"), CLUA.DataRow).Riga = Riga

                                                If MMain.LUA.Esegui(Script, errore, True) = False Then Return False
                                            Next
                                        End If

                                    End If
                                Next

                            End If
                        Else
                            ' Holds one array per counter fetched from the cloud: counter gguid,
                            ' number and date. Only the gguid and number are used for the
                            ' so_counters update after the fetch loop.
                            Dim GGUIDCounterToUpdate As New List(Of Object())

                            If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                                ' Requests are gathered first and fetched afterwards, so the
                                ' warning message is shown only when at least one counter field is
                                ' empty.
                                Dim ListaContatoriDaAggiornare = New List(Of Dictionary(Of String, Object))
                                For Each KeyCampo In Tabella.Contatori
                                    If Riga(KeyCampo) = "" Then
                                        Dim MieDictionary = New Dictionary(Of String, Object)

                                        MieDictionary.Add("gguid", Tabella.ElencoCampi(KeyCampo).Parametri("gcounter").ToString)
                                        MieDictionary.Add("campo", KeyCampo)
                                        ' The cmpsync parameter names a date field to receive the
                                        ' counter's date. It is recorded only when that field
                                        ' exists in ElencoCampi, so an unknown name is ignored.
                                        If Tabella.ElencoCampi(KeyCampo).Parametri.ContainsKey("cmpsync") Then
                                            Dim NomeCampoData As String = Tabella.ElencoCampi(KeyCampo).Parametri("cmpsync").ToString
                                            If Tabella.ElencoCampi.ContainsKey(NomeCampoData) Then
                                                MieDictionary.Add("campodata", NomeCampoData)
                                            End If
                                        End If

                                        ListaContatoriDaAggiornare.Add(MieDictionary)
                                    End If
                                Next

                                If ListaContatoriDaAggiornare.Count > 0 Then
                                    ' The DOWNCOUNTER warning stays visible while the counters are
                                    ' fetched, and VisualizzaNormale restores the normal display
                                    ' afterwards. Both calls are skipped when there is no main
                                    ' form.
                                    If IsNothing(MMain.FM) = False Then MMain.FM.VisualizzaWarning(NT.TR("DOWNCOUNTER"))
                                    Dim MySincro = New CSincro()

                                    For Each MieDictionary In ListaContatoriDaAggiornare
                                        Dim MyDictionary As Dictionary(Of String, Object)

                                        ' A counter that cannot be fetched only shows the error
                                        ' and leaves its field empty, and the loop goes on with
                                        ' the next counter. Unlike the local branch, this does not
                                        ' abort the save.
                                        MyDictionary = MySincro.RecuperaValoreContatore(NT.AccountMCP(NT.AccountAttuale), Sistema, MieDictionary("gguid"), errore)
                                        If IsNothing(MyDictionary) = True Then
                                            If IsNothing(MMain.FM) = False Then MMain.FM.VisualizzaWarning(errore.MessaggioErrore)
                                        Else
                                            ' The value received is written as text into the
                                            ' counter field, and the number and date are kept for
                                            ' the so_counters update.
                                            Riga.Item(MieDictionary("campo")) = MyDictionary("valore").ToString
                                            GGUIDCounterToUpdate.Add({MieDictionary("gguid"), MyDictionary("numero"), MyDictionary("data")})
                                            If MieDictionary.ContainsKey("campodata") Then
                                                ' NT.NumToTid converts the counter's date before it
                                                ' is written into the cmpsync field.
                                                Riga.Item(MieDictionary("campodata")) = NT.NumToTid(MyDictionary("data"))
                                            End If

                                            ' Here a False result from the "-40" compiled script
                                            ' is only displayed; the save continues. No LUA "-40"
                                            ' scripts are run in this branch.
                                            If Sistema.IndiceScript.ContainsKey(Tabella.NomeTabella & "-" & 40) Then
                                                Dim ret2 As Object
                                                Dim Script As IScript

                                                Script = Sistema.IndiceScript(Tabella.NomeTabella & "-" & 40)

                                                ret2 = Script.Execute(MMain.FM, MMain.NT, MMain.DB, Tabella, Riga, errore)

                                                If ret2 = False Then
                                                    If IsNothing(MMain.FM) = False Then MMain.FM.VisualizzaErrore(errore.MessaggioErrore)
                                                End If
                                            End If
                                        End If
                                    Next

                                    If IsNothing(MMain.FM) = False Then MMain.FM.VisualizzaNormale()
                                End If
                            End If

                            ' This runs for every flagged Cloud row. When no counter was fetched,
                            ' the list is empty and nothing is written.
                            For Each MyArray In GGUIDCounterToUpdate
                                Dim sqlM As String

                                sqlM = "UPDATE so_counters SET tid=" & MMain.NT.NTID & ","
                                sqlM = sqlM & "ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                ' MyArray(1) is the counter number returned by the cloud,
                                ' converted with CDbl before being written as countervalue.
                                sqlM = sqlM & "[countervalue]=" & CDbl(MyArray(1)).ToString & " WHERE gguid='" & MMain.NT.CONVAP(MyArray(0).ToString) & "'"

                                If Sistema.EseguiSQL(sqlM, errore, "123", False) = False Then
                                    Return False
                                End If
                            Next
                        End If

                        'controllo eventuali campi stati modificati
                        If Tabella.CampiStati.Count > 0 And Riga("gguid") <> "" And Not Len(Riga("gguid")) = 6 Then
                            ' For a row that already had a full gguid, each state field's dat_
                            ' column holds the JSON written at the end of the previous save, for
                            ' example {"E":1,"M":[...]}. When E is 1, its M array is passed back
                            ' to MuoviStatiDocumento with the flag True before the row is saved
                            ' again.
                            Dim KeysCampoControllo As New List(Of String)(Tabella.CampiStati.Keys)
                            For Each KeyCampoControllo In KeysCampoControllo
                                Dim CampoControllo = Tabella.CampiStati(KeyCampoControllo)

                                If Riga("dat_" & KeyCampoControllo) <> "" Then
                                    Dim oggetto As JObject = JsonConvert.DeserializeObject(Of JObject)(Riga("dat_" & KeyCampoControllo))
                                    If oggetto("E").ToObject(Of Integer) = 1 Then
                                        If MuoviStatiDocumento(Sistema, Tabella.NomeTabella, Riga("gguid"), oggetto("M"), True, errore) = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        ' The compiled script under "-17" runs after counters are assigned and
                        ' before SalvaDatiRiga. Its False result aborts the save, so the row is
                        ' not written.
                        If Sistema.IndiceScript.ContainsKey(Tabella.NomeTabella & "-" & 17) Then
                            Dim ret2 As Object
                            Dim Script As IScript

                            Script = Sistema.IndiceScript(Tabella.NomeTabella & "-" & 17)

                            ret2 = Script.Execute(MMain.FM, MMain.NT, MMain.DB, Tabella, Riga, errore)

                            If ret2 = False Then
                                Return False
                            End If
                        End If

                        ' The LUA scripts under "-17" run at the same point, but their failures
                        ' are only displayed and the row is still saved.
                        If Sistema.IndiceScriptLUA.ContainsKey(Tabella.NomeTabella & "-" & 17) Then
                            For Each Script In Sistema.IndiceScriptLUA(Tabella.NomeTabella & "-" & 17)
                                CType(Script.Script.Globals.Item("tableview"), CLUA.TableView).Tabella = Tabella
                                CType(Script.Script.Globals.Item("datarow"), CLUA.DataRow).Riga = Riga

                                If MMain.LUA.Esegui(Script, errore, True) = False Then
                                    If IsNothing(MMain.FM) = False Then MMain.FM.VisualizzaErrore(errore.MessaggioErrore)
                                End If
                            Next
                        End If


                        ' RigaEsistente is set from the gguid before SalvaDatiRiga runs. It is
                        ' False when the gguid was neither empty nor six characters long, and only
                        ' then are reminders updated.
                        RigaEsistente = False
                        If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                            RigaEsistente = True
                        End If

                        ' SalvaDatiRiga receives the row with counters, stamps and script changes
                        ' already applied.
                        If MMain.DB.SalvaDatiRiga(Tabella.NomeTabella, Riga, Sistema, errore) = False Then
                            Return False
                        End If

                        If RigaEsistente = False Then
                            If MMain.DB.AggiornaPromemoriaTabella(Sistema, Tabella, Riga, AggiornaPromemoria, errore) = False Then
                                Return False
                            End If
                        End If

                        ' The compiled script under "-18" and the LUA scripts under "-18" run
                        ' after the row is stored. Any failure aborts the rest of the save,
                        ' although this row is already written.
                        If Sistema.IndiceScript.ContainsKey(Tabella.NomeTabella & "-" & 18) Then
                            Dim ret2 As Object
                            Dim Script As IScript

                            Script = Sistema.IndiceScript(Tabella.NomeTabella & "-" & 18)

                            ret2 = Script.Execute(MMain.FM, MMain.NT, MMain.DB, Tabella, Riga, errore)

                            If ret2 = False Then
                                Return False
                            End If
                        End If

                        If Sistema.IndiceScriptLUA.ContainsKey(Tabella.NomeTabella & "-" & 18) Then
                            For Each Script In Sistema.IndiceScriptLUA(Tabella.NomeTabella & "-" & 18)
                                CType(Script.Script.Globals.Item("tableview"), CLUA.TableView).Tabella = Tabella
                                CType(Script.Script.Globals.Item("datarow"), CLUA.DataRow).Riga = Riga

                                If MMain.LUA.Esegui(Script, errore, True) = False Then
                                    Return False
                                End If
                            Next
                        End If

                        ' The movement array of each state field comes from EstraiMovimentazione
                        ' on the field's current value. When it is not Nothing, it is applied with
                        ' the flag False and stored as {"E":1,"M":array} in the dat_ column. That
                        ' column is written with its own UPDATE, and the next save reads it back
                        ' in the block above.
                        If Tabella.CampiStati.Count > 0 Then
                            Dim KeysCampoControllo As New List(Of String)(Tabella.CampiStati.Keys)
                            For Each KeyCampoControllo In KeysCampoControllo
                                Dim CampoControllo = Tabella.CampiStati(KeyCampoControllo)
                                Dim ArrayJson As JArray

                                ArrayJson = EstraiMovimentazione(CampoControllo, Riga(CampoControllo.NomeCampo))
                                If IsNothing(ArrayJson) = False Then
                                    If MuoviStatiDocumento(Sistema, Tabella.NomeTabella, Riga("gguid"), EstraiMovimentazione(CampoControllo, Riga(CampoControllo.NomeCampo)), False, errore) = False Then
                                        Return False
                                    End If

                                    Dim Dictionary = New Dictionary(Of String, Object)

                                    Dictionary.Add("E", 1)
                                    Dictionary.Add("M", ArrayJson)

                                    Riga("dat_" & CampoControllo.NomeCampo) = JsonConvert.SerializeObject(Dictionary)

                                    If Sistema.EseguiSQL("UPDATE " & Tabella.NomeTabella & " SET dat_" & CampoControllo.NomeCampo & "='" & NT.CONVAP(Riga("dat_" & CampoControllo.NomeCampo)) & "' WHERE gguid='" & NT.CONVAP(Riga("gguid")) & "'", errore, "122", False) = False Then
                                        Return False
                                    End If
                                End If
                            Next
                        End If

                        ' Despite its name, RigaNondeveIniziareTrigger being True means the
                        ' trigger's SQL is run. It is reset to True for each trigger.
                        Dim RigaNondeveIniziareTrigger As Boolean

                        RigaNondeveIniziareTrigger = True
                        For Each Trigger As JObject In Tabella.TriggerScrittura
                            'controllo se la riga deve generare trigger
                            RigaNondeveIniziareTrigger = True
                            ' A trigger with an empty cond list always fires. Otherwise conditions
                            ' are tested in order, and the first one that fails sets the flag
                            ' False and leaves the condition loop.
                            If Trigger("cond").Count > 0 Then
                                For Each Condizione As JObject In Trigger("cond")
                                    ' The equal, not-equal and contains cases compare the column's
                                    ' string form from ConvertiValoreRigaInStringa with V1 as
                                    ' text. The other cases compare the raw row value with V1, or
                                    ' V2, converted through CONVI and CDbl.
                                    Select Case CInt(Condizione("CO"))
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_uguale
                                            ' Example: if V1 is "A", a column whose string form is
                                            ' "A" passes and "a" fails, since the comparison is
                                            ' exact.
                                            If MMain.DB.ConvertiValoreRigaInStringa(Sistema, Tabella.TabellaDati.Columns(MMain.NT.NPAR(Condizione("C").ToString)), Riga(MMain.NT.NPAR(Condizione("C").ToString)), True) <> Condizione("V1").ToString Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_diverso
                                            If MMain.DB.ConvertiValoreRigaInStringa(Sistema, Tabella.TabellaDati.Columns(MMain.NT.NPAR(Condizione("C").ToString)), Riga(MMain.NT.NPAR(Condizione("C").ToString)), True) = Condizione("V1").ToString Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore
                                            ' With V1 "5", a value of 3 passes and 5 fails; the
                                            ' minore_uguale case below also lets 5 pass.
                                            If Not Riga(MMain.NT.NPAR(Condizione("C").ToString)) < CDbl(MMain.NT.CONVI(Condizione("V1").ToString)) Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore_uguale
                                            If Not Riga(MMain.NT.NPAR(Condizione("C").ToString)) <= CDbl(MMain.NT.CONVI(Condizione("V1").ToString)) Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore
                                            If Not Riga(MMain.NT.NPAR(Condizione("C").ToString)) > CDbl(MMain.NT.CONVI(Condizione("V1").ToString)) Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore_uguale
                                            If Not Riga(MMain.NT.NPAR(Condizione("C").ToString)) >= CDbl(MMain.NT.CONVI(Condizione("V1").ToString)) Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_compreso
                                            ' The range case passes only strictly between V1 and
                                            ' V2. With V1=10 and V2=20, 15 passes while 10 and 20
                                            ' fail.
                                            If Riga(MMain.NT.NPAR(Condizione("C").ToString)) <= CDbl(MMain.NT.CONVI(Condizione("V1").ToString)) Or
                                            Riga(MMain.NT.NPAR(Condizione("C").ToString)) >= CDbl(MMain.NT.CONVI(Condizione("V2").ToString)) Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_non_compreso
                                            ' Case 8 holds where case 7 fails: with V1=10 and V2=20,
                                            ' 10, 20 and 21 pass while 15 fails.
                                            If Riga(MMain.NT.NPAR(Condizione("C").ToString)) > CDbl(MMain.NT.CONVI(Condizione("V1").ToString)) And
                                            Riga(MMain.NT.NPAR(Condizione("C").ToString)) < CDbl(MMain.NT.CONVI(Condizione("V2").ToString)) Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_contiene
                                            ' String.Contains is ordinal and case-sensitive, so V1
                                            ' "abc" does not match "ABC".
                                            If MMain.DB.ConvertiValoreRigaInStringa(Sistema, Tabella.TabellaDati.Columns(MMain.NT.NPAR(Condizione("C").ToString)), Riga(MMain.NT.NPAR(Condizione("C").ToString)), True).Contains(Condizione("V1").ToString) = False Then
                                                RigaNondeveIniziareTrigger = False
                                                Exit For
                                            End If
                                    End Select
                                Next
                            End If

                            If RigaNondeveIniziareTrigger = True Then
                                Dim SQL As String
                                Dim ListaGuidcolonna As List(Of String)
                                Dim NomeCampo As String

                                ' The trigger's SQL text is filled in step by step. Tokens
                                ' returned by EstraiListaCondizioni that start with "[" take the
                                ' row's column value, and those starting with "{" take the value
                                ' of a Dettaglio field. Tokens with no matching column or field
                                ' stay in the SQL unchanged.
                                SQL = Trigger("sql").ToString
                                ListaGuidcolonna = MMain.NT.EstraiListaCondizioni(Trigger("sql"))
                                For Each Parametro In ListaGuidcolonna
                                    NomeCampo = MMain.NT.NPAR(Parametro)

                                    If Mid(Parametro, 1, 1) = "[" AndAlso Tabella.TabellaDati.Columns.Contains(NomeCampo) = True Then
                                        SQL = Replace(SQL, Parametro, PreparaCampoXSQL(Tabella.TabellaDati.Columns(NomeCampo), Riga(NomeCampo)))
                                    End If

                                    If Mid(Parametro, 1, 1) = "{" And IsNothing(Tabella.Dettaglio) = False Then
                                        If Tabella.Dettaglio.ElencoCampi.ContainsKey(NomeCampo) Then
                                            SQL = Replace(SQL, Parametro, PreparaCampoXSQL(Tabella.Dettaglio.ElencoCampi(NomeCampo).TipoCampo, Sistema.TipoDB, Tabella.Dettaglio.ElencoCampi(NomeCampo).ValoreCampo))
                                        End If
                                    End If
                                Next
                                ' The fixed placeholders are replaced after the field tokens:
                                ' *NUSER* with the quoted user name, *NTID* with NTID and *LANG*
                                ' with the current language.
                                SQL = Replace(SQL, "*NUSER*", MMain.NT.CONVAP(Sistema.NomeUtente))
                                SQL = Replace(SQL, "*NTID*", MMain.NT.NTID.ToString)


                                SQL = Replace(SQL, "*LANG*", MMain.NT.Lingua)

                                ' A failing trigger statement aborts the save; triggers after it
                                ' in TriggerScrittura are not run for this or later rows.
                                If Sistema.EseguiSQL(SQL, errore, "121", False) = False Then
                                    Return False
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            'scrivo nel database dei file temporanei

            'Verifico se ci sono delle immagini da eliminare
            Dim ListaKeys As New List(Of String)(Tabella.ElencoTEMPFile.Keys)

            ' Temporary files are handled only after every row has been saved. For images, this
            ' means the gguid of the row holding the file is already available for the thumb
            ' update.
            For Each Chiave In ListaKeys
                Dim TEMPFile As CDati.CTEMPFile = Tabella.ElencoTEMPFile(Chiave)

                ' For an inserted image with a thumbnail, the owning row is found by parsing each
                ' row's JSON in the file's field and matching its gguidfile entry with GGUIDRif.
                ' Its gguid is then the key for the thumb_ column update.
                If TEMPFile.Operazione = CTEMPFile.TipoOperazione.Inserimento Then
                    If TEMPFile.Tipo = CTEMPFile.TipoFile.Immagine AndAlso IsNothing(TEMPFile.Thumb) = False Then
                        'vedo quale è l'id:
                        Dim Id As String = ""
                        Dim Dictionary As Dictionary(Of String, Object)

                        For Each Riga In Tabella.TabellaDati.Rows
                            If Riga.RowState <> DataRowState.Deleted Then
                                If Riga(TEMPFile.NomeCampo) <> "" Then
                                    Dictionary = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga(TEMPFile.NomeCampo))
                                    If Dictionary("gguidfile").ToString = TEMPFile.GGUIDRif Then
                                        Id = Riga("gguid")
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                        ' When no row refers to the file, Id stays empty and the thumbnail is not
                        ' written, but the file itself is still inserted below.
                        If Id <> "" Then
                            'Aggiorno la thumb
                            If Sistema.SalvaFile("UPDATE " & Tabella.NomeTabella & " SET thumb_" & (TEMPFile.NomeCampo) & "=@f WHERE GGUID='" & NT.CONVAP(Id) & "'", CDati.CTEMPFile.TipoFile.Immagine, TEMPFile.Thumb, Id, True, errore) = False Then
                                Return False
                            End If
                        End If

                    End If

                    ' A replaced file is deleted through its GGUIDRifOLD before the new one is
                    ' inserted under GGUIDRif.
                    If Tabella.ElencoTEMPFile(Chiave).GGUIDRifOLD <> "" Then
                        If EliminaFile(Sistema, TEMPFile.NomeTabella, TEMPFile.GGUIDRifOLD, TEMPFile.Tipo, errore) = False Then

                            Return False
                        End If
                    End If
                    If InserisciFile(Sistema, TEMPFile.NomeTabella, TEMPFile.GGUIDRif, TEMPFile.NomeFileIniziale, TEMPFile.File, TEMPFile.Tipo, errore) = False Then
                        Return False
                    End If
                ElseIf TEMPFile.Operazione = CTEMPFile.TipoOperazione.Eliminazione Then
                    ' Removing an image also clears the thumb_ column of its row, but only when
                    ' GGUIDRiga is known; the file itself is deleted in every case.
                    If TEMPFile.Tipo = CTEMPFile.TipoFile.Immagine And TEMPFile.GGUIDRiga <> "" Then
                        If Sistema.EseguiSQL("UPDATE " & Tabella.NomeTabella & " SET thumb_" & (TEMPFile.NomeCampo) & "=NULL WHERE gguid='" & NT.CONVAP(TEMPFile.GGUIDRiga) & "'", errore, "125", False) = False Then
                            Return False
                        End If
                    End If

                    If EliminaFile(Sistema, TEMPFile.NomeTabella, TEMPFile.GGUIDRif, TEMPFile.Tipo, errore) = False Then
                        Return False
                    End If
                End If
            Next
            ' The list is cleared only after every file operation succeeded. After an early return
            ' the entries remain in ElencoTEMPFile.
            Tabella.ElencoTEMPFile.Clear()

            Dim Lista = New List(Of String)
            ' DocumentiInSospesoDaControllare is emptied before AggiornaQtaRigheDocumentoInSospeso
            ' and ControllaDocumentiInSospeso run.
            MMain.DB.DocumentiInSospesoDaControllare.Clear()
            'controllo i documenti in sospeso
            If ListaRigheDocConQtaDaAggiornare.Count > 0 Then
                ' AggiornaQtaRigheDocumentoInSospeso fills Lista, and each entry is then passed to
                ' ForzaAggiornaAnagrafica when a main form exists.
                If AggiornaQtaRigheDocumentoInSospeso(Sistema, ListaRigheDocConQtaDaAggiornare, Lista, errore) = False Then Return False
            End If

            If IsNothing(MMain.FM) = False Then
                For Each Anagrafica In Lista
                    MMain.FM.ForzaAggiornaAnagrafica(Anagrafica, errore)
                Next
            End If

            ' Rows in RigheEliminate still marked Deleted are skipped in both branches. Each
            ' remaining row's gguid goes to EliminaDefinitivamente when EliminazioneDefinitiva is
            ' set, and otherwise to EliminaPerCestino.
            If EliminazioneDefinitiva = True Then
                For Each Riga In Tabella.RigheEliminate
                    If Riga.RowState <> DataRowState.Deleted Then
                        ' The LUA scripts under "-22" run before each permanent removal, and any
                        ' failure stops the save before that row is removed.
                        If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(Tabella.NomeTabella & "-" & 22) Then
                            For Each Script In MMain.NT.Sistema.IndiceScriptLUA(Tabella.NomeTabella & "-" & 22)
                                CType(Script.Script.Globals.Item("tableview"), CLUA.TableView).Tabella = Tabella
                                CType(Script.Script.Globals.Item("datarow"), CLUA.DataRow).Riga = Riga

                                If MMain.LUA.Esegui(Script, errore, True) = False Then Return False
                            Next
                        End If

                        If EliminaDefinitivamente(Sistema, Tabella.NomeTabella, Riga("gguid"), errore) = False Then
                            Return False
                        End If

                        ' The LUA scripts under "-23" run after the removal; their failures are
                        ' only displayed.
                        If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(Tabella.NomeTabella & "-" & 23) Then
                            For Each Script In MMain.NT.Sistema.IndiceScriptLUA(Tabella.NomeTabella & "-" & 23)
                                CType(Script.Script.Globals.Item("tableview"), CLUA.TableView).Tabella = Tabella
                                CType(Script.Script.Globals.Item("datarow"), CLUA.DataRow).Riga = Riga

                                If MMain.LUA.Esegui(Script, errore, True) = False AndAlso IsNothing(MMain.FM) = False Then MMain.FM.VisualizzaErrore(errore.MessaggioErrore)
                            Next
                        End If
                    End If
                Next
            Else
                For Each Riga In Tabella.RigheEliminate
                    If Riga.RowState <> DataRowState.Deleted Then
                        If EliminaPerCestino(Sistema, Tabella.NomeTabella, Riga("gguid"), errore) = False Then
                            Return False
                        End If
                    End If
                Next
            End If

            'controllo la presenza di documenti in sospeso
            If ControllaDocumentiInSospeso(Sistema, errore) = False Then
                Return False
            End If

            'segno eventuali promemoria modificati
            If AggiornaPromemoria = True AndAlso IsNothing(MMain.FM) = False Then
                If MMain.FM.CNotifiche1.Aggiorna(errore) = False Then Return False
            End If

            ' Both steps are reached only on full success. MODATT is cleared and a new copy of the
            ' table is taken through CreaCopiaTabella.
            Tabella.MODATT = False
            Tabella.CreaCopiaTabella()

        Catch EX As Exception
            ' Any exception thrown inside the Try, from database calls, scripts or JSON parsing,
            ' ends the save with code E036 and the exception message. Writes done before it are
            ' kept.
            errore.CodiceErrore = "E036"
            errore.MessaggioErrore = EX.Message

            Return False
        End Try

        Return True
    End Function

End Class
