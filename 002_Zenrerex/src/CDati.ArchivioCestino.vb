' Marks a record and its dependent rows as archived, restored from the trash or trashed, either by
' changing flag values on an in-memory IDettaglio or by running UPDATE statements against the
' database. The IDettaglio-based archive and trash methods wrap their flag changes between pre and
' post hooks, looked up by table name, a dash and the script type, first in IndiceScript and then
' in IndiceScriptLUA. Any hook returning False stops the operation at once. Every method resets
' the shared error object on entry, returns False on failure, and turns any exception into one of
' the codes E007 to E010.
Imports System.Data.SqlClient

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend Class CDati

    ''' <summary>
    ''' Writes NumeroArchivio into the "arc" field of the main record and of every live row of each
    ''' additional table, between the PreArchiviazioneScheda and PostArchiviazioneScheda hooks. It
    ''' makes no database call of its own, so the post hooks see the new values before anything is
    ''' stored.
    ''' </summary>
    Public Function InserisciInArchivio(Sistema As CSistema, ByVal Dettaglio As IDettaglio, ByVal NumeroArchivio As Integer, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try
            ' _____ SCRIPT LUA IA FL30
            If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneScheda) Then
                ' The key is checked in Sistema.IndiceScript, but the script is fetched and run
                ' through MMain.NT.Sistema.IndiceScript.
                If MMain.NT.Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneScheda).Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, errore) = False Then
                    Return False
                End If
            End If
            ' _____ SCRIPT LUA LA IA FL30
            If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneScheda) Then
                For Each s In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneScheda)
                    ' Before each Lua script runs, its global "dataview" is pointed at this
                    ' detail, so the script reads and edits this same record.
                    CType(s.Script.Globals.Item("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                    If MMain.LUA.Esegui(s, errore, False) = False Then
                        Return False
                    End If
                Next
            End If
            Dettaglio.ElencoCampi("arc").ValoreCampo = NumeroArchivio
            ' Loops over a copy of the keys, so the dictionary itself is not being enumerated
            ' while its entries are changed.
            Dim lstTabelleAggiuntive = New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
            For Each nomeTabellaAggiuntiva As String In lstTabelleAggiuntive
                Dettaglio.TabelleAggiuntive(nomeTabellaAggiuntiva).ValoreARC = NumeroArchivio
                For Each r As DataRow In Dettaglio.TabelleAggiuntive(nomeTabellaAggiuntiva).TabellaDati.Rows
                    ' Rows in the Deleted state are skipped, because reading or writing their
                    ' current values throws.
                    If r.RowState = DataRowState.Deleted Then Continue For
                    ' Each touched row also gets NN set to True. Every row loop in this file pairs
                    ' NN with the flag it changes.
                    r.Item("NN") = True
                    r("arc") = NumeroArchivio
                Next
            Next


            ' _____ SCRIPT LUA IA FL31
            If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneScheda) Then
                If Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneScheda).Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, errore) = False Then
                    Return False
                End If
            End If
            ' _____ SCRIPT LUA LA IA FL31
            If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneScheda) Then
                For Each s In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneScheda)
                    CType(s.Script.Globals.Item("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                    If MMain.LUA.Esegui(s, errore, False) = False Then
                        Return False
                    End If
                Next
            End If
        Catch ex As Exception
            ' Values already assigned before the exception are not rolled back.
            errore.CodiceErrore = "E007"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Sets "eli" back to 0 on the main record, on every live row of the additional tables and on
    ''' every live row of the Ripartitori tables. No hooks run, and nothing is written to the
    ''' database here.
    ''' </summary>
    Public Function RipristinaDaCestino(ByVal Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try
            Dettaglio.ElencoCampi("eli").ValoreCampo = 0
            Dim lstTabelleAggiuntive = New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
            For Each nomeTabellaAggiuntiva As String In lstTabelleAggiuntive
                Dettaglio.TabelleAggiuntive(nomeTabellaAggiuntiva).ValoreELI = 0
                For Each r As DataRow In Dettaglio.TabelleAggiuntive(nomeTabellaAggiuntiva).TabellaDati.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    r.Item("NN") = True
                    r("eli") = 0
                Next
            Next

            ' Unlike archiving, the Ripartitori rows are reached here through CTabella1.
            For Each Ripartitore In Dettaglio.Ripartitori
                For Each r As DataRow In Ripartitore.CTabella1.TabellaDati.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    r.Item("NN") = True
                    r("eli") = 0
                Next
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E008"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Restores a record straight in the database. It sets tid, ut and eli=0 first on the main row,
    ''' matched by gguid, and then on child rows matched by gguidp in several places: the additional
    ''' tables, the rows table, the extraction targets and the split targets. Each UPDATE passes its
    ''' own code, 46 to 50, to EseguiSQL. The first failure returns False, and updates already run
    ''' stay applied.
    ''' </summary>
    Public Function RipristinaDaCestino(Sistema As CSistema, ByVal NomeTabella As String, GGUIDRiferimento As String, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try

            Dim Tabella = CreaCTabellaDB(Sistema, NomeTabella)
            ' Doubles apostrophes for the SQL string literal. For example, a'b becomes a''b.
            Dim gguidSQL As String = Replace(GGUIDRiferimento, "'", "''")

            If Sistema.EseguiSQL("UPDATE " & NomeTabella & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',eli=0 WHERE gguid='" & gguidSQL & "'", errore, "47", False) = False Then Return False
            If Tabella.Parametri.ContainsKey("additionals_tables") Then
                ' additionals_tables is read as a JArray of string values. Each JValue's ToString
                ' gives a bare table name.
                Dim listaTabelleAggiuntive As JArray = Tabella.Parametri("additionals_tables")
                For Each nomeTabellaAggiuntiva As JValue In listaTabelleAggiuntive
                    If Sistema.EseguiSQL("UPDATE " & nomeTabellaAggiuntiva.ToString & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',eli=0 WHERE gguidp='" & gguidSQL & "'", errore, "48", False) = False Then Return False
                Next
            End If
            ' The rows table is the main table name followed by MMain.NT.SuffissoRighe. It is
            ' updated only if that table exists.
            If MMain.DB.EsisteTabella(NomeTabella & MMain.NT.SuffissoRighe, Sistema) Then
                If Sistema.EseguiSQL("UPDATE " & NomeTabella & MMain.NT.SuffissoRighe & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',eli=0 WHERE gguidp='" & gguidSQL & "'", errore, "46", False) = False Then Return False
            End If
            If Tabella.Parametri.ContainsKey("extractions") Then
                ' Each extraction's "TO" table is updated only if it appears in
                ' Sistema.ListaTabelle. Otherwise it is skipped without error.
                For Each extraction As JObject In CType(Tabella.Parametri("extractions"), IEnumerable)
                    If Sistema.ListaTabelle.Contains(extraction("TO").ToString) Then
                        If Sistema.EseguiSQL("UPDATE " & extraction("TO").ToString & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',eli=0 WHERE gguidp='" & gguidSQL & "'", errore, "49", False) = False Then Return False
                    End If
                Next
            End If
            If Tabella.Parametri.ContainsKey("SPLIT") Then
                For Each split As JObject In CType(Tabella.Parametri("SPLIT"), IEnumerable)
                    ' Split targets come from the nested DAT object's TAA entry, with the same
                    ' ListaTabelle check as above.
                    Dim dat As JObject = split("DAT")
                    If Sistema.ListaTabelle.Contains(dat("TAA").ToString) Then
                        If Sistema.EseguiSQL("UPDATE " & dat("TAA").ToString & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',eli=0 WHERE gguidp='" & gguidSQL & "'", errore, "50", False) = False Then Return False
                        ' When MMain.FM exists, each restored split target is forced to refresh
                        ' through ForzaAggiornaAnagrafica. Without it, the refresh is skipped.
                        If IsNothing(MMain.FM) = False Then
                            If MMain.FM.ForzaAggiornaAnagrafica(dat("TAA").ToString, errore) = False Then Return False
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E009"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Trashes a record. It runs the PreCestinoScheda hooks, sets "eli" to 1 in memory as the
    ''' restore does in reverse, and then calls the database overload. It then removes the record's
    ''' notifications, deletes its panels and runs the PostCestinoScheda hooks. A failure at any
    ''' step stops the rest, but earlier steps stay done.
    ''' </summary>
    Public Function EliminaPerCestino(Sistema As CSistema, ByRef Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try
            ' _____ SCRIPT LUA IA FL5
            If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreCestinoScheda) Then
                If Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreCestinoScheda).Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, errore) = False Then
                    Return False
                End If
            End If
            ' _____ SCRIPT LUA LA IA FL5
            If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreCestinoScheda) Then
                For Each s In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PreCestinoScheda)
                    CType(s.Script.Globals.Item("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                    If MMain.LUA.Esegui(s, errore, False) = False Then
                        Return False
                    End If
                Next
            End If

            Dettaglio.ElencoCampi("eli").ValoreCampo = 1
            Dim lstTabelleAggiuntive = New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
            For Each nomeTabellaAggiuntiva As String In lstTabelleAggiuntive
                Dettaglio.TabelleAggiuntive(nomeTabellaAggiuntiva).ValoreELI = 1
                For Each r As DataRow In Dettaglio.TabelleAggiuntive(nomeTabellaAggiuntiva).TabellaDati.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    r.Item("NN") = True
                    r("eli") = 1
                Next
            Next

            For Each Ripartitore In Dettaglio.Ripartitori
                For Each r As DataRow In Ripartitore.CTabella1.TabellaDati.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    r.Item("NN") = True
                    r("eli") = 1
                Next
            Next

            ' Elimino gli avvisi/notifiche
            If Dettaglio.ElencoCampi("gguid").ValoreCampo <> "" Then

                ' The pending-document list is cleared first, so the check that follows does not
                ' start from entries left by an earlier operation.
                MMain.DB.DocumentiInSospesoDaControllare.Clear()
                If EliminaPerCestino(Sistema, Dettaglio.NomeTabella, Dettaglio.ElencoCampi("gguid").ValoreCampo, errore) = False Then Return False
                If ControllaDocumentiInSospeso(Sistema, errore) = False Then Return False

            End If

            ' Finds notifications whose gguidp is this record's gguid. Appending an empty string
            ' turns a Nothing value into an empty string before the apostrophes are escaped.
            Dim tabNotifications As DataTable = Sistema.Tabella("SELECT gguid FROM so_notifications WHERE gguidp='" & Replace(Dettaglio.ElencoCampi("gguid").ValoreCampo & "", "'", "''") & "'")
            ' flagNotifiche starts True and nothing sets it to False. So the refresh below runs
            ' whenever MMain.FM exists, whether or not any notification was found.
            Dim flagNotifiche As Boolean = True
            For Each riga As DataRow In tabNotifications.Rows
                flagNotifiche = True
                ' Each notification is removed by its own gguid. The first failure returns False,
                ' leaving earlier deletions done.
                If MMain.DB.EliminaDefinitivamenteLight(Sistema, "so_notifications", riga("gguid"), errore) = False Then Return False
            Next
            If flagNotifiche = True Then
                If IsNothing(MMain.FM) = False Then
                    If MMain.FM.CNotifiche1.Aggiorna(errore) = False Then Return False
                End If
            End If

            ' ______ ELIMINAZIONE PANNELLI
            For Each p In Dettaglio.ListaPannelli
                ' Each panel gets its own CZenrerex.CError. On failure, that error's Message is
                ' copied into errore under code P-EX-SAVE, and the remaining panels are not
                ' processed.
                Dim errore2 As New CZenrerex.CError
                If p.Delete(errore2) = False Then
                    errore.CodiceErrore = "P-EX-SAVE"
                    errore.MessaggioErrore = errore2.Message
                    Return False
                End If
            Next

            ' _____ SCRIPT LUA AL FL6
            If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostCestinoScheda) Then
                ' The post hooks run only after the flags, notifications and panels have all been
                ' handled.
                If Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostCestinoScheda).Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, errore) = False Then
                    Return False
                End If
            End If
            ' _____ SCRIPT LUA LA IA FL6
            If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostCestinoScheda) Then
                For Each s In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.PostCestinoScheda)
                    CType(s.Script.Globals.Item("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                    If MMain.LUA.Esegui(s, errore, False) = False Then
                        Return False
                    End If
                Next
            End If

        Catch ex As Exception
            ' Exceptions from hooks, SQL or panel deletion all surface here as E010 with the
            ' exception's message.
            errore.CodiceErrore = "E010"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function

End Class
