' Removes references to a named field or table from the JSON settings stored in so_forms,
' so_tables and so_fields rows, or deletes a whole row of several kinds through
' EliminaDefinitivamenteLight. EseguiOperazioneEliminazione takes one operation as a dictionary:
' "tipo" picks the case, "gguid" picks the row, and "NC" and "NT" carry the names to remove. Each
' editing case reads the row, turns its JSON column into Json.NET objects and edits them in
' memory. It then writes the column back with an UPDATE that also sets tid to MMain.NT.NTID.
' TestoSql prepares every gguid placed in the SQL text, and failures come back through the Boolean
' result and the caller's CErrore.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Friend Class CDati


    ''' <summary>
    ''' Runs one operation and returns True when it finishes or when there is nothing to do. That
    ''' covers an unknown tipo, a gguid that matches no row and a JSON column that deserializes to
    ''' Nothing. It returns False when an UPDATE or a delegated deletion fails, or when anything
    ''' throws. Every read, edit and write happens inside one Try, so a missing dictionary key or
    ''' JSON property aborts the whole operation before its UPDATE runs.
    ''' </summary>
    Public Function EseguiOperazioneEliminazione(Sistema As CSistema, Operazione As Dictionary(Of String, Object), ByRef errore As CPocketSell.CErrore) As Boolean
        ' Clears any earlier error so a True result leaves errore empty and a False result carries
        ' only this call's error.
        errore.Reset()
        Try
            ' Operazione is Of Object, so tipo is matched by late binding against the integer
            ' cases. A tipo with no matching case falls through to Return True without touching
            ' the database.
            Select Case Operazione("tipo")
                Case 0 'cancella maschera @gguid
                    ' Every case loads the row with SELECT * and reads only Rows(0). If the gguid
                    ' has no row, the case does nothing and the method still succeeds.
                    Dim tblmaschere As DataTable = Sistema.Tabella("SELECT * FROM so_forms WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblmaschere.Rows.Count > 0 Then
                        ' The param column holds a JSON object. Deserializing it into a
                        ' Dictionary(Of String, Object) leaves nested objects and arrays as
                        ' JObject and JArray, which the later cases cast and edit in place.
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblmaschere.Rows(0)("param"))
                        ' Exit Select skips the UPDATE, so an empty or null JSON column counts as
                        ' success with no write.
                        If IsNothing(param) Then Exit Select
                        ' Each of these five keys is cleared only when its whole value equals the
                        ' bracketed name. For NC "PREZZO", a FIELDP of "[PREZZO]" becomes "",
                        ' while "[PREZZO]*2" stays unchanged. The dictionary indexer throws if a
                        ' key is absent, which ends in the Catch with E249Q.
                        If param("FIELDP") = "[" & Operazione("NC") & "]" Then param("FIELDP") = ""
                        If param("TEXTP") = "[" & Operazione("NC") & "]" Then param("TEXTP") = ""
                        If param("TOTDATA") = "[" & Operazione("NC") & "]" Then param("TOTDATA") = ""
                        If param("FIELDN") = "[" & Operazione("NC") & "]" Then param("FIELDN") = ""
                        If param("TEXTN") = "[" & Operazione("NC") & "]" Then param("TEXTN") = ""
                        ' FSQL is handled differently from the five keys above: every occurrence
                        ' of "[NC]" is cut out of the text. For NC "QTA", "[QTA] > 0 AND [COD] <>
                        ' ''" becomes " > 0 AND [COD] <> ''".
                        If InStr(param("FSQL"), "[" & Operazione("NC") & "]") > 0 Then param("FSQL") = Replace(param("FSQL"), "[" & Operazione("NC") & "]", "")
                        ' The edited dictionary is serialized back into the same column and passed
                        ' through MMain.NT.CONVAP before being embedded in the SQL literal. Each
                        ' case passes its own literal code string ("7" here) to EseguiSQL, and a
                        ' failed write ends the method with False.
                        If Not Sistema.EseguiSQL("UPDATE so_forms SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "7", False) Then Return False
                    End If
                Case 1 'cancella tabella @gguid
                    ' The expressions column holds a JSON array, so it is deserialized as a
                    ' List(Of Object) whose items are JObject.
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim expressions As List(Of Object) = JsonConvert.DeserializeObject(Of List(Of Object))(tblTable.Rows(0)("expressions"))
                        If IsNothing(expressions) Then Exit Select
                        ' Removing an item while For Each is enumerating the same list would break
                        ' the enumeration. So each pass removes at most one match, leaves the For
                        ' at once and starts a new pass. The While ends after a pass that finds
                        ' nothing, so every expression whose key matches is gone, not just the
                        ' first.
                        Dim findNumerator As Boolean = True
                        While (findNumerator = True)
                            findNumerator = False
                            For Each express As JObject In expressions
                                ' The key is passed through NT.NPAR before the case-insensitive
                                ' comparison with NC. Each item must have a "key" property, or
                                ' ToString on the missing token throws into the Catch.
                                If UCase(NT.NPAR(express("key").ToString)) = UCase(Operazione("NC")) Then
                                    expressions.Remove(express)
                                    findNumerator = True
                                    Exit For
                                End If
                            Next
                        End While
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",expressions='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(expressions)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "8", False) Then Return False
                    End If
                Case 2 'cancella tabella==>convoluzione @gguid
                    ' Unlike case 1, matching expressions are kept, and only the bracketed name
                    ' inside their "exp" text is replaced.
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim expressions As List(Of Object) = JsonConvert.DeserializeObject(Of List(Of Object))(tblTable.Rows(0)("expressions"))
                        If IsNothing(expressions) Then Exit Select
                        For Each express As JObject In expressions
                            ' The presence test upper-cases both sides, so "[qta]" in the text
                            ' matches NC "QTA". The replacement itself uses NC as given, putting a
                            ' literal 0 in its place: for NC "QTA", "[QTA]*PREZZO" becomes
                            ' "0*PREZZO".
                            If InStr(UCase(express("exp").ToString), UCase("[" & Operazione("NC") & "]")) > 0 Then
                                ' Assigning a string to a JObject property replaces the token
                                ' inside the same object held by the list, so the change is
                                ' carried into the serialized expressions below without rebuilding
                                ' the list.
                                express("exp") = Replace(express("exp").ToString(), "[" & Operazione("NC") & "]", "0")
                            End If
                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",expressions='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(expressions)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "9", False) Then Return False
                    End If
                Case 3 'cancella tabella==>nome convoluzione @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim expressions As List(Of Object) = JsonConvert.DeserializeObject(Of List(Of Object))(tblTable.Rows(0)("expressions"))
                        If IsNothing(expressions) Then Exit Select
                        For Each express As JObject In expressions
                            Dim ex As String = UCase(express("exp").ToString)
                            ' The test looks for the dotted pair NT.NC anywhere in the upper-cased
                            ' expression. Only the exact text "sum(NT.NC)", built with the
                            ' original casing, is replaced by 0. For NT "Righe" and NC "Qta",
                            ' "sum(Righe.Qta)+1" becomes "0+1".
                            If InStr(ex, UCase(Operazione("NT")) & "." & UCase(Operazione("NC"))) > 0 Then
                                Dim sum_fe As String = "sum(" & Operazione("NT") & "." & Operazione("NC") & ")"
                                express("exp") = Replace(express("exp").ToString(), sum_fe, "0")
                            End If
                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",expressions='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(expressions)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "10", False) Then Return False
                    End If
                Case 4 'cancella tabella==>estrazioni @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        ' The extraction settings live in the param column rather than in
                        ' expressions, so this and the following table cases rewrite param
                        ' instead.
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        If param.ContainsKey("extractions") Then
                            ' Every extraction is visited, whatever its target. Within each one,
                            ' the restart loop removes all ABBI pairs whose NPAR-processed "TO"
                            ' equals NC, ignoring case. Each extraction must have an ABBI array.
                            For Each express As JObject In param("extractions")
                                Dim findElement As Boolean = True
                                While (findElement = True)
                                    findElement = False
                                    For Each tp As JObject In express("ABBI")
                                        If UCase(NT.NPAR(tp("TO").ToString())) = UCase(Operazione("NC")) Then
                                            CType(express("ABBI"), JArray).Remove(tp)
                                            findElement = True
                                            Exit For
                                        End If
                                    Next
                                End While
                            Next
                        End If
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "11", False) Then Return False
                    End If
                Case 5 'cancella tabella==>lista @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        If param.ContainsKey("list_layout") Then
                            ' The title, subtitle and value templates each have the bracketed name
                            ' cut out wherever it appears. For NC "CITTA", "[NOME] - [CITTA]"
                            ' becomes "[NOME] - ". All three properties must exist, or ToString on
                            ' a missing token throws into the Catch.
                            Dim list_layout As JObject = param("list_layout")
                            list_layout("title") = Replace(list_layout("title").ToString(), "[" & Operazione("NC").ToString & "]", "")
                            list_layout("subtitle") = Replace(list_layout("subtitle").ToString(), "[" & Operazione("NC").ToString & "]", "")
                            list_layout("value") = Replace(list_layout("value").ToString(), "[" & Operazione("NC").ToString & "]", "")
                            ' list_layout already refers to the object inside param, so this
                            ' assignment stores the same instance back under its key.
                            param("list_layout") = list_layout
                        End If
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "12", False) Then Return False
                    End If
                Case 6 'cancella tabella==>abbinamenti @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        If param.ContainsKey("extractions") Then
                            ' Unlike case 4, only extractions whose "TO" names table NT (ignoring
                            ' case) are touched. Within those, pairs are matched on their "FROM"
                            ' side instead of "TO".
                            For Each express As JObject In param("extractions")
                                If UCase(express("TO").ToString()) = UCase(Operazione("NT")) Then
                                    Dim findElement As Boolean = True
                                    While (findElement = True)
                                        findElement = False
                                        ' Same restart pattern as case 1: remove one pair, leave
                                        ' the For, rescan until a pass finds nothing.
                                        For Each tp As JObject In express("ABBI")
                                            If UCase(NT.NPAR(tp("FROM").ToString())) = UCase(Operazione("NC")) Then
                                                CType(express("ABBI"), JArray).Remove(tp)
                                                findElement = True
                                                Exit For
                                            End If
                                        Next
                                    End While
                                End If
                            Next
                        End If
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "13", False) Then Return False
                    End If
                Case 7 'cancella tabella==>trigger @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        If param.ContainsKey("trigger") Then
                            Dim findElement As Boolean = True
                            While (findElement = True)
                                findElement = False
                                ' The tablename test does not depend on the trigger being
                                ' examined. So if this row's table is not NT, no trigger is
                                ' removed, and the loop makes one pass and stops.
                                For Each express As JObject In param("trigger")
                                    If UCase(tblTable.Rows(0)("tablename")) = UCase(Operazione("NT")) Then
                                        ' Here the key is upper-cased before NT.NPAR, and the
                                        ' result is compared with the upper-cased NC without
                                        ' upper-casing it again.
                                        Dim key_sql As String = NT.NPAR(UCase(express("key").ToString()))
                                        If key_sql = UCase(Operazione("NC")) Then
                                            CType(param("trigger"), JArray).Remove(express)
                                            findElement = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End While
                        End If
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "14", False) Then Return False
                    End If
                Case 8 'cancella tabella==>trigger==>abbinamenti @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        If param.ContainsKey("trigger") Then
                            ' Runs only when this row belongs to a table other than NT, the
                            ' opposite condition of case 7. In each trigger, every ABBI pair whose
                            ' "TO" contains "[NC]", ignoring case, is removed by the restart loop.
                            For Each express As JObject In param("trigger")
                                Dim findElement As Boolean = True
                                While (findElement = True)
                                    findElement = False
                                    ' The tablename test sits inside the While. When it fails,
                                    ' findElement stays False and the While exits after one pass.
                                    If UCase(tblTable.Rows(0)("tablename")) <> UCase(Operazione("NT")) Then
                                        For Each tp As JObject In express("ABBI")
                                            If InStr(UCase(tp("TO").ToString()), UCase("[" & Operazione("NC") & "]")) > 0 Then
                                                CType(express("ABBI"), JArray).Remove(tp)
                                                findElement = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End While
                            Next
                        End If
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "15", False) Then Return False
                    End If
                Case 9 'cancella tabella==>trigger==>condizione sql @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        ' Both an empty param and one without a trigger list skip the UPDATE here,
                        ' and the method returns True.
                        If IsNothing(param) OrElse Not param.ContainsKey("trigger") Then Exit Select
                        For Each express As JObject In param("trigger")
                            Dim sql_cond As String = UCase(express("sql").ToString())
                            ' Both strings are already upper-cased, so the binary comparison acts
                            ' as a case-insensitive search for NT inside the trigger's SQL
                            ' condition.
                            If InStr(sql_cond, UCase(Operazione("NT")), CompareMethod.Binary) > 0 Then
                                For Each tp As JObject In express("ABBI")
                                    If InStr(UCase(tp("FROM").ToString()), UCase("[" & Operazione("NC") & "]")) > 0 Then
                                        ' Only the bracketed name is cut out of the "FROM" text;
                                        ' the pair itself stays in ABBI. No restart loop is needed
                                        ' because nothing is removed from the array being
                                        ' enumerated.
                                        tp("FROM") = Replace(tp("FROM"), "[" & Operazione("NC") & "]", "")
                                    End If
                                Next
                            End If

                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "16", False) Then Return False
                    End If
                Case 10 'cancella effetto maschera @gguid
                    ' Cases 10 to 13, 18 and 19 edit a so_fields row, whose param holds the
                    ' field's ABBI pairs, subtab list or ntab.
                    Dim tblEffetti As DataTable = Sistema.Tabella("SELECT * FROM so_fields WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblEffetti.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblEffetti.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        ' param("ABBI") must be present; if it is missing, For Each over Nothing
                        ' throws into the Catch.
                        For Each express As JObject In param("ABBI")
                            ' "And" does not short-circuit, so all three tests always run. The
                            ' bracketed name is cut from "FROM" only when this field is neither
                            ' the field NC nor in table NT.
                            If InStr(UCase(express("FROM").ToString), UCase("[" & Operazione("NC") & "]")) > 0 And tblEffetti.Rows(0)("fieldname") <> Operazione("NC") And tblEffetti.Rows(0)("tablename") <> Operazione("NT") Then
                                express("FROM") = Replace(express("FROM").ToString, "[" & Operazione("NC") & "]", "")
                            End If
                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_fields SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "17", False) Then Return False
                    End If
                Case 11 'cancella effetto maschera==>abbinamenti @gguid
                    Dim tbl As DataTable = Sistema.Tabella("SELECT * FROM so_fields WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tbl.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tbl.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        Dim findElement As Boolean = True
                        While (findElement = True)
                            findElement = False
                            For Each express As JObject In param("ABBI")
                                ' A pair is removed only when its "TO" is exactly "[NC]" ignoring
                                ' case, so "[NC]+1" is kept. The rule is skipped entirely when
                                ' this row is itself the field NC.
                                If UCase(express("TO").ToString) = UCase("[" & Operazione("NC") & "]") And tbl.Rows(0)("fieldname") <> Operazione("NC") Then
                                    CType(param("ABBI"), JArray).Remove(express)
                                    findElement = True
                                    Exit For
                                End If
                            Next
                        End While
                        If Not Sistema.EseguiSQL("UPDATE so_fields SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "18", False) Then Return False
                    End If
                Case 12 'cancella effetto maschera==>subtab==>abbinamenti @gguid
                    Dim tbl As DataTable = Sistema.Tabella("SELECT * FROM so_fields WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tbl.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tbl.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        ' Applies the case 10 rule inside every subtab, each of which must carry
                        ' its own ABBI array.
                        For Each sub_tab As JObject In param("subtab")
                            For Each express As JObject In sub_tab("ABBI")
                                If InStr(UCase(express("FROM").ToString), UCase("[" & Operazione("NC") & "]")) > 0 And tbl.Rows(0)("fieldname") <> Operazione("NC") And tbl.Rows(0)("tablename") <> Operazione("NT") Then
                                    express("FROM") = Replace(express("FROM").ToString, "[" & Operazione("NC") & "]", "")
                                End If
                            Next
                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_fields SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "19", False) Then Return False
                    End If
                Case 13 'cancella effetto maschera==>subtab==>abbinamenti x nome campo e tabella
                    Dim tbl As DataTable = Sistema.Tabella("SELECT * FROM so_fields WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tbl.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tbl.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        For Each sub_tab As JObject In param("subtab")
                            Dim findElement As Boolean = True
                            While (findElement = True)
                                findElement = False
                                For Each express As JObject In sub_tab("ABBI")
                                    ' Mirrors case 11 inside each subtab but adds that this row
                                    ' must belong to table NT. Each subtab gets its own restart
                                    ' loop, so a removal rescans only that subtab's ABBI.
                                    If UCase(express("TO").ToString) = UCase("[" & Operazione("NC") & "]") And tbl.Rows(0)("fieldname") <> Operazione("NC") And tbl.Rows(0)("tablename") = Operazione("NT") Then
                                        CType(sub_tab("ABBI"), JArray).Remove(express)
                                        findElement = True
                                        Exit For
                                    End If
                                Next
                            End While
                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_fields SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "20", False) Then Return False
                    End If
                Case 14 'cancella definitiva maschera light @gguid
                    ' Deletes the so_forms row with this gguid through
                    ' EliminaDefinitivamenteLight. A False result from it ends this method with
                    ' False.
                    If EliminaDefinitivamenteLight(Sistema, "so_forms", Operazione("gguid"), errore) = False Then Return False
                Case 15 'cancella tabella==>elimina le espressioni aggiuntive==>tablename @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        ' This case has no Exit Select for an empty param, so the UPDATE below
                        ' runs in any case. With param Nothing, Json.NET serializes it as the text
                        ' null.
                        If Not IsNothing(param) AndAlso param.ContainsKey("additionals_tables") Then
                            Dim Found As Boolean = True
                            While (Found = True)
                                Found = False
                                ' Items of additionals_tables are plain JSON strings (JValue).
                                ' Every one equal to NT, ignoring case, is removed one per pass.
                                For Each expr As JValue In param("additionals_tables")
                                    If UCase(expr.ToString) = UCase(Operazione("NT")) = True Then
                                        CType(param("additionals_tables"), JArray).Remove(expr)
                                        Found = True
                                        Exit For
                                    End If
                                Next
                            End While
                        End If
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "21", False) Then Return False
                    End If
                Case 16 'elimina le espressioni split==>numeratori @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        ' Removes whole SPLIT entries that use NC in any of seven DAT slots. For
                        ' entries it keeps, it cuts "[NC]" out of the "FROM" side of their ABBI
                        ' and ABBIV pairs.
                        If param.ContainsKey("SPLIT") Then
                            Dim found As Boolean = True
                            While (found = True)
                                found = False
                                Dim argSplit As JArray = param("SPLIT")
                                ' After a removal the whole array is scanned again from the start,
                                ' so entries already processed get the ABBI and ABBIV cut a second
                                ' time. That repeat finds nothing left to remove and changes
                                ' nothing.
                                For Each splt As JObject In argSplit
                                    Dim delSplit As Boolean = False
                                    ' These seven comparisons use NC as given, without UCase,
                                    ' unlike most other cases. Every DAT must carry all seven
                                    ' properties, or ToString on a missing token throws into the
                                    ' Catch.
                                    If NT.NPAR(splt("DAT")("CDP").ToString) = Operazione("NC") Then delSplit = True
                                    If NT.NPAR(splt("DAT")("CRIP").ToString) = Operazione("NC") Then delSplit = True
                                    If NT.NPAR(splt("DAT")("CVP").ToString) = Operazione("NC") Then delSplit = True
                                    If NT.NPAR(splt("DAT")("PAP").ToString) = Operazione("NC") Then delSplit = True
                                    If NT.NPAR(splt("DAT")("CDA").ToString) = Operazione("NC") Then delSplit = True
                                    If NT.NPAR(splt("DAT")("CVA").ToString) = Operazione("NC") Then delSplit = True
                                    If NT.NPAR(splt("DAT")("PAA").ToString) = Operazione("NC") Then delSplit = True
                                    ' Once the entry is removed, the enumeration cannot go on, so
                                    ' the pass ends here before its ABBI and ABBIV pairs are
                                    ' edited.
                                    If delSplit = True Then
                                        argSplit.Remove(splt)
                                        found = True
                                        Exit For
                                    End If
                                    'ABBI
                                    For Each tp As JObject In splt("DAT")("ABBI")
                                        If InStr(UCase(tp("FROM").ToString()), UCase("[" & Operazione("NC") & "]")) > 0 Then
                                            tp("FROM") = Replace(tp("FROM").ToString(), "[" & Operazione("NC") & "]", "")
                                        End If
                                    Next
                                    'ABBIV
                                    For Each tp As JObject In If(splt("DAT")("ABBIV"), New JArray)
                                        If InStr(UCase(tp("FROM").ToString()), UCase("[" & Operazione("NC") & "]")) > 0 Then
                                            tp("FROM") = Replace(tp("FROM").ToString(), "[" & Operazione("NC") & "]", "")
                                        End If
                                    Next
                                Next
                            End While
                        End If
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "22", False) Then Return False
                    End If
                Case 17 'elimina le espressioni split==>numeratori==>abbinamenti @gguid
                    Dim tblTable As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tblTable.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tblTable.Rows(0)("param"))
                        ' Both an empty param and one without SPLIT skip the UPDATE, and the
                        ' method returns True.
                        If IsNothing(param) OrElse Not param.ContainsKey("SPLIT") Then Exit Select
                        Dim argSplit As JArray = param("SPLIT")
                        ' Only pairs are removed here, never the split entries themselves, so the
                        ' outer For Each over argSplit stays valid. ABBI and ABBIV each get their
                        ' own restart loop.
                        For Each splt As JObject In argSplit
                            'ABBI
                            Dim findElement As Boolean = True
                            While (findElement = True)
                                findElement = False
                                ' Pairs are removed when NT.NPAR of their "TO" equals NC, ignoring
                                ' case.
                                For Each tp As JObject In splt("DAT")("ABBI")
                                    If UCase(NT.NPAR(tp("TO").ToString())) = UCase(Operazione("NC")) Then
                                        CType(splt("DAT")("ABBI"), JArray).Remove(tp)
                                        findElement = True
                                        Exit For
                                    End If
                                Next
                            End While
                            'ABBIV
                            findElement = True
                            While (findElement = True)
                                findElement = False
                                ' When ABBIV is missing, the fallback array is empty, so the CType
                                ' on the missing ABBIV below is never reached.
                                For Each tp As JObject In If(splt("DAT")("ABBIV"), New JArray)
                                    If UCase(NT.NPAR(tp("TO").ToString())) = UCase(Operazione("NC")) Then
                                        CType(splt("DAT")("ABBIV"), JArray).Remove(tp)
                                        findElement = True
                                        Exit For
                                    End If
                                Next
                            End While
                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_tables SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "23", False) Then Return False
                    End If
                Case 18 'elimina campo==>subtable
                    Dim tbl As DataTable = Sistema.Tabella("SELECT * FROM so_fields WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tbl.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tbl.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        ' The field's ntab is cleared only when it equals NT exactly. A missing
                        ' ntab key throws into the Catch.
                        If param("ntab").ToString = Operazione("NT") Then param("ntab") = ""
                        If Not Sistema.EseguiSQL("UPDATE so_fields SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "24", False) Then Return False
                    End If
                Case 19 'elimina campo==>subtable==>subtab
                    Dim tbl As DataTable = Sistema.Tabella("SELECT * FROM so_fields WHERE gguid='" & TestoSql(Operazione("gguid")) & "'")
                    If tbl.Rows.Count > 0 Then
                        Dim param As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(tbl.Rows(0)("param"))
                        If IsNothing(param) Then Exit Select
                        ' Each subtab has its own ntab, and every subtab pointing at NT is cleared
                        ' independently.
                        For Each sub_tab As JObject In param("subtab")
                            If sub_tab("ntab").ToString = Operazione("NT") Then sub_tab("ntab") = ""
                        Next
                        If Not Sistema.EseguiSQL("UPDATE so_fields SET tid=" & MMain.NT.NTID.ToString & ",param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(param)) & "' WHERE gguid='" & TestoSql(Operazione("gguid")) & "'", errore, "28", False) Then Return False
                    End If
                Case 20
                    ' Cases 20 to 26 delete a whole row by gguid from the named table through
                    ' EliminaDefinitivamenteLight, and each passes on a False result as this
                    ' method's result.
                    If EliminaDefinitivamenteLight(Sistema, "so_schemesmo", Operazione("gguid"), errore) = False Then Return False
                Case 21
                    If EliminaDefinitivamenteLight(Sistema, "so_schemes", Operazione("gguid"), errore) = False Then Return False
                Case 22 'cancellazione definitivamente Print light
                    If EliminaDefinitivamenteLight(Sistema, "so_prints", Operazione("gguid"), errore) = False Then Return False
                Case 23 'cancellazione definitivamente Script light
                    If EliminaDefinitivamenteLight(Sistema, "so_scripts", Operazione("gguid"), errore) = False Then Return False
                Case 24 'cancellazione definitivamente ScriptLua light
                    If EliminaDefinitivamenteLight(Sistema, "so_scriptslua", Operazione("gguid"), errore) = False Then Return False
                Case 25 'cancellazione definitivamente Archivi Light
                    If EliminaDefinitivamenteLight(Sistema, "so_archives", Operazione("gguid"), errore) = False Then Return False
                Case 26 'cancellazione definitivamente Mail Light
                    If EliminaDefinitivamenteLight(Sistema, "so_mails", Operazione("gguid"), errore) = False Then Return False
            End Select
        Catch ex As Exception
            ' Any exception raised in a case lands here, including a missing key in Operazione, a
            ' JSON property that is absent, or a cast of a token to JObject or JArray that does
            ' not fit. The operation reports the fixed code E249Q with the exception message. The
            ' UPDATE of the failing case has not run yet.
            errore.CodiceErrore = "E249Q"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Converts the value with Convert.ToString, which gives an empty string for Nothing, and
    ''' passes it through MMain.NT.CONVAP. Every gguid placed between quotes in the SELECT and
    ''' UPDATE statements above goes through here.
    ''' </summary>
    Private Function TestoSql(valore As Object) As String
        Return MMain.NT.CONVAP(Convert.ToString(valore))
    End Function

End Class
