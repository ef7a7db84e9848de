' Permanently deletes a record and everything linked to it: pending-document rows, document-state
' fields, attached files, child rows in additional, row, extraction and split tables, and
' notifications. Each child is removed by calling EliminaDefinitivamente again, so whole trees are
' cleared. EliminaDefinitivamenteDaSQL runs a query, collects its gguid values, deletes each one,
' then checks pending documents once at the end. EliminaDefinitivamenteDaSQLLight passes each row
' of its query to EliminaDefinitivamenteLight instead. In cloud mode each deleted row is logged in
' lo_cleanbox by AggiungiACleanBOX. Every method resets the shared errore and returns False at the
' first failure, and steps already executed stay done.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend Class CDati

    '------------------------------------------------------------------------------------------------------------------------
    'funzione che elimina definitivamente una riga da una certa tabella
    '------------------------------------------------------------------------------------------------------------------------
    Public Function EliminaDefinitivamente(ByVal Sistema As CSistema, ByVal NomeTabella As String, ByVal GGUIDRiferimento As String, ByRef errore As CPocketSell.CErrore) As Boolean
        ' The error object is shared by reference through the whole recursive cascade, so it is
        ' cleared on entry and a failure anywhere leaves its code and message for the caller.
        errore.Reset()
        Try
            ' Doubling single quotes keeps the gguid inside the quoted string literal used by
            ' every query below.
            Dim GGUIDSQL As String = Replace(GGUIDRiferimento, "'", "''")
            'prima elimino tutte le tabelle collegate
            Dim TabellaDB As CTabellaDB
            TabellaDB = CreaCTabellaDB(Sistema, NomeTabella)
            'elimino tutto quello che c'è nella eventuale tabella di righe associate
            If Not EliminaRigaDocumentoInSospeso(Sistema, NomeTabella, GGUIDRiferimento, errore) Then
                Return False
            End If
            If Not IsNothing(TabellaDB) Then
                ' Only fields typed StatoDocumento are examined. Their JSON is stored in the
                ' column dat_<field name>.
                For Each campo As String In TabellaDB.ListaCampi
                    If TabellaDB.Campi(campo).TipoCampo = TipoCampo.StatoDocumento Then
                        Dim TabellaStati As DataTable = Sistema.Tabella("SELECT dat_" & campo & " FROM " & NomeTabella & " WHERE gguid='" & GGUIDSQL & "'")
                        If TabellaStati.Rows.Count > 0 Then
                            ' An empty string or "[]" means no state is recorded, so nothing is
                            ' restored.
                            If TabellaStati.Rows(0).Item("dat_" & campo) <> "" And TabellaStati.Rows(0).Item("dat_" & campo) <> "[]" Then
                                Dim oGGV As JObject
                                oGGV = JsonConvert.DeserializeObject(Of JObject)(TabellaStati.Rows(0).Item("dat_" & campo))
                                ' Moves listed under "M" are restored only when "E" equals 1. For
                                ' example, dat_stato = {"E":1,"M":[...]} calls MuoviStatiDocumento
                                ' with True and then blanks the field. A missing "E" key throws
                                ' and ends in E014.
                                If oGGV.Item("E").ToObject(Of Integer) = 1 Then
                                    'prima ripristino gli stati e li archivio (nel caso fossero serviti)
                                    If Not MuoviStatiDocumento(Sistema, NomeTabella, GGUIDRiferimento, oGGV.Item("M"), True, errore) Then
                                        Return False
                                    End If
                                    ' Blanking the field means a later call on the same row reads
                                    ' "" and does not restore the moves a second time.
                                    If Not Sistema.EseguiSQL("UPDATE " & NomeTabella & " SET dat_" & campo & "='' WHERE gguid='" & GGUIDSQL & "'", errore, "65") Then
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' Attached files are removed before the row itself is deleted.
            If Not EliminaFileDaRiga(Sistema, NomeTabella, GGUIDRiferimento, errore) Then Return False
            If Not Sistema.EseguiSQL("DELETE FROM " & NomeTabella & " WHERE gguid='" & GGUIDSQL & "'", errore, "68") Then
                Return False
            End If
            ' The cleanbox record is written only when Sistema.Cloud is set, after the row's
            ' DELETE has succeeded.
            If Sistema.Cloud Then
                If Not AggiungiACleanBOX(Sistema, NomeTabella, GGUIDRiferimento, errore) Then Return False
            End If
            ' Without a table definition there are no Parametri to tell which child tables exist,
            ' so the cascade stops here.
            If IsNothing(TabellaDB) Then Return True
            If TabellaDB.Parametri.ContainsKey("additionals_tables") Then
                'andare a cercare anche nelle tabelle aggiuntive
                Dim listadelle_addidional As JArray = CType(TabellaDB.Parametri("additionals_tables"), JArray)
                For Each addidional As JValue In listadelle_addidional
                    Dim tabellaAdd As DataTable = Sistema.Tabella("SELECT gguid FROM " & addidional.ToString() & " WHERE gguidp='" & GGUIDSQL & "'")
                    For Each rigaAdd As DataRow In tabellaAdd.Rows
                        ' Rows already marked Deleted in the loaded DataTable are skipped. Every
                        ' other row is deleted recursively, so its own children go too.
                        If rigaAdd.RowState <> DataRowState.Deleted Then
                            If Not DB.EliminaDefinitivamente(Sistema, addidional.ToString(), rigaAdd("gguid"), errore) Then Return False
                        End If
                    Next
                Next
            End If
            ' The detail table is named as the parent table plus NT.SuffissoRighe, for example a
            ' table name followed by that suffix. It is queried only if it exists.
            If DB.EsisteTabella(NomeTabella & NT.SuffissoRighe, Sistema) Then
                Dim TabellaRighe As DataTable = Sistema.Tabella("SELECT gguid FROM " & NomeTabella & NT.SuffissoRighe & " WHERE gguidp='" & GGUIDSQL & "'")
                For Each rigaRighe As DataRow In TabellaRighe.Rows
                    If rigaRighe.RowState <> DataRowState.Deleted Then
                        If Not DB.EliminaDefinitivamente(Sistema, NomeTabella & NT.SuffissoRighe, rigaRighe("gguid"), errore) Then Return False
                    End If
                Next
            End If
            ' Each extraction entry names its target table in "TO". Targets missing from
            ' Sistema.ListaTabelle are ignored.
            If TabellaDB.Parametri.ContainsKey("extractions") Then
                For Each extractionParam As JObject In TabellaDB.Parametri("extractions")
                    If Sistema.ListaTabelle.Contains(extractionParam("TO").ToString()) Then
                        Dim TabellaExtraction As DataTable = Sistema.Tabella("SELECT gguid FROM " & extractionParam("TO").ToString() & " WHERE gguidp='" & GGUIDSQL & "'")
                        For Each rigaExtraction As DataRow In TabellaExtraction.Rows
                            If rigaExtraction.RowState <> DataRowState.Deleted Then
                                If Not DB.EliminaDefinitivamente(Sistema, extractionParam("TO").ToString(), rigaExtraction("gguid"), errore) Then Return False
                            End If
                        Next
                    End If
                Next
            End If

            If TabellaDB.Parametri.ContainsKey("SPLIT") Then
                'eliminazione a cascata di tutti i record che hanno GGUIDP pari al GGUIDRiferimento

                For Each extractionParam As JObject In TabellaDB.Parametri("SPLIT")
                    ' For SPLIT entries the target table is read from DAT.TAA. Unlike the loops
                    ' above, there is no RowState check here.
                    Dim param As JObject = extractionParam("DAT")
                    If Sistema.ListaTabelle.Contains(param("TAA").ToString()) Then
                        Dim TabellaExtraction As DataTable = Sistema.Tabella("SELECT gguid FROM " & param("TAA").ToString() & " WHERE gguidp='" & GGUIDSQL & "'")
                        For Each rigaExtraction As DataRow In TabellaExtraction.Rows
                            If Not DB.EliminaDefinitivamente(Sistema, param("TAA").ToString(), rigaExtraction("gguid"), errore) Then Return False
                        Next
                    End If
                Next
            End If

            ' Notifications are linked by gguidp like other children. Each is deleted through the
            ' same method, so it in turn searches for its own linked notifications.
            Dim TabellaNotifiche As DataTable = Sistema.Tabella("SELECT gguid FROM so_notifications WHERE gguidp='" & GGUIDSQL & "'")
            Dim BooNotifiche As Boolean = True
            For Each rigaNotifiche As DataRow In TabellaNotifiche.Rows
                BooNotifiche = True
                If Not DB.EliminaDefinitivamente(Sistema, "so_notifications", rigaNotifiche("gguid"), errore) Then Return False
            Next
            If BooNotifiche Then
                If Not IsNothing(FM) Then
                    If Not FM.CNotifiche1.Aggiorna(errore) Then Return False
                End If
            End If

        Catch ex As Exception
            ' Any exception, including JSON parse errors or casts on Parametri, is turned into
            ' code E014 with the exception's message.
            errore.CodiceErrore = "E014"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    'elimina sia dalla tabella che dalla tabella sqllite
    '------------------------------------------------------------------------------------------------------------------------
    'Lancio la query che mi deve restituire una tabella. 
    'elimino definitivamente i record che ho trovato
    '------------------------------------------------------------------------------------------------------------------------
    Public Function EliminaDefinitivamenteDaSQLLight(ByVal Sistema As CSistema, ByVal StringaSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim tabella As DataTable
            tabella = Sistema.Tabella(StringaSQL)
            ' The table name is taken from the DataTable that Sistema.Tabella returns. The query
            ' must therefore produce a table named after the real table and must include a gguid
            ' column.
            Dim NomeTabella As String = tabella.TableName
            For Each rigaTabella As DataRow In tabella.Rows
                If Not EliminaDefinitivamenteLight(Sistema, NomeTabella, rigaTabella.Item("gguid"), errore) Then
                    Return False
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E015B"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    'funzione che elimina definitivamente una riga da una certa tabella
    '------------------------------------------------------------------------------------------------------------------------
    Public Function EliminaDefinitivamenteDaSQL(ByVal Sistema As CSistema, ByVal StringaSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean
        ' The catch block reports E015. Failures from the inner calls keep the code those calls
        ' set.
        errore.Reset()
        Try
            Dim ListaGGUID As New List(Of String)
            Dim ListaLampo As New List(Of DataRow) 'righe con lampadine da spegnere
            Dim tabella As DataTable
            tabella = Sistema.Tabella(StringaSQL)
            For Each rigaTabella As DataRow In tabella.Rows
                ' Rows from a query without a gguid column are not collected, so nothing is
                ' deleted for them.
                If rigaTabella.Table.Columns.Contains("gguid") Then
                    ListaGGUID.Add(rigaTabella("gguid"))
                End If
                If rigaTabella.Table.Columns.Contains("dsc") And rigaTabella.Table.Columns.Contains("dsp") Then
                    If rigaTabella("dsc") <> "" Or rigaTabella("dsp") <> "" Then
                        ListaLampo.Add(rigaTabella)
                    End If
                End If
            Next
            Dim NomeTabella As String = tabella.TableName
            DB.DocumentiInSospesoDaControllare.Clear()
            ' All gguid values are gathered before any deletion starts. The loop therefore works
            ' on a fixed list while the cascading deletes change the database.
            For Each Riga As String In ListaGGUID
                If Not EliminaDefinitivamente(Sistema, NomeTabella, Riga, errore) Then
                    Return False
                End If
            Next
            If Not ControllaDocumentiInSospeso(Sistema, errore) Then Return False

        Catch ex As Exception
            errore.CodiceErrore = "E015"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Records a deleted row in lo_cleanbox with a new GUID, the id from NT.NTID(), arc 0, the
    ''' current user in ut, an empty uta, and the table name and gguid of the deleted row.
    ''' </summary>
    Public Function AggiungiACleanBOX(ByVal Sistema As CSistema, ByVal NomeTabella As String, ByVal GGUIDRiferimento As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim StringaSQL As String
            StringaSQL = "INSERT INTO lo_cleanbox("
            StringaSQL = StringaSQL & "gguid,"
            StringaSQL = StringaSQL & "tid,"
            StringaSQL = StringaSQL & "arc,"
            StringaSQL = StringaSQL & "ut,"
            StringaSQL = StringaSQL & "uta,"
            StringaSQL = StringaSQL & "tablename,"
            StringaSQL = StringaSQL & "gguidrif,"

            StringaSQL = Mid(StringaSQL, 1, Len(StringaSQL) - 1) & ")"
            StringaSQL = StringaSQL & " VALUES('" & Guid.NewGuid.ToString() & "',"
            ' The id from NT.NTID() is inserted without quotes, while the other text values have
            ' single quotes doubled.
            StringaSQL = StringaSQL & NT.NTID() & ","
            StringaSQL = StringaSQL & "0,"
            StringaSQL = StringaSQL & "'" & Replace(Sistema.NomeUtente, "'", "''") & "',"
            StringaSQL = StringaSQL & "'',"
            StringaSQL = StringaSQL & "'" & Replace(NomeTabella, "'", "''") & "',"
            StringaSQL = StringaSQL & "'" & Replace(GGUIDRiferimento, "'", "''") & "',"

            StringaSQL = Mid(StringaSQL, 1, Len(StringaSQL) - 1) & ")"
            If Not Sistema.EseguiSQL(StringaSQL, errore, "66") Then
                Return False
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E016"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
