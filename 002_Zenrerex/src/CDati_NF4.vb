Imports Newtonsoft.Json.Linq
#Disable Warning BC42016 ' Conversione implicita da "Single" a "Integer".
#Disable Warning BC42016 ' Conversione implicita da "Integer" a "Single".
#Disable Warning BC42016 ' Conversione implicita da "Integer" a "Single".

Partial Friend Class CDati


    ''' <summary>
    ''' Recomputes the dsq1/dsq2 flags of every header queued in DocumentiInSospesoDaControllare. It
    ''' compares the GU quantities in the dsp of each live detail row with that row's own quantity
    ''' column. Changed flags are written back, arc is set or zeroed according to the queued Lav
    ''' value, and FM.AggiornaAnagrafiche receives the re-read header. Returns False with the
    ''' EseguiSQL error, or with E011 on an exception.
    ''' </summary>
    Public Function ControllaDocumentiInSospeso(ByVal Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' Loops over a copy of the keys rather than enumerating the dictionary itself; each
            ' entry is then read by key inside the loop.
            Dim ListaTabelleDocumentiInSospeso As New List(Of String)(DocumentiInSospesoDaControllare.Keys)
            ' Each queued value is the five-element array built in EliminaRigaDocumentoInSospeso,
            ' read by index below: header table (tap), header gguid, detail table (NT), ARC and
            ' LV.
            For Each NomeTabella As String In ListaTabelleDocumentiInSospeso
                'ricalcolo i totali

                Dim TipoDocumento As String = DocumentiInSospesoDaControllare(NomeTabella)(0)
                Dim gguidp As String = NT.CONVAP(DocumentiInSospesoDaControllare(NomeTabella)(1))
                Dim anagrafica As String = DocumentiInSospesoDaControllare(NomeTabella)(2)
                Dim arc As Integer = DocumentiInSospesoDaControllare(NomeTabella)(3)
                Dim Lav As Integer = DocumentiInSospesoDaControllare(NomeTabella)(4)

                ' Entries whose header or detail table is not in Sistema.ListaTabelle are skipped,
                ' but they are still dropped by the Clear at the end.
                If Sistema.ListaTabelle.Contains(TipoDocumento) = False OrElse Sistema.ListaTabelle.Contains(anagrafica) = False Then Continue For

                ' The stored flags are read only to compare them with the recomputed ones; a
                ' header with no row here is left untouched.
                Dim dtControllo As DataTable = Sistema.Tabella("SELECT dsq1,dsq2 from " & TipoDocumento & " WHERE gguid='" & gguidp & "'")
                If dtControllo.Rows.Count > 0 Then


                    Dim dsq1 As Single = dtControllo.Rows(0)("dsq1")
                    Dim dsq2 As Single = dtControllo.Rows(0)("dsq2")

                    ' Both flags start at 1. A short, empty or unlinked detail row drops them to
                    ' 0, and a row whose quantity column is not positive replaces them with its
                    ' positive sums; a header with no live detail rows keeps 1/1.
                    Dim Q1 As Single = 1
                    Dim Q2 As Single = 1


                    ' CreaCTabellaDB is called with the header table; its return value is not used
                    ' here.
                    CreaCTabellaDB(Sistema, TipoDocumento)

                    ' Only detail rows of this header that still have eli=0 are considered.
                    Dim dtDettaglio As DataTable = Sistema.Tabella("SELECT * FROM " & anagrafica & " WHERE gguidp='" & gguidp & "' AND eli=0")
                    For Each dr As DataRow In dtDettaglio.Rows
                        If dr.RowState <> DataRowState.Deleted Then

                            ' A row with an empty dsp has no source quantities, so both flags
                            ' become 0 and the scan stops at once.
                            If dr("dsp") <> "" Then
                                Dim XRiga As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(dr("dsp"))
                                Dim XGrigliaPosizione As JArray = XRiga("GU")
                                Dim q1Riga As Single = 0
                                Dim q2Riga As Single = 0

                                ' "C" holds the name of the detail column that carries the row's
                                ' quantity, which is compared with the GU sums.
                                Dim CampoID As String = XRiga("C").ToString


                                ' Each GU entry carries a Q1 and a Q2, and these are summed per
                                ' row.
                                If XGrigliaPosizione.Count > 0 Then

                                    For Each xDettaglioPosizione As JObject In XGrigliaPosizione
                                        q1Riga += CSng(xDettaglioPosizione.Item("Q1"))
                                        q2Riga += CSng(xDettaglioPosizione.Item("Q2"))
                                    Next

                                    ' Example: quantity 10 with GU Q1 values 4 and 6 gives q1Riga
                                    ' 10, which is not below 10, so Q1 keeps its value. Q2 values
                                    ' 3 and 2 give 5, which is below 10, so Q2 becomes 0; the scan
                                    ' continues because Q1 is still set.
                                    If dr.Item(CampoID) > 0 Then
                                        If q1Riga < dr.Item(CampoID) And dr.Item(CampoID) > 0 Then
                                            Q1 = 0
                                        End If
                                        If q2Riga < dr.Item(CampoID) And dr.Item(CampoID) > 0 Then
                                            Q2 = 0
                                        End If
                                    Else
                                        ' When the quantity column is zero or negative, a positive
                                        ' sum is copied into the flag instead of being compared,
                                        ' so the flag can end up holding a quantity rather than 1.
                                        If q1Riga > 0 Then
                                            Q1 = q1Riga
                                        End If
                                        If q2Riga > 0 Then
                                            Q2 = q2Riga
                                        End If

                                    End If

                                    ' Once both flags are 0 no later row can raise them through
                                    ' the comparison branch, so the remaining rows are skipped.
                                    If Q1 = 0 And Q2 = 0 Then Exit For

                                Else
                                    ' An empty GU list means the row has no source entries, so it
                                    ' counts as not covered.
                                    Q1 = 0
                                    Q2 = 0
                                    Exit For
                                End If
                            Else
                                Q1 = 0
                                Q2 = 0
                                Exit For
                            End If
                        End If
                    Next

                    'aggiorno le HTESTA
                    If Q1 <> dsq1 Or Q2 <> dsq2 Then
                        ' The header is written only when either flag changed, and tid and ut are
                        ' stamped with it. Any SQL failure returns False at once, which leaves the
                        ' queue uncleared.
                        If Sistema.EseguiSQL("UPDATE " & TipoDocumento & " SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(Sistema.NomeUtente) & "',dsq1=" & Q1.ToString & ",dsq2=" & Q2.ToString & " WHERE gguid='" & gguidp & "'", errore, "56", False) = False Then Return False
                        'aggiorno anche arc

                        If arc <> -1 Then
                            ' Lav picks which flag governs arc: 1 uses Q1 and 2 uses Q2. A nonzero
                            ' flag restores the queued arc value, while zero sets arc to 0. Any
                            ' other Lav leaves arc alone but still triggers the refresh below.
                            If Lav = 1 Then

                                If Q1 <> 0 Then
                                    If Sistema.EseguiSQL("UPDATE " & TipoDocumento & " SET arc=" & arc.ToString & " WHERE gguid='" & gguidp & "'", errore, "52", False) = False Then Return False

                                Else
                                    If Sistema.EseguiSQL("UPDATE " & TipoDocumento & " SET arc=0 WHERE gguid='" & gguidp & "'", errore, "51", False) = False Then Return False
                                End If

                            ElseIf Lav = 2 Then
                                If Q2 <> 0 Then
                                    If Sistema.EseguiSQL("UPDATE " & TipoDocumento & " SET arc=" & arc.ToString & " WHERE gguid='" & gguidp & "'", errore, "53", False) = False Then Return False

                                Else
                                    If Sistema.EseguiSQL("UPDATE " & TipoDocumento & " SET arc=0 WHERE gguid='" & gguidp & "'", errore, "54", False) = False Then Return False

                                End If
                            End If

                            'se abilito l'update forzato vado a forzare anche l'aggiornamento dell'update della anagrafica abbinata
                            'evento importante
                            Dim dtEvento As DataTable = Sistema.Tabella("SELECT * FROM " & TipoDocumento & " WHERE gguid='" & gguidp & "'")
                            ' The header is re-read after the updates, so FM.AggiornaAnagrafiche
                            ' receives the new dsq1, dsq2 and arc values.
                            If dtEvento.Rows.Count > 0 Then
                                If FM.AggiornaAnagrafiche(TipoDocumento, dtEvento.Rows(0), errore) = False Then Return False
                            End If
                        End If
                    End If

                End If


            Next
            ' Reached only when every entry was handled; an early False return or an exception
            ' leaves the queue as it was, so the entries can be checked again.
            DocumentiInSospesoDaControllare.Clear()

        Catch ex As Exception
            ' Any exception in the loop is reported as E011 with its message.
            errore.CodiceErrore = "E011"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Soft-deletes a record (eli=1) together with everything attached to it. Before that, it
    ''' unlinks the record from the rows it is linked to through dsc/dsp and reverses its applied
    ''' document-state moves. Linked headers are only queued here; their flags are recomputed by
    ''' ControllaDocumentiInSospeso, which this method does not call.
    ''' </summary>
    Public Function EliminaPerCestino(ByVal Sistema As CSistema, ByVal NomeTabella As String, ByVal GGUIDRiferimento As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' The table description decides which state fields and which related tables
            ' (additionals_tables, extractions, SPLIT) are touched.
            Dim c As CDati.CTabellaDB = CreaCTabellaDB(Sistema, NomeTabella)

            'SE è uno stato documento riporto indietro le quantita'

            If EliminaRigaDocumentoInSospeso(Sistema, NomeTabella, GGUIDRiferimento, errore) = False Then Return False

            For Each MyKey In c.ListaCampi
                ' For each StatoDocumento field, the JSON in dat_<field> tells whether its moves
                ' were applied ("E"=1) and lists them in "M".
                If c.Campi(MyKey).TipoCampo = CDati.TipoCampo.StatoDocumento Then
                    Dim dtDoc As DataTable = Sistema.Tabella("SELECT dat_" & MyKey & " FROM " & NomeTabella & " WHERE gguid='" & GGUIDRiferimento & "'")
                    If dtDoc.Rows.Count > 0 Then
                        If dtDoc.Rows(0)("dat_" & MyKey) <> "" Then
                            Dim stato As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(dtDoc.Rows(0)("dat_" & MyKey))
                            Dim eliminato As Integer = stato("E").ToObject(Of Integer)
                            If eliminato = 1 Then
                                ' The moves are replayed with True and then the field is emptied,
                                ' so deleting the same record again finds an empty field and does
                                ' not reverse them twice.
                                If MuoviStatiDocumento(Sistema, NomeTabella, GGUIDRiferimento, stato("M"), True, errore) = False Then Return False
                                If Sistema.EseguiSQL("UPDATE " & NomeTabella & " SET dat_" & MyKey & "='' WHERE gguid='" & GGUIDRiferimento & "'", errore, "55", False) = False Then Return False
                            End If
                        End If
                    End If
                End If
            Next
            ' Marks the record itself deleted; tid and ut are stamped as in the other updates in
            ' this file.
            If Sistema.EseguiSQL("UPDATE " & NomeTabella & " SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(Sistema.NomeUtente) & "',eli=1 WHERE gguid='" & GGUIDRiferimento & "'", errore, "58", False) = False Then Return False

            If c.Parametri.ContainsKey("additionals_tables") = True Then
                Dim at As JArray = c.Parametri("additionals_tables")
                ' Each name in additionals_tables is a table whose rows point to the record
                ' through gguidp, and those rows are flagged too.
                For Each TabellaAggiuntiva As JValue In at
                    If Sistema.EseguiSQL("UPDATE " & TabellaAggiuntiva.ToString & " SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(Sistema.NomeUtente) & "',eli=1 WHERE gguidp='" & GGUIDRiferimento & "'", errore, "57", False) = False Then Return False
                Next
            End If

            ' The rows table, named by the table name plus NT.SuffissoRighe, is updated only if it
            ' exists.
            If MMain.DB.EsisteTabella(NomeTabella & NT.SuffissoRighe, Sistema) Then
                If Sistema.EseguiSQL("UPDATE " & NomeTabella & NT.SuffissoRighe & " SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(Sistema.NomeUtente) & "',eli=1 WHERE gguidp='" & GGUIDRiferimento & "'", errore, "59", False) = False Then Return False
            End If


            If c.Parametri.ContainsKey("extractions") = True Then
                For Each extraction As JObject In c.Parametri("extractions")
                    ' Extraction targets are soft-deleted only when Sistema knows the table, so a
                    ' missing target is skipped without error.
                    If Sistema.ListaTabelle.Contains(extraction("TO").ToString) Then
                        If Sistema.EseguiSQL("UPDATE " & extraction("TO").ToString & " SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(Sistema.NomeUtente) & "',eli=1 WHERE gguidp='" & GGUIDRiferimento & "'", errore, "61", False) = False Then Return False
                    End If
                Next
            End If

            If c.Parametri.ContainsKey("SPLIT") = True Then
                For Each split As JObject In c.Parametri("SPLIT")
                    Dim dat As JObject = split("DAT")
                    ' SPLIT targets come from each entry's DAT.TAA and follow the same rule as
                    ' extractions.
                    If Sistema.ListaTabelle.Contains(dat("TAA").ToString) Then
                        If Sistema.EseguiSQL("UPDATE " & dat("TAA").ToString & " SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(Sistema.NomeUtente) & "',eli=1 WHERE gguidp='" & GGUIDRiferimento & "'", errore, "60", False) = False Then Return False
                        ' When FM is Nothing, the refresh of the split table is skipped but the
                        ' deletion stands.
                        If Not IsNothing(FM) Then
                            If FM.ForzaAggiornaAnagrafica(dat("TAA").ToString, errore) = False Then Return False
                        End If
                    End If
                Next
            End If
            ' Notifications attached to the record are removed physically, not flagged, one at a
            ' time through EliminaDefinitivamenteLight.
            Dim dtNotifiche As DataTable = Sistema.Tabella("SELECT gguid FROM so_notifications WHERE gguidp='" & GGUIDRiferimento & "'")
            Dim DaAggiornareNotifiche As Boolean = True
            For Each drNotifica As DataRow In dtNotifiche.Rows
                DaAggiornareNotifiche = True
                If DB.EliminaDefinitivamenteLight(Sistema, "so_notifications", drNotifica("gguid"), errore) = False Then Return False
            Next
            If DaAggiornareNotifiche = True Then
                ' The notification list is refreshed only when FM exists.
                If Not IsNothing(FM) Then
                    If FM.CNotifiche1.Aggiorna(errore) = False Then Return False
                End If
            End If
        Catch ex As Exception
            ' Exceptions anywhere in the cascade are reported as E012; updates already executed
            ' stay in place.
            errore.CodiceErrore = "E012"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Removes the record's gguid from the GU lists of the rows it is linked to. Its dsp entries
    ''' point to rows whose dsc lists it, and its dsc entries point to rows whose dsp lists it.
    ''' Those rows get dsq1/dsq2 recomputed, and their headers are queued in
    ''' DocumentiInSospesoDaControllare for ControllaDocumentiInSospeso.
    ''' </summary>
    Public Function EliminaRigaDocumentoInSospeso(ByVal Sistema As CSistema, ByVal NomeTabella As String, ByVal GGUIDRiferimento As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try

            ' Only a record with a non-empty dsc or dsp is read; otherwise the loop body never
            ' runs and True is returned.
            Dim dtDocumento As DataTable = Sistema.Tabella("SELECT tap,dsc,dsp,gguidp FROM " & NomeTabella & " WHERE gguid='" & NT.CONVAP(GGUIDRiferimento) & "' and (dsc <> '' OR dsp <>'')")

            For Each drDocumento As DataRow In dtDocumento.Rows

                ' The dsp side is handled first: each GU entry names a linked row by "G", looked
                ' up in the table given by the descriptor's "NT".
                Dim Descrittore As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(drDocumento("dsp"))
                'qui devo cercare il padre in dsc

                If IsNothing(Descrittore) = False Then
                    Dim ARC As Integer = Descrittore.Item("ARC")
                    Dim LV As String = Descrittore.Item("LV").ToObject(Of Integer)
                    Dim XGrigliaPosizione As JArray = Descrittore.Item("GU")

                    ' Skipped when there is no GU list or the descriptor's table is unknown to
                    ' Sistema.
                    If IsNothing(XGrigliaPosizione) = False AndAlso Sistema.ListaTabelle.Contains(Descrittore.Item("NT").ToString) Then
                        For Each xDettaglioPosizione As JObject In XGrigliaPosizione

                            ' Linked rows that are already deleted (eli not 0) are ignored.
                            Dim drPadriRiga As DataTable = Sistema.Tabella("SELECT * FROM " & Descrittore.Item("NT").ToString & " WHERE gguid='" & NT.CONVAP(xDettaglioPosizione.Item("G").ToString) & "' and eli=0")
                            If drPadriRiga.Rows.Count > 0 Then 'padre esiste
                                Dim TrovatoDsc As Boolean = False
                                Dim DescrittorePadre As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(drPadriRiga.Rows(0)("dsc"))
                                If IsNothing(DescrittorePadre) = False Then
                                    Dim xGrigliaPadre As JArray = DescrittorePadre.Item("GU")
                                    If IsNothing(xGrigliaPadre) = False Then
                                        ' Only the first entry matching the record's gguid is
                                        ' removed; Exit For also stops enumerating the JArray
                                        ' right after it has been changed.
                                        For Each xRigaPadre As JObject In xGrigliaPadre
                                            If xRigaPadre.Item("G").ToString = GGUIDRiferimento Then
                                                xGrigliaPadre.Remove(xRigaPadre)
                                                TrovatoDsc = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' The update targets the table named in the GU entry itself,
                                    ' while the lookup above used the descriptor's NT.
                                    If TrovatoDsc = True AndAlso Sistema.ListaTabelle.Contains(xDettaglioPosizione.Item("NT").ToString) Then
                                        Dim sql As String = "UPDATE " & xDettaglioPosizione.Item("NT").ToString & " SET tid=" & NT.NTID() & ","
                                        sql += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                                        sql += "dsc='" & NT.CONVAP(Newtonsoft.Json.JsonConvert.SerializeObject(DescrittorePadre)) & "'"
                                        sql += " WHERE gguid='" & NT.CONVAP(xDettaglioPosizione.Item("G").ToString) & "'"
                                        If Sistema.EseguiSQL(sql, errore, "61", False) = False Then Return False
                                    End If
                                End If
                            End If

                        Next
                    End If
                End If


                ' The dsc side reuses the same variable for the record's dsc descriptor, and its
                ' linked rows are looked up the same way.
                Descrittore = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(drDocumento("dsc"))
                If IsNothing(Descrittore) = False Then
                    Dim XGrigliaPosizione As JArray = Descrittore.Item("GU")
                    Dim ARC As Integer = Descrittore.Item("ARC")
                    Dim LV As String = Descrittore.Item("LV").ToObject(Of Integer)

                    If IsNothing(XGrigliaPosizione) = False AndAlso Sistema.ListaTabelle.Contains(Descrittore.Item("NT").ToString) Then
                        For Each xDettaglioPosizione As JObject In XGrigliaPosizione
                            Dim drPadriRiga As DataTable = Sistema.Tabella("SELECT * FROM " & Descrittore.Item("NT").ToString & " WHERE gguid='" & NT.CONVAP(xDettaglioPosizione.Item("G").ToString) & "' and eli=0")
                            If drPadriRiga.Rows.Count > 0 Then 'padre esiste
                                Dim campoq As String = Descrittore.Item("C").ToString
                                Dim Descrittorep As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(drPadriRiga.Rows(0)("dsp"))
                                If IsNothing(Descrittorep) = False Then
                                    Dim TrovatoDsp As Boolean = False
                                    Dim xGrigliaPadreR As JArray = Descrittorep.Item("GU")
                                    If IsNothing(xGrigliaPadreR) = False Then
                                        For Each xDettaglioPadreR As JObject In xGrigliaPadreR
                                            If xDettaglioPadreR.Item("G").ToString = GGUIDRiferimento Then
                                                'lo cancello
                                                xGrigliaPadreR.Remove(xDettaglioPadreR)
                                                TrovatoDsp = True
                                                Exit For
                                            End If
                                        Next
                                        ' After removing the entry, the remaining ones are summed.
                                        ' Example: remaining Q1 values 3 and -5 sum to -2, which
                                        ' is clamped to 0 before dsq1 is written.
                                        If TrovatoDsp = True Then
                                            'ricalcolo
                                            Dim Q1 As Single = 0
                                            Dim Q2 As Single = 0
                                            For Each xdpr As JObject In xGrigliaPadreR
                                                Q1 += CSng(xdpr.Item("Q1"))
                                                Q2 += CSng(xdpr.Item("Q2"))
                                            Next
                                            If Q1 < 0 Then Q1 = 0
                                            If Q2 < 0 Then Q2 = 0
                                            Dim SQL As String = "UPDATE " & Descrittore.Item("NT").ToString & " SET tid=" & NT.NTID() & ","
                                            SQL += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                                            SQL += "dsq1=" & NT.CONVI(Q1) & ","
                                            SQL += "dsq2=" & NT.CONVI(Q2) & ","
                                            ' The whole modified dsp is written back with its
                                            ' single quotes doubled so it fits inside the SQL
                                            ' literal.
                                            SQL += "dsp='" & Replace(Newtonsoft.Json.JsonConvert.SerializeObject(Descrittorep), "'", "''") & "'"
                                            SQL += " WHERE gguid='" & NT.CONVAP(xDettaglioPosizione.Item("G").ToString) & "'"
                                            If Sistema.EseguiSQL(SQL, errore, "67", False) = False Then Return False
                                            If Sistema.EseguiSQL(SQL, errore, "64", False) = False Then Return False
                                        End If
                                    End If
                                End If
                                ' The linked row's header (gguidp) is queued whenever the row
                                ' exists, even when no matching entry was found in its dsp.
                                If drPadriRiga.Rows(0)("gguidp") <> "" Then
                                    ' A header that is already queued keeps its first values, so
                                    ' later links to the same header add nothing.
                                    If DocumentiInSospesoDaControllare.ContainsKey(drPadriRiga.Rows(0)("gguidp")) = False Then
                                        ' The array order must match the indexes read in
                                        ' ControllaDocumentiInSospeso: tap, gguidp, table, ARC,
                                        ' LV.
                                        DocumentiInSospesoDaControllare.Add(drPadriRiga.Rows(0)("gguidp"), {drPadriRiga.Rows(0)("tap"), drPadriRiga.Rows(0)("gguidp"), Descrittore.Item("NT").ToString, CInt(Descrittore.Item("ARC")), Descrittore.Item("LV").ToObject(Of Integer)})
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception, including a malformed descriptor, is reported as E013; parent rows
            ' already rewritten stay rewritten.
            errore.CodiceErrore = "E013"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Physically deletes one row by gguid, without any cascade to related tables. On a cloud
    ''' system the table and gguid are also passed to AggiungiACleanBOX, and a failure there returns
    ''' False after the delete has already run.
    ''' </summary>
    Public Function EliminaDefinitivamenteLight(ByVal Sistema As CSistema, ByVal NomeTabella As String, GGUIDRiferimento As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Sistema.EseguiSQL("DELETE FROM " & NomeTabella & " WHERE gguid='" & NT.CONVAP(GGUIDRiferimento) & "'", errore, "63", False) = False Then Return False
            If Sistema.Cloud = True Then
                If AggiungiACleanBOX(Sistema, NomeTabella, GGUIDRiferimento, errore) = False Then Return False
            End If
        Catch ex As Exception
            ' Exceptions are reported as E014B.
            errore.CodiceErrore = "E014B"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
#Enable Warning BC42016 ' Conversione implicita da "Single" a "Integer".
#Enable Warning BC42016 ' Conversione implicita da "Integer" a "Single".
#Enable Warning BC42016 ' Conversione implicita da "Integer" a "Single".
