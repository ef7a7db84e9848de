' Decides whether a field of a user-defined table can be dropped by scanning the metadata tables
' so_fields, so_forms and so_tables for places that still refer to it: form parameters, table
' expressions, extractions, list layouts, read triggers, SPLIT entries and subtable fields. Rows
' come back from Sistema.Tabella as DataTables, and most of the configuration sits in JSON columns
' parsed with Newtonsoft.Json, then searched either member by member as JObjects or as raw
' upper-cased text. The Estrai flag picks the mode: with False, the first reference stops the scan
' and returns False with a message in errore; with True, every reference is appended to
' ListaOperazioni and the scan runs to the end. A system-field guard runs first, and one Catch
' turns any exception into error code E250.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports NCalc
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Drawing.Printing
Imports DevExpress.Spreadsheet

Partial Friend Class CDati

    ''' <summary>
    ''' Returns True when nothing blocks the deletion. With Estrai True, it also returns True after
    ''' collecting references, so callers must inspect ListaOperazioni, not just the result. Each
    ''' appended entry is a Dictionary with keys NT, NC, gguid, tipo, group and desc. tipo is an
    ''' integer that tells which check found the reference (0 to 13, 16 or 17 here). The list is
    ''' passed ByRef and only appended to, never cleared. Entries already in it stay, and one
    ''' configuration row can add several entries. errore is reset first and then filled only on a
    ''' False return.
    ''' </summary>
    Public Function IsCampoEliminabile(ByVal Sistema As CSistema, ByVal NomeTabella As String, ByVal NomeCampo As String, ByVal Estrai As Boolean, ByRef ListaOperazioni As List(Of Object), ByRef errore As CPocketSell.CErrore, Optional ByVal controllasistema As Boolean = True) As Boolean
        ' Clears errore before any check, so a True result never carries a message left from an
        ' earlier call.
        errore.Reset()
        Try

            ' controllo se è un campo di sistema e se sono abilitato a cancellarlo
            If controllasistema AndAlso Not MMain.NT.SuperU Then
                ' Mid(…, 1, 3) takes the first three characters, upper-cased, so "So_Fields" or
                ' "lo_x" both hit this guard. Tables with these prefixes are refused outright for
                ' non-superusers, before any metadata is read.
                If UCase(Mid(NomeTabella, 1, 3)) = "SO_" Or UCase(Mid(NomeTabella, 1, 3)) = "LO_" Then
                    errore.MessaggioErrore = MMain.NT.TR("IDELFIELDSYSTAB")
                    Return False
                End If

                ' Single quotes are doubled so the names fit inside the SQL string literals. If no
                ' so_fields row matches, the ofsystem check is skipped and the scan goes on.
                Dim tbs As DataTable = Sistema.Tabella("SELECT ofsystem FROM so_fields WHERE tablename='" & Replace(NomeTabella, "'", "''") & "' AND fieldname='" & Replace(NomeCampo, "'", "''") & "'")
                If tbs.Rows.Count > 0 Then
                    ' A non-zero ofsystem marks the field as a system one. Users with OpzioniAdmin
                    ' get a yes/no prompt, and answering No refuses the deletion. Everyone else is
                    ' refused with the same message and no prompt.
                    If tbs.Rows(0)("ofsystem") <> 0 Then
                        If Sistema.OpzioniAdmin Then
                            ' This modal prompt appears even when Estrai is True, so a call that
                            ' only collects references can still stop for user input.
                            Dim esito As FMessaggio.TipoMessaggio = MMain.NT.CBOX(MMain.NT.TR("DELFIELDSYS"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico)
                            If esito = FMessaggio.TipoMessaggio.No Then
                                errore.MessaggioErrore = MMain.NT.TR("IDELFIELDESS")
                                Return False
                            End If
                        Else
                            errore.MessaggioErrore = MMain.NT.TR("IDELFIELDESS")
                            Return False
                        End If
                    End If
                End If
            End If

            ' cerco maschere
            Dim tab1 As DataTable = Sistema.Tabella("SELECT * FROM so_forms WHERE eli=0")
            ' Rows marked Deleted are skipped because reading their current values from a DataRow
            ' throws. The same guard appears at the top of every loop below.
            For Each riga As DataRow In tab1.Rows
                If riga.RowState = DataRowState.Deleted Then Continue For

                ' The parsed dictionary only confirms that param holds a non-null JSON object. The
                ' match itself runs on the raw param text.
                Dim tr As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(riga("param"))
                If riga("tablename") = NomeTabella And Not IsNothing(tr) Then
                    ' This is a prefix test on the upper-cased text, with no closing bracket. For
                    ' field COD, "[COD" is also found inside "[CODICE]". Only forms bound to the
                    ' same table are checked, and each matching form gives a tipo 0 entry.
                    If InStr(UCase(riga("param")), "[" & UCase(NomeCampo)) > 0 Then
                        If Not Estrai Then
                            errore.MessaggioErrore = MMain.NT.TR("NODELETEFIELD1") & riga("formlabel")
                            Return False
                        Else
                            Dim elem As New Dictionary(Of String, Object)
                            elem.Add("NT", NomeTabella)
                            elem.Add("NC", NomeCampo)
                            elem.Add("gguid", riga("gguid"))
                            elem.Add("tipo", 0)
                            elem.Add("group", MMain.NT.TR("FORMS") & " (" & MMain.NT.TR("PARAMETER2") & ")")
                            elem.Add("desc", riga("formlabel"))
                            ListaOperazioni.Add(elem)
                        End If
                    End If
                End If
            Next

            '  cerco espressioni nelle tabelle

            Dim tb1 As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0")
            For Each riga As DataRow In tb1.Rows
                If riga.RowState = DataRowState.Deleted Then Continue For

                ' expressions is a JSON array of objects with "key" and "exp" members. A null
                ' result, for example from the JSON literal null, skips the row entirely.
                Dim tr As List(Of Object) = JsonConvert.DeserializeObject(Of List(Of Object))(riga("expressions"))
                If Not IsNothing(tr) Then
                    ' The table that owns the field gets two exact-name checks per expression.
                    ' Other tables, in the Else branch, only get the qualified TABLE.FIELD search.
                    If riga("tablename") = NomeTabella And tr.Count > 0 Then

                        For Each elem As JObject In tr
                            ' The key is passed through MMain.NT.NPAR before the case-insensitive
                            ' comparison. A match means the expression is stored under this
                            ' field's name (tipo 1).
                            If UCase(MMain.NT.NPAR(elem("key").ToString)) = UCase(NomeCampo) Then
                                If Not Estrai Then
                                    errore.MessaggioErrore = MMain.NT.TR("NODELETEFIELD2") & NomeTabella
                                    Return False
                                Else
                                    Dim elem1 As New Dictionary(Of String, Object)
                                    elem1.Add("NT", riga("tablename"))
                                    elem1.Add("NC", NomeCampo)
                                    elem1.Add("gguid", riga("gguid"))
                                    elem1.Add("tipo", 1)
                                    elem1.Add("group", MMain.NT.TR("EXPRESSIONS"))
                                    elem1.Add("desc", elem("key").ToString)
                                    ListaOperazioni.Add(elem1)
                                End If
                            End If
                            ' Brackets on both sides make this an exact name test inside the
                            ' formula. For example, exp "[Prezzo]*[Qta]" with NomeCampo "qta"
                            ' matches, but "[QtaRes]" would not. Both this test and the key test
                            ' can add entries for the same expression.
                            If InStr(UCase(elem("exp").ToString), UCase("[" & NomeCampo & "]")) > 0 Then
                                If Not Estrai Then
                                    ' Unlike the key case just above, the "*C*" placeholder in the
                                    ' message text is replaced with the field name here.
                                    errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD2") & NomeTabella, "*C*", NomeCampo)
                                    Return False
                                Else
                                    Dim elem1 As New Dictionary(Of String, Object)
                                    elem1.Add("NT", riga("tablename"))
                                    elem1.Add("NC", NomeCampo)
                                    elem1.Add("gguid", riga("gguid"))
                                    elem1.Add("tipo", 2)
                                    elem1.Add("group", MMain.NT.TR("EXPRESSIONS"))
                                    elem1.Add("desc", elem("exp").ToString)
                                    ListaOperazioni.Add(elem1)
                                End If
                            End If
                        Next

                    Else
                        For Each elem As JObject In tr
                            ' Expressions of other tables are searched for the qualified form,
                            ' case-insensitively. For example, NomeTabella "ordini" and NomeCampo
                            ' "qta" look for "ORDINI.QTA" anywhere in exp. The name after the dot
                            ' is not bounded, so "ORDINI.QTAX" also contains it. Each hit gives
                            ' tipo 3.
                            If InStr(UCase(elem("exp").ToString), UCase(NomeTabella) & "." & UCase(NomeCampo)) > 0 Then
                                If Not Estrai Then
                                    errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD2") & NomeTabella, "*C*", NomeCampo)
                                    Return False
                                Else
                                    Dim elem1 As New Dictionary(Of String, Object)
                                    elem1.Add("NT", riga("tablename"))
                                    elem1.Add("NC", NomeCampo)
                                    elem1.Add("gguid", riga("gguid"))
                                    elem1.Add("tipo", 3)
                                    elem1.Add("group", MMain.NT.TR("EXPRESSIONS"))
                                    elem1.Add("desc", elem("exp").ToString)
                                    ListaOperazioni.Add(elem1)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            Dim tb As DataTable

            ' Only the target table's own so_tables row is loaded here. Extractions and list
            ' layouts are checked for it alone, while the next query scans every table again.
            tb = Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0 AND tablename='" & Replace(NomeTabella, "'", "''") & "'")
            For Each riga As DataRow In tb.Rows
                If riga.RowState = DataRowState.Deleted Then Continue For
                Dim tr As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(riga("param"))
                If Not IsNothing(tr) Then

                    If tr.ContainsKey("extractions") Then
                        ' Each extraction holds an ABBI array of mapping objects. Here the FROM
                        ' side is compared after NPAR, so this catches the table's own field being
                        ' read out by one of its extractions (tipo 4).
                        For Each extr As JObject In tr("extractions")
                            For Each elem As JObject In extr("ABBI")
                                If UCase(MMain.NT.NPAR(elem("FROM").ToString)) = UCase(NomeCampo) Then
                                    If Not Estrai Then
                                        errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD3"), "*C*", NomeCampo) & NomeTabella
                                        Return False
                                    Else
                                        Dim elem1 As New Dictionary(Of String, Object)
                                        elem1.Add("NT", riga("tablename"))
                                        elem1.Add("NC", NomeCampo)
                                        elem1.Add("gguid", riga("gguid"))
                                        elem1.Add("tipo", 4)
                                        elem1.Add("group", MMain.NT.TR("EXTRACTIONSTABLE"))
                                        elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                        ListaOperazioni.Add(elem1)
                                    End If
                                End If
                            Next
                        Next
                    End If

                    If tr.ContainsKey("list_layout") Then
                        ' Nested JSON objects inside the Dictionary(Of String, Object) come back
                        ' as JObject, which the cast relies on. The test then searches the whole
                        ' serialized layout text, keys included, for the bare field name with no
                        ' brackets.
                        Dim l1 = CType(tr("list_layout"), JObject)
                        ' attento al titolo in realtà
                        If InStr(UCase(l1.ToString), UCase(NomeCampo)) > 0 Then
                            If Not Estrai Then
                                errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD4"), "*C*", NomeCampo) & NomeTabella
                                Return False
                            Else
                                Dim elem1 As New Dictionary(Of String, Object)
                                elem1.Add("NT", riga("tablename"))
                                elem1.Add("NC", NomeCampo)
                                elem1.Add("gguid", riga("gguid"))
                                elem1.Add("tipo", 5)
                                ' desc defaults to the title. Among title, subtitle and value, the
                                ' last one containing the name supplies desc, but the first one
                                ' found decides group, because later Adds are skipped once the key
                                ' exists. If the match was only in the layout's other text, the
                                ' entry has no group key at all.
                                Dim toad As String = l1("title").ToString
                                If InStr(UCase(l1("title").ToString), UCase(NomeCampo)) > 0 Then
                                    toad = l1("title").ToString
                                    If Not elem1.ContainsKey("group") Then elem1.Add("group", MMain.NT.TR("FIELDTITLE"))
                                End If
                                If InStr(UCase(l1("subtitle").ToString), UCase(NomeCampo)) > 0 Then
                                    toad = l1("subtitle").ToString
                                    If Not elem1.ContainsKey("group") Then elem1.Add("group", MMain.NT.TR("FIELDSUBTITLE"))
                                End If
                                If InStr(UCase(l1("value").ToString), UCase(NomeCampo)) > 0 Then
                                    toad = l1("value").ToString
                                    If Not elem1.ContainsKey("group") Then elem1.Add("group", MMain.NT.TR("FIELDSVALUE"))
                                End If
                                elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename") & " (" & toad & ")")
                                ListaOperazioni.Add(elem1)
                            End If
                        End If
                    End If

                End If
            Next

            ' cerco se è un campo di altra tabella
            tb = Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0")
            For Each riga As DataRow In tb.Rows
                If riga.RowState = DataRowState.Deleted Then Continue For
                Dim tr As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(riga("param"))
                If Not IsNothing(tr) Then
                    ' cerco la tabella può esistere più volte    
                    If tr.ContainsKey("extractions") Then
                        For Each extr As JObject In tr("extractions")
                            ' Unlike the first extraction check, this one matches extractions
                            ' whose TO target is NomeTabella, in any table. A table can list
                            ' several such extractions, and each ABBI mapping whose TO side equals
                            ' the field adds a tipo 6 entry.
                            If UCase(extr("TO").ToString) = UCase(NomeTabella) Then
                                For Each elem As JObject In extr("ABBI")
                                    If UCase(MMain.NT.NPAR(elem("TO").ToString)) = UCase(NomeCampo) Then
                                        If Not Estrai Then
                                            errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD5"), "*C*", NomeCampo) & riga("tablename")
                                            Return False
                                        Else
                                            Dim elem1 As New Dictionary(Of String, Object)
                                            elem1.Add("NT", riga("tablename"))
                                            elem1.Add("NC", NomeCampo)
                                            elem1.Add("gguid", riga("gguid"))
                                            elem1.Add("tipo", 6)
                                            elem1.Add("group", MMain.NT.TR("EXTRACTIONSTABLE"))
                                            elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                            ListaOperazioni.Add(elem1)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    If tr.ContainsKey("trigger") Then
                        For Each extr As JObject In tr("trigger")
                            ' Triggers of the table that owns the field are checked in two steps.
                            ' A key equal to the field gives tipo 7; otherwise the ABBI mappings
                            ' are searched for "[field]" in TO, giving tipo 8.
                            If UCase(riga("tablename")) = UCase(NomeTabella) Then
                                ' Here the key is upper-cased before NPAR, and the NPAR result is
                                ' compared to the upper-cased field name without a second UCase.
                                If MMain.NT.NPAR(UCase(extr("key").ToString)) = UCase(NomeCampo) Then
                                    If Not Estrai Then
                                        errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD6"), "*C*", NomeCampo) & riga("tablename")
                                        Return False
                                    Else
                                        Dim elem1 As New Dictionary(Of String, Object)
                                        elem1.Add("NT", riga("tablename"))
                                        elem1.Add("NC", NomeCampo)
                                        elem1.Add("gguid", riga("gguid"))
                                        elem1.Add("tipo", 7)
                                        elem1.Add("group", MMain.NT.TR("READTRIGGER"))
                                        elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                        ListaOperazioni.Add(elem1)
                                    End If
                                Else
                                    For Each elem As JObject In extr("ABBI")
                                        If InStr(UCase(elem("TO").ToString), UCase("[" & NomeCampo & "]")) > 0 Then
                                            If Not Estrai Then
                                                errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD6"), "*C*", NomeCampo) & riga("tablename")
                                                Return False
                                            Else
                                                Dim elem1 As New Dictionary(Of String, Object)
                                                elem1.Add("NT", riga("tablename"))
                                                elem1.Add("NC", NomeCampo)
                                                elem1.Add("gguid", riga("gguid"))
                                                elem1.Add("tipo", 8)
                                                elem1.Add("group", MMain.NT.TR("READTRIGGER"))
                                                elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                                ListaOperazioni.Add(elem1)
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                ' For other tables, the trigger qualifies only if its sql text
                                ' contains the table name anywhere. A name such as "ORD" also
                                ' matches inside "ORDINI". After that, ABBI FROM values holding
                                ' "[field]" add tipo 9 entries.
                                If InStr(UCase(extr("sql").ToString), UCase(NomeTabella)) > 0 Then
                                    For Each elem As JObject In extr("ABBI")
                                        If InStr(UCase(elem("FROM").ToString), UCase("[" & NomeCampo & "]")) > 0 Then
                                            If Not Estrai Then
                                                errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD6"), "*C*", NomeCampo) & riga("tablename")
                                                Return False
                                            Else
                                                Dim elem1 As New Dictionary(Of String, Object)
                                                elem1.Add("NT", riga("tablename"))
                                                elem1.Add("NC", NomeCampo)
                                                elem1.Add("gguid", riga("gguid"))
                                                elem1.Add("tipo", 9)
                                                elem1.Add("group", MMain.NT.TR("READTRIGGER"))
                                                elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                                ListaOperazioni.Add(elem1)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                    If tr.ContainsKey("triggerw") Then
                        For Each extr As JObject In tr("triggerw")
                        Next
                    End If
                    If tr.ContainsKey("SPLIT") Then
                        Dim split As JArray = tr("SPLIT")
                        For Each extr As JObject In split
                            ' For the owning table, one SPLIT element gives at most one tipo 16
                            ' entry, however many of its members mention the field. ssd collects
                            ' all the hits first.
                            If riga("tablename") = NomeTabella Then
                                Dim ssd As Boolean = False
                                ' These seven DAT members are compared after NPAR with a plain
                                ' "=", with no UCase, unlike most checks in this method. Every
                                ' member must be present. If one is missing, indexing gives
                                ' Nothing, ToString throws, and the method ends in the Catch with
                                ' E250.
                                If MMain.NT.NPAR(extr("DAT")("CDP").ToString) = NomeCampo Then ssd = True
                                If MMain.NT.NPAR(extr("DAT")("CRIP").ToString) = NomeCampo Then ssd = True
                                If MMain.NT.NPAR(extr("DAT")("CVP").ToString) = NomeCampo Then ssd = True
                                If MMain.NT.NPAR(extr("DAT")("PAP").ToString) = NomeCampo Then ssd = True
                                If MMain.NT.NPAR(extr("DAT")("CDA").ToString) = NomeCampo Then ssd = True
                                If MMain.NT.NPAR(extr("DAT")("CVA").ToString) = NomeCampo Then ssd = True
                                If MMain.NT.NPAR(extr("DAT")("PAA").ToString) = NomeCampo Then ssd = True
                                Dim dati As JObject = extr("DAT")
                                ' TryGetValue is used only to test that the key exists, so DAT
                                ' without ABBI or ABBIV is accepted. The match inside is a
                                ' substring test without brackets, and Exit For stops at the first
                                ' hit because ssd is already decided.
                                If dati.TryGetValue("ABBI", Nothing) Then
                                    For Each elem As JObject In extr("DAT")("ABBI")
                                        If (InStr(UCase(MMain.NT.NPAR(elem("FROM").ToString)), UCase(NomeCampo)) > 0) Then
                                            ssd = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                If dati.TryGetValue("ABBIV", Nothing) Then
                                    For Each elem As JObject In extr("DAT")("ABBIV")
                                        If (InStr(UCase(MMain.NT.NPAR(elem("FROM").ToString)), UCase(NomeCampo)) > 0) Then
                                            ssd = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                If ssd Then
                                    If Not Estrai Then
                                        errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD6"), "*C*", NomeCampo) & riga("tablename")
                                        Return False
                                    Else
                                        Dim elem1 As New Dictionary(Of String, Object)
                                        elem1.Add("NT", riga("tablename"))
                                        elem1.Add("NC", NomeCampo)
                                        elem1.Add("gguid", riga("gguid"))
                                        elem1.Add("tipo", 16) ' allocatori di valore
                                        elem1.Add("group", MMain.NT.TR("VALUEALLOCATORS"))
                                        elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                        ListaOperazioni.Add(elem1)
                                    End If
                                End If
                            Else
                                ' In other tables, a SPLIT element matters only when its DAT.TAA
                                ' names NomeTabella, compared exactly. Then every mapping in ABBI
                                ' and ABBIV whose TO equals the field adds its own tipo 17 entry.
                                If extr("DAT")("TAA").ToString = NomeTabella Then

                                    For Each elem As JObject In extr("DAT")("ABBI")
                                        If UCase(MMain.NT.NPAR(elem("TO").ToString)) = UCase(NomeCampo) Then
                                            If Not Estrai Then
                                                errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD6"), "*C*", NomeCampo) & riga("tablename")
                                                Return False
                                            Else
                                                Dim elem1 As New Dictionary(Of String, Object)
                                                elem1.Add("NT", riga("tablename"))
                                                elem1.Add("NC", NomeCampo)
                                                elem1.Add("gguid", riga("gguid"))
                                                elem1.Add("tipo", 17) ' allocatori di valore
                                                elem1.Add("group", MMain.NT.TR("VALUEALLOCATORS"))
                                                elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                                ListaOperazioni.Add(elem1)
                                            End If
                                        End If
                                    Next
                                    ' If(…, New JArray) lets an absent ABBIV iterate as empty.
                                    ' ABBI on the line above has no such default and must be
                                    ' present.
                                    For Each elem As JObject In If(extr("DAT")("ABBIV"), New JArray)
                                        If UCase(MMain.NT.NPAR(elem("TO").ToString)) = UCase(NomeCampo) Then
                                            If Not Estrai Then
                                                errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD6"), "*C*", NomeCampo) & riga("tablename")
                                                Return False
                                            Else
                                                Dim elem1 As New Dictionary(Of String, Object)
                                                elem1.Add("NT", riga("tablename"))
                                                elem1.Add("NC", NomeCampo)
                                                elem1.Add("gguid", riga("gguid"))
                                                elem1.Add("tipo", 17) ' allocatori di valore
                                                elem1.Add("group", MMain.NT.TR("VALUEALLOCATORS"))
                                                elem1.Add("desc", MMain.NT.TR("TABLE") & " " & riga("tablename"))
                                                ListaOperazioni.Add(elem1)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' cerco i campi sottotabella
            Dim tr1 As DataTable = Sistema.Tabella("SELECT * FROM so_fields WHERE fieldtype=20")
            ' fieldtype 20 rows are searched through their param object. That object must have
            ' ntab, ABBI and subtab members whenever it is non-empty, otherwise the lookups throw
            ' and the Catch returns E250.
            For Each riga As DataRow In tr1.Rows
                If riga.RowState = DataRowState.Deleted Then Continue For
                Dim tr As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(riga("param"))
                If Not IsNothing(tr) AndAlso tr.Count > 0 Then

                    ' For a field whose ntab is the target table, a mapping that reads "[field]"
                    ' in FROM counts (tipo 10). This applies only when the subtable field belongs
                    ' to another table and has a different name from the field being deleted. NT
                    ' is set to NomeTabella, not to the row's own table.
                    If tr("ntab").ToString = NomeTabella Then
                        For Each elem As JObject In tr("ABBI")
                            If InStr(UCase(elem("FROM").ToString), UCase("[" & NomeCampo & "]")) > 0 And riga("fieldname") <> NomeCampo And riga("tablename") <> NomeTabella Then
                                If Not Estrai Then
                                    errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD7"), "*C*", riga("fieldname")) & " (" & riga("tablename") & ")"
                                    Return False
                                Else
                                    Dim val As New Dictionary(Of String, Object)
                                    val.Add("NT", NomeTabella)
                                    val.Add("NC", NomeCampo)
                                    val.Add("gguid", riga("gguid"))
                                    val.Add("tipo", 10)
                                    val.Add("group", MMain.NT.TR("SUBTABLE"))
                                    val.Add("desc", riga("tablename") & " (" & riga("fieldname") & ")")

                                    ListaOperazioni.Add(val)
                                End If
                            End If
                        Next
                    End If

                    If riga("tablename") = NomeTabella Then
                        For Each elem As JObject In tr("ABBI")
                            ' For subtable fields of the target table itself, TO must equal
                            ' "[field]" exactly, case-insensitively, and the subtable field must
                            ' not be the field being deleted (tipo 11).
                            If UCase(elem("TO").ToString) = UCase("[" & NomeCampo & "]") And riga("fieldname") <> NomeCampo Then
                                If Not Estrai Then
                                    errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD7"), "*C*", riga("fieldname")) & " (" & riga("tablename") & ")"
                                    Return False
                                Else
                                    Dim val As New Dictionary(Of String, Object)
                                    val.Add("NT", riga("tablename"))
                                    val.Add("NC", NomeCampo)
                                    val.Add("gguid", riga("gguid"))
                                    val.Add("tipo", 11)
                                    val.Add("group", MMain.NT.TR("SUBTABLE"))
                                    val.Add("desc", riga("tablename") & " (" & riga("fieldname") & ")")

                                    ListaOperazioni.Add(val)
                                End If
                            End If
                        Next
                    End If

                    For Each s As JObject In tr("subtab")
                        ' Each nested subtab entry is checked when either its ntab or the owning
                        ' row's table is the target. FROM references count only for rows owned by
                        ' other tables (tipo 12), and TO references count only for rows owned by
                        ' the target table (tipo 13).
                        If NomeTabella = s("ntab").ToString Or riga("tablename") = NomeTabella Then
                            For Each elem As JObject In s("ABBI")
                                If InStr(UCase(elem("FROM").ToString), UCase("[" & NomeCampo & "]")) > 0 And riga("fieldname") <> NomeCampo And riga("tablename") <> NomeTabella Then
                                    If Not Estrai Then
                                        errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD7"), "*C*", riga("fieldname")) & " (" & riga("tablename") & ")"
                                        Return False
                                    Else
                                        Dim val As New Dictionary(Of String, Object)
                                        val.Add("NT", riga("tablename"))
                                        val.Add("NC", NomeCampo)
                                        val.Add("gguid", riga("gguid"))
                                        val.Add("tipo", 12)
                                        val.Add("group", MMain.NT.TR("SUBTABLE"))
                                        val.Add("desc", riga("tablename") & " (" & riga("fieldname") & ")")

                                        ListaOperazioni.Add(val)
                                    End If
                                End If
                            Next
                            For Each elem As JObject In s("ABBI")
                                If UCase(elem("TO").ToString) = UCase("[" & NomeCampo & "]") And riga("fieldname") <> NomeCampo And riga("tablename") = NomeTabella Then
                                    If Not Estrai Then
                                        errore.MessaggioErrore = Replace(MMain.NT.TR("NODELETEFIELD7"), "*C*", riga("fieldname")) & " (" & riga("tablename") & ")"
                                        Return False
                                    Else
                                        Dim val As New Dictionary(Of String, Object)
                                        val.Add("NT", riga("tablename"))
                                        val.Add("NC", NomeCampo)
                                        val.Add("gguid", riga("gguid"))
                                        val.Add("tipo", 13)
                                        val.Add("group", MMain.NT.TR("SUBTABLE"))
                                        val.Add("desc", riga("tablename") & " (" & riga("fieldname") & ")")

                                        ListaOperazioni.Add(val)
                                    End If
                                End If
                            Next
                        End If
                    Next

                End If
            Next

            ' This is reached when no reference was found with Estrai False, or after every
            ' reference was collected with Estrai True.
            Return True

        Catch ex As Exception
            ' E250 covers every exception, including malformed JSON and missing members. Entries
            ' added before the failure remain in ListaOperazioni.
            errore.CodiceErrore = "E250"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
    End Function

End Class
