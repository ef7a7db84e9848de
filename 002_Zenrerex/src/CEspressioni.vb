Imports System.Text.RegularExpressions
''' <summary>
''' Evaluates the calculated-field expressions and the lookup triggers of a table row (CTabella plus
''' DataRow) or of a detail (IDettaglio), writing the results back into the row or the detail
''' fields.
''' </summary>
Friend Class CEspressioni
    ''' <summary>
    ''' Tells InserisciValoriCampi which function is being expanded: with Nessuna, dotted
    ''' "table.column" codes are rejected; with Somma, they become column totals; with Condizione,
    ''' they are left as written.
    ''' </summary>
    Public Enum TipoFunzione
        Nessuna = 0
        Condizione = 1
        Somma = 2
    End Enum
    ''' <summary>
    ''' Filled by CalcolaTriggerTabella with the destination names that were already in
    ''' CampiCalcolati when the call began. It is cleared at the start of every such call, so it
    ''' only reflects the latest trigger.
    ''' </summary>
    Public AbbinamentiEseguiti As New List(Of String)
    ''' <summary>
    ''' Holds the NCalc expression most recently built by any method of the class. Each evaluation
    ''' assigns a new instance here, so nothing evaluated earlier is kept between calls.
    ''' </summary>
    WithEvents Espressione As NCalc.Expression
    ''' <summary>
    ''' Runs every entry of Tabella.Espressioni in order on one row. Each entry is a JSON object
    ''' whose "exp" is the formula and whose "key" is the destination column wrapped in one
    ''' delimiter character on each side. Later entries see values written by earlier entries and by
    ''' the scripts run after each one. Returns False only when function resolution or field
    ''' substitution fails, or an unexpected exception occurs. A failed NCalc evaluation only fills
    ''' errore and moves on.
    ''' </summary>
    Public Function CalcolaEspressioniTabella(ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim espressione1 As String = ""
        Dim fullkey As String = ""
        Dim chiave As String = ""
        errore.Reset()
        Try
            For Each Voce As Newtonsoft.Json.Linq.JObject In Tabella.Espressioni
                ' Spaces are removed before anything else, so operator and function detection
                ' below never has to handle whitespace.
                espressione1 = Replace(Voce.Item("exp").ToString, " ", "")
                fullkey = espressione1
                ' Strips the first and last character of the key, so "[TOT]" becomes the column
                ' name "TOT". A key shorter than two characters makes Mid fail and ends in the
                ' outer catch.
                chiave = Mid(Voce.Item("key").ToString, 2, Len(Voce.Item("key").ToString) - 2)
                ' Function calls such as ROO( or IF( are replaced by their results first. Field
                ' codes are substituted only afterwards, so functions receive their arguments with
                ' field codes still in place, and each Risolvi_ method substitutes them itself
                ' where needed.
                If Not RisolviEspressione(Nothing, Tabella, Riga, espressione1, errore) Then
                    Return False
                End If
                ' PerSQL False and PerEspressione True: every row or detail field becomes its
                ' string value with commas turned into dots, and any non-numeric value becomes
                ' "0", so NCalc always gets a number.
                If Not InserisciValoriCampi(Nothing, Tabella, Riga, espressione1, TipoFunzione.Nessuna, errore, False, True) Then
                    Return False
                End If
                ' Any arithmetic character sends the text to NCalc, including a leading minus. So
                ' "-5" is evaluated by NCalc, while "5" or plain text is stored directly by the
                ' branch below.
                If espressione1.Contains("+") Or espressione1.Contains("-") Or espressione1.Contains("*") Or espressione1.Contains("/") Or espressione1.Contains("^") Then
                    Espressione = New NCalc.Expression(espressione1)
                    AddHandler Espressione.EvaluateFunction, AddressOf ValutazioneEspressione
                    Espressione.Options = NCalc.EvaluateOptions.NoCache
                    Try
                        ' The evaluated object is stored as is. The DataRow converts it to the
                        ' column type when it is assigned.
                        Riga(chiave) = Espressione.Evaluate()
                    Catch ex As Exception
                        ' The failure is recorded but not returned: the loop continues with the
                        ' next expression, and the method can still end with True while errore
                        ' carries E086A.
                        errore.CodiceErrore = "E086A"
                        errore.MessaggioErrore = ex.Message & " (" & fullkey & ")"
                        ' The fallback depends on the type of the value currently in the cell.
                        ' Numeric cells are reset to 0 and anything else, including DBNull, is
                        ' reset to an empty string.
                        Select Case Riga(chiave).GetType.ToString
                            Case "System.Double", "System.Int32", "System.Single"
                                Riga(chiave) = 0
                            Case Else
                                Riga(chiave) = ""
                        End Select

                    End Try
                Else
                    ' With no operator the expression is already a final value. Example: "12.5"
                    ' goes into a Double cell as Val("12.5") = 12.5, while a text cell gets the
                    ' string itself.
                    Select Case Riga(chiave).GetType.ToString
                        Case "System.Double", "System.Int32", "System.Single"
                            ' Val reads only a leading number with a dot as the decimal point, so
                            ' "3.5kg" gives 3.5 and text without digits gives 0.
                            Riga(chiave) = Val(espressione1)
                            ' ListaModificatori maps this column to another column of the same row
                            ' that holds a modifier string. It is applied only when that column is
                            ' not empty, for example a price of 100 with modifier "10" becomes 90.
                            If Tabella.ListaModificatori.ContainsKey(chiave) Then
                                If Riga(Tabella.ListaModificatori.Item(chiave)) <> "" Then
                                    Riga(chiave) = RisolviModificatori(Riga(chiave), Riga(Tabella.ListaModificatori.Item(chiave)))
                                End If

                            End If
                        Case Else
                            Riga(chiave) = espressione1
                    End Select

                End If
                'Script virtuale triggerizzato (25 - trv)
                If MMain.NT.Sistema.IndiceScript.ContainsKey(Tabella.NomeTabella & "-" & 25) Then
                    ' The script registered under the table name plus "-25" runs after each
                    ' expression with the table, the row and the field just written. A False
                    ' result only shows the message, and the remaining expressions are still
                    ' calculated.
                    If CObj(MMain.NT.Sistema.IndiceScript(Tabella.NomeTabella & "-" & 25)).Execute(MMain.FM, MMain.NT, MMain.DB, Tabella, Riga, Tabella.ElencoCampi(chiave), errore) = False Then
                        MMain.FM.VisualizzaErrore(errore.MessaggioErrore)
                    End If
                End If

                'Script LUA triggerizzato (25 - trv)
                If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(Tabella.NomeTabella & "-" & 25) Then
                    ' Every Lua script registered under the same key runs in turn. Before each run
                    ' its tableview, datarow and datafield globals are pointed at the current
                    ' table, row and destination field, so the script works on the value just
                    ' calculated.
                    For Each sc As CLUA.CScriptLUA In MMain.NT.Sistema.IndiceScriptLUA(Tabella.NomeTabella & "-" & 25)
                        CType(sc.Script.Globals("tableview"), CLUA.TableView).Tabella = Tabella
                        CType(sc.Script.Globals("datarow"), CLUA.DataRow).Riga = Riga
                        CType(sc.Script.Globals("datafield"), CLUA.DataField).Campo = Tabella.ElencoCampi(chiave)
                        If Not MMain.LUA.Esegui(sc, errore, True) Then MMain.FM.VisualizzaErrore(errore.MessaggioErrore)
                    Next
                End If
            Next
            ' Reached when every entry has been processed, including entries whose NCalc
            ' evaluation failed and left an E086A error in errore.
            Return True
        Catch ex As Exception
            ' The message includes the expression as reduced so far and the original text, so a
            ' failure can be traced to the entry that caused it.
            errore.CodiceErrore = "E086"
            errore.MessaggioErrore = ex.Message & " - " & espressione1 & " - " & fullkey
            Return False
        End Try

    End Function

    Private Sub ValutazioneEspressione(ByVal name As String, ByVal args As NCalc.FunctionArgs) Handles Espressione.EvaluateFunction

    End Sub

    ''' <summary>
    ''' Applies a chain of percentage modifiers to a value, token by token, from left to right. Each
    ''' step works on the result of the previous one, so "10+5" on 100 gives 100 → 90 → 85.5, not
    ''' 85. Any exception is swallowed and the value reached so far is returned.
    ''' </summary>
    Public Function RisolviModificatori(ByVal ValoreIniziale As Single, ByVal Modificatori As String) As Single
        Try
            ' A space is inserted before every sign, so that "10+5-2" splits into "10", "+5" and
            ' "-2". A sign glued to its number is how a token carries its direction.
            Modificatori = Replace(Modificatori, "+", " +")
            Modificatori = Replace(Modificatori, "-", " -")
            ' Consecutive spaces produce empty tokens. These match none of the cases below and
            ' leave the value unchanged.
            Dim lista = Split(Modificatori, " ")
            For Each mod1 As String In lista
                mod1 = Replace(mod1, ",", ".")
                ' A bare number with no sign takes off that percentage: 200 with "25" gives 200 -
                ' 50 = 150.
                If IsNumeric(mod1) And Mid(mod1, 1, 1) <> "+" And Mid(mod1, 1, 1) <> "-" Then
                    ValoreIniziale = ValoreIniziale - ValoreIniziale / 100 * Val(mod1)
                End If
                ' A token starting with "+" takes off the percentage that follows it, and one
                ' starting with "-" adds it. Example: 100 with "-10" gives 110. A token with
                ' non-numeric text after the sign is ignored.
                Select Case Mid(mod1, 1, 1)
                    Case "+"
                        If IsNumeric(Mid(mod1, 2)) Then
                            ValoreIniziale = ValoreIniziale - ValoreIniziale / 100 * Val(Mid(mod1, 2))
                        End If
                    Case "-"
                        If IsNumeric(Mid(mod1, 2)) Then
                            ValoreIniziale = ValoreIniziale + ValoreIniziale / 100 * Val(Mid(mod1, 2))
                        End If
                End Select
                ' Two-letter prefixes: PP adds a percentage, PM subtracts one, and VV replaces the
                ' value outright. Example: "VV19.9" sets 19.9 and discards every earlier step.
                ' Later tokens still apply to the new value.
                Select Case Mid(mod1, 1, 2)
                    Case "PP"
                        ValoreIniziale = ValoreIniziale + ValoreIniziale / 100 * Val(Mid(mod1, 3))
                    Case "PM"
                        ValoreIniziale = ValoreIniziale - ValoreIniziale / 100 * Val(Mid(mod1, 3))
                    Case "VV"
                        ' Val of a suffix with no digits gives 0, so a bare "VV" sets the value to
                        ' 0.
                        ValoreIniziale = Val(Mid(mod1, 3))
                End Select
            Next
        Catch ex As Exception
        End Try
        ' Single precision is kept throughout, so results such as 85.5 can come back with small
        ' binary rounding differences.
        Return ValoreIniziale
    End Function

    ''' <summary>
    ''' Fills destination columns of a row from a JSON trigger. Its "ABBI" array maps FROM sources
    ''' to TO fields, "cond" lists conditions that must all hold, and "sql" is an optional lookup
    ''' query. Every destination that gets a value is added to CampiCalcolati and removed from
    ''' CampiSbiancati. Destinations that could not be filled go into CampiSbiancati. The two lists
    ''' are shared with the caller across successive triggers, so they decide which fields later
    ''' triggers may overwrite.
    ''' </summary>
    Public Function CalcolaTriggerTabella(ByVal Trigger As Newtonsoft.Json.Linq.JObject, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByVal Dettaglio As IDettaglio, ByRef CampiCalcolati As List(Of String), ByRef CampiSbiancati As List(Of String), ByRef errore As CPocketSell.CErrore) As Boolean
        Dim condizioniSod As Boolean = True
        errore.Reset()
        Try
            ' Counts how many destinations of this trigger were already filled by earlier triggers
            ' or by hand. The test below needs this count to be rebuilt for each call.
            AbbinamentiEseguiti.Clear()
            For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                Dim campodest1 = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                If CampiCalcolati.Contains(campodest1) Then AbbinamentiEseguiti.Add(campodest1)
            Next
            ' When every destination is already calculated, the trigger does nothing and succeeds.
            ' Example: two mappings whose TO fields are both in CampiCalcolati give a count of 2,
            ' which is at least 2.
            If AbbinamentiEseguiti.Count >= Trigger.Item("ABBI").Count Then
                'Se l'abbinamento è stato calcolato manualmente non lo elaboro
                Return True
            End If
            ' Conditions are combined with AND: the first one that fails sets condizioniSod to
            ' False and stops the loop, so later conditions are never read. A condition whose CO
            ' code matches no case is ignored.
            If Trigger.Item("cond").Count > 0 Then
                For Each condizione As Newtonsoft.Json.Linq.JObject In Trigger.Item("cond")
                    Select Case CInt(condizione.Item("CO"))
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_uguale
                            ' Equality compares text: the cell is converted to a string by the
                            ' database helper and must match V1 exactly, case included.
                            If MMain.DB.ConvertiValoreRigaInStringa(MMain.NT.Sistema, Tabella.TabellaDati.Columns(MMain.NT.NPAR(condizione.Item("C").ToString)), Riga(MMain.NT.NPAR(condizione.Item("C").ToString)), True) <> condizione.Item("V1").ToString Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_diverso
                            If MMain.DB.ConvertiValoreRigaInStringa(MMain.NT.Sistema, Tabella.TabellaDati.Columns(MMain.NT.NPAR(condizione.Item("C").ToString)), Riga(MMain.NT.NPAR(condizione.Item("C").ToString)), True) = condizione.Item("V1").ToString Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore
                            ' The ordering conditions compare the raw cell value against V1 read
                            ' as a Double. A DBNull or non-numeric cell makes the comparison
                            ' throw, which ends the method with E087.
                            If Not (Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) < CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore_uguale
                            If Not (Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) <= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore
                            If Not (Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) > CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore_uguale
                            If Not (Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) >= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_compreso
                            ' Compreso means strictly between V1 and V2, with both bounds
                            ' excluded. With V1 = 10 and V2 = 20, a value of 15 passes, while 10
                            ' or 20 fail.
                            If (Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) <= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString))) Or Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) >= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V2").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_non_compreso
                            ' Non compreso is the exact opposite: it fails only for values
                            ' strictly between V1 and V2. With 10 and 20, a value of 10 passes and
                            ' 15 fails.
                            If (Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) > CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString))) And Riga(MMain.NT.NPAR(condizione.Item("C").ToString)) < CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V2").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_contiene
                            ' Containment checks whether the cell's string form includes V1
                            ' anywhere, case-sensitively, for example "ABC123" contains "C12".
                            If Not MMain.DB.ConvertiValoreRigaInStringa(MMain.NT.Sistema, Tabella.TabellaDati.Columns(MMain.NT.NPAR(condizione.Item("C").ToString)), Riga(MMain.NT.NPAR(condizione.Item("C").ToString)), True).Contains(condizione.Item("V1").ToString) Then
                                condizioniSod = False
                                Exit For
                            End If
                    End Select
                Next
            End If
            ' From here on, the trigger either fills its destinations from a query, fills them
            ' from expressions on the same row, or marks them all as blanked.
            If condizioniSod Then 'se tutte le condizioni sono soddisfatte
                Dim sql = Trigger.Item("sql").ToString
                If sql <> "" Then
                    ' PerSQL True turns each field code into a literal formatted for SQL by the
                    ' database helper, instead of the plain numeric text used for expressions.
                    If Not InserisciValoriCampi(Dettaglio, Tabella, Riga, sql, TipoFunzione.Nessuna, errore, True, False) Then
                        Return False
                    End If
                    'Ordinamento per indice
                    If InStr(LCase(sql), "order") = 0 Then
                        ' Any occurrence of "order" anywhere in the text, in any case, stops the
                        ' default " order by ind" from being appended. This includes a column name
                        ' that only contains the word.
                        sql += " order by ind"
                    End If
                    Dim TO1 As String = ""
                    Try
                        ' The query runs inside its own Try. A failing query only blanks the
                        ' destinations, and the method still returns True.
                        Dim tabella1 = MMain.NT.Sistema.Tabella(sql)
                        Dim FROM As String = ""
                        If tabella1.Rows.Count > 0 Then
                            For Each Riga1 As DataRow In tabella1.Rows
                                ' Only the first row that is not deleted is used: once its
                                ' mappings are written, Exit For leaves the row loop.
                                If Riga1.RowState <> DataRowState.Deleted Then
                                    For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                                        FROM = abbinamento.Item("FROM").ToString
                                        TO1 = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                                        FROM = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, Riga1, FROM, False)
                                        ' The type is taken from the value currently in the cell.
                                        ' Double cells get the looked-up text with dots changed to
                                        ' commas before CDbl, so the conversion expects a comma
                                        ' decimal separator, and other cells receive the text
                                        ' unchanged.
                                        If TypeOf (Riga(TO1)) Is Double Then
                                            Riga(TO1) = CDbl(Replace(FROM, ".", ","))
                                        Else
                                            Riga(TO1) = FROM
                                        End If
                                        ' Each write is reported to the table through
                                        ' CambioValoriRiga before the next mapping is processed.
                                        ' On this query path the destination is written even if it
                                        ' was already in CampiCalcolati.
                                        Tabella.CambioValoriRiga(Tabella.ElencoCampi(TO1), Riga, True)
                                        CampiCalcolati.Add(TO1)
                                        If CampiSbiancati.Contains(TO1) Then CampiSbiancati.Remove(TO1)
                                    Next
                                    Exit For
                                End If
                            Next
                        Else
                            ' An empty result blanks only destinations that are neither calculated
                            ' nor already blanked, so neither list gains duplicates here.
                            For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                                Dim campodest1 = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                                If Not CampiCalcolati.Contains(campodest1) And Not CampiSbiancati.Contains(campodest1) Then CampiSbiancati.Add(campodest1)
                            Next
                        End If
                    Catch ex As Exception
                        ' When the query throws, every destination is appended to CampiSbiancati
                        ' with no check, including ones already calculated or already listed.
                        For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                            Dim campodest1 = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                            CampiSbiancati.Add(campodest1)

                        Next
                    End Try

                Else
                    'Se sql è vuoto
                    Dim FROM As String = ""
                    Dim TO1 As String = ""
                    Dim tipoabb1 As String = ""
                    ' Without a query, each FROM is resolved against the same table and row.
                    ' Destinations already in CampiCalcolati are skipped, so an earlier or manual
                    ' value is kept.
                    For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                        TO1 = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                        FROM = abbinamento.Item("FROM").ToString
                        If CampiCalcolati.Contains(TO1) Then Continue For
                        tipoabb1 = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, Tabella, Riga, FROM)
                        ' For Double cells the text has dots changed to commas and is read with
                        ' Val. Val stops at the first comma, so "3.5" becomes 3. A conversion
                        ' exception stores 0.
                        If TypeOf (Riga(TO1)) Is Double Then
                            Try
                                Riga(TO1) = Val(Replace(tipoabb1, ".", ","))
                            Catch
                                Riga(TO1) = 0
                            End Try
                        Else
                            Riga(TO1) = tipoabb1
                        End If
                        Tabella.CambioValoriRiga(Tabella.ElencoCampi(TO1), Riga, True)
                        CampiCalcolati.Add(TO1)
                        If CampiSbiancati.Contains(TO1) Then CampiSbiancati.Remove(TO1)
                    Next
                End If
            Else
                ' Unmet conditions send every destination to CampiSbiancati with no duplicate
                ' check. No cell is modified here.
                For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                    Dim campodest1 = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                    CampiSbiancati.Add(campodest1)
                Next
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E087"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The detail counterpart of CalcolaTriggerTabella. It reads conditions from detail fields and
    ''' writes results into IDettaglio.ElencoCampi, refreshing each field's control when it has one.
    ''' Unlike the table version it has no CampiSbiancati: destinations that cannot be filled are
    ''' reset to the default value of their field type. Fields already in CampiCalcolati are never
    ''' overwritten on any path.
    ''' </summary>
    Public Function CalcolaTriggerDettaglio(ByVal Trigger As Newtonsoft.Json.Linq.JObject, ByVal Dettaglio As IDettaglio, ByRef CampiCalcolati As List(Of String), ByRef errore As CPocketSell.CErrore) As Boolean
        Dim condizioniSod As Boolean = True
        errore.Reset()
        Try
            ' The same condition kinds and AND logic as the table version, but each field value
            ' comes from ValoreCampo. Text comparisons use the field conversion helper instead of
            ' the row one.
            If Trigger.Item("cond").Count > 0 Then
                For Each condizione As Newtonsoft.Json.Linq.JObject In Trigger.Item("cond")
                    Select Case CInt(condizione.Item("CO"))
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_uguale
                            If MMain.DB.ConvertiValoreCampoInStringa(MMain.NT.Sistema, Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)), Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo, True) <> condizione.Item("V1").ToString Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_diverso
                            If MMain.DB.ConvertiValoreCampoInStringa(MMain.NT.Sistema, Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)), Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo, True) = condizione.Item("V1").ToString Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore
                            ' A DBNull or non-numeric ValoreCampo makes this comparison throw,
                            ' which ends the method with E088.
                            If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo < CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore_uguale
                            If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo <= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore
                            If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo > CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore_uguale
                            If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo >= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_compreso
                            ' The same exclusive range as the table version: a value of exactly V1
                            ' or V2 counts as outside the range.
                            If (Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo <= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString))) Or Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo >= CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V2").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_non_compreso
                            If (Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo > CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V1").ToString))) And Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo < CDbl(MMain.NT.CONVI(CDbl(condizione.Item("V2").ToString)))) Then
                                condizioniSod = False
                                Exit For
                            End If
                        Case CCondizione.TipoCondizioniTrigger.Campo_Costante_contiene
                            If Not MMain.DB.ConvertiValoreCampoInStringa(MMain.NT.Sistema, Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)), Dettaglio.ElencoCampi(MMain.NT.NPAR(condizione.Item("C").ToString)).ValoreCampo, True).Contains(condizione.Item("V1").ToString) Then
                                condizioniSod = False
                                Exit For
                            End If
                    End Select
                Next
            End If

            ' Even with all conditions met, the trigger proceeds only if at least one destination
            ' is still not calculated. Otherwise condizioniSod stays False, and the Else branch at
            ' the end finds nothing left to reset.
            If condizioniSod Then
                condizioniSod = False
                'Se è sodisfatta la condizione, ma non ci sono abbinamenti da calcolare esco. (Metodo EliminaRiga() Dettaglio)
                For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                    Dim campodest1 = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                    If Not CampiCalcolati.Contains(campodest1) Then
                        condizioniSod = True
                        Exit For
                    End If
                Next
            End If

            If condizioniSod Then 'se tutte le condizioni sono soddisfatte
                Dim sql = Trigger.Item("sql").ToString
                If sql <> "" Then
                    ' No table or row is passed here, so only detail fields and constants are
                    ' substituted into the query. PerSQL formats each one as a SQL literal.
                    If Not InserisciValoriCampi(Dettaglio, Nothing, Nothing, sql, TipoFunzione.Nessuna, errore, True, False) Then
                        Return False
                    End If
                    'Ordinamento per indice
                    If InStr(LCase(sql), "order") = 0 Then
                        sql += " order by ind"
                    End If
                    Dim abbField As String = ""
                    Try
                        ' As in the table version, a query exception is caught locally and only
                        ' resets the destinations to their defaults.
                        Dim tabella1 = MMain.NT.Sistema.Tabella(sql)
                        Dim destField As String = ""
                        Dim tabDest As String = ""
                        If tabella1.Rows.Count > 0 Then
                            For Each Riga1 As DataRow In tabella1.Rows
                                If Riga1.RowState <> DataRowState.Deleted Then
                                    For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                                        destField = abbinamento.Item("FROM").ToString
                                        abbField = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                                        ' The FROM text is resolved through CreaAbbinamenti
                                        ' against a row of the query result, giving the value for
                                        ' this destination.
                                        tabDest = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, tabella1.Rows(0), destField, False)
                                        If Not CampiCalcolati.Contains(abbField) Then
                                            ' ValoreCampo and the visible control are both set
                                            ' before CambioValoreCampo runs, so handlers for the
                                            ' change see the new value in both places.
                                            Dettaglio.ElencoCampi(abbField).ValoreCampo = tabDest
                                            If Not IsNothing(Dettaglio.ElencoCampi(abbField).Controllo) Then
                                                Dettaglio.ElencoCampi(abbField).Controllo(False) = tabDest
                                            End If

                                            ' The field is marked calculated only after the change
                                            ' has been reported, so further triggers fired by this
                                            ' change may still overwrite it.
                                            Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(abbField))
                                            CampiCalcolati.Add(abbField)
                                        End If
                                    Next
                                    Exit For
                                End If
                            Next
                        Else
                            ' An empty result resets each destination not yet calculated to the
                            ' default for its type and reports the change. The field is not added
                            ' to CampiCalcolati, so a later trigger can still fill it.
                            For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                                abbField = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                                If Not CampiCalcolati.Contains(abbField) Then
                                    Dettaglio.ElencoCampi(abbField).ValoreCampo = MMain.DB.ValoreDefaultCampo(Dettaglio.ElencoCampi(abbField).TipoCampo)
                                    If Not IsNothing(Dettaglio.ElencoCampi(abbField).Controllo) Then
                                        Dettaglio.ElencoCampi(abbField).Controllo(False) = Dettaglio.ElencoCampi(abbField).ValoreCampo
                                    End If
                                    Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(abbField))
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' A query exception takes the same reset path as an empty result.
                        For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                            abbField = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                            If Not CampiCalcolati.Contains(abbField) Then
                                Dettaglio.ElencoCampi(MMain.NT.NPAR(abbinamento.Item("TO").ToString)).ValoreCampo = MMain.DB.ValoreDefaultCampo(Dettaglio.ElencoCampi(abbField).TipoCampo)
                                If Not IsNothing(Dettaglio.ElencoCampi(abbField).Controllo) Then
                                    Dettaglio.ElencoCampi(abbField).Controllo(False) = Dettaglio.ElencoCampi(abbField).ValoreCampo
                                End If
                                Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(abbField))
                            End If

                        Next
                    End Try

                Else
                    'Se sql è vuoto
                    Dim destField As String = ""
                    Dim abbField As String = ""
                    Dim tipoabb1 As String = ""
                    ' Without a query, each FROM is resolved by CreaAbbinamenti against the detail
                    ' itself. The result is stored as returned, with no numeric conversion.
                    For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                        abbField = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                        destField = abbinamento.Item("FROM").ToString
                        If Not CampiCalcolati.Contains(abbField) Then
                            tipoabb1 = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, Dettaglio, destField)
                            Dettaglio.ElencoCampi(abbField).ValoreCampo = tipoabb1
                            If Not IsNothing(Dettaglio.ElencoCampi(abbField).Controllo) Then
                                Dettaglio.ElencoCampi(abbField).Controllo(False) = Dettaglio.ElencoCampi(abbField).ValoreCampo
                            End If
                            Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(abbField))
                            CampiCalcolati.Add(abbField)
                        End If
                    Next

                End If
            Else
                Dim abbField As String = ""
                ' When the conditions fail, destinations not yet calculated are reset to their
                ' defaults and their controls are refreshed. Unlike the other reset paths,
                ' CambioValoreCampo is not called here.
                For Each abbinamento As Newtonsoft.Json.Linq.JObject In Trigger.Item("ABBI")
                    abbField = MMain.NT.NPAR(abbinamento.Item("TO").ToString)
                    If Not CampiCalcolati.Contains(abbField) Then
                        Dettaglio.ElencoCampi(MMain.NT.NPAR(abbinamento.Item("TO").ToString)).ValoreCampo = MMain.DB.ValoreDefaultCampo(Dettaglio.ElencoCampi(abbField).TipoCampo)
                        If Not IsNothing(Dettaglio.ElencoCampi(abbField).Controllo) Then
                            Dettaglio.ElencoCampi(abbField).Controllo(False) = Dettaglio.ElencoCampi(abbField).ValoreCampo
                        End If
                    End If

                Next


            End If
        Catch ex As Exception
            errore.CodiceErrore = "E088"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The detail counterpart of CalcolaEspressioniTabella. It resolves each expression the same
    ''' way but writes into ElencoCampi. An NCalc failure is not caught per entry: it ends the whole
    ''' call with E089 and returns False, so later expressions are not calculated. No scripts are
    ''' run here.
    ''' </summary>
    Public Function CalcolaEspressioniDettaglio(ByVal Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Dim espressione1 As String = ""
        Dim chiave As String = ""
        Dim fullkey As String = ""
        Try
            ' Each entry is processed in order, so an expression can use a detail field written by
            ' an earlier entry of the same list.
            For Each Voce As Newtonsoft.Json.Linq.JObject In Dettaglio.Espressioni
                espressione1 = Replace(Voce.Item("exp").ToString, " ", "")
                fullkey = espressione1
                ' The same delimiter stripping as the table version: "{NETTO}" or "[NETTO]" gives
                ' the field name NETTO.
                chiave = Mid(Voce.Item("key").ToString, 2, Len(Voce.Item("key").ToString) - 2)
                If Not RisolviEspressione(Dettaglio, Nothing, Nothing, espressione1, errore) Then
                    Return False
                End If
                If Not InserisciValoriCampi(Dettaglio, Nothing, Nothing, espressione1, TipoFunzione.Nessuna, errore, False, True) Then
                    Return False
                End If
                Dim risultato As Object = Nothing
                ' Only text containing an arithmetic character is evaluated. Otherwise the
                ' substituted string is the result, for example "42" or a non-numeric text.
                If espressione1.Contains("+") Or espressione1.Contains("-") Or espressione1.Contains("*") Or espressione1.Contains("/") Or espressione1.Contains("^") Then
                    Espressione = New NCalc.Expression(espressione1)
                    AddHandler Espressione.EvaluateFunction, AddressOf ValutazioneEspressione
                    Espressione.Options = NCalc.EvaluateOptions.NoCache
                    ' Unlike the table version there is no inner Try here: an evaluation error
                    ' goes straight to the outer catch.
                    risultato = Espressione.Evaluate()
                Else
                    risultato = espressione1
                End If
                ' A key that names no detail field is silently skipped: the expression is
                ' evaluated but its value is lost.
                If Dettaglio.ElencoCampi.ContainsKey(chiave) Then
                    Dettaglio.ElencoCampi(chiave).ValoreCampo = risultato
                    If Not IsNothing(Dettaglio.ElencoCampi(chiave).Controllo) Then
                        ' For fields shown in a control, numeric results have commas turned into
                        ' dots and are read back with Val. The control and ValoreCampo then hold
                        ' the same Double. Example: "7,25" becomes 7.25.
                        If IsNumeric(risultato) Then
                            risultato = Val(Replace(risultato, ",", "."))
                        End If
                        Dettaglio.ElencoCampi(chiave).ValoreCampo = risultato
                        Dettaglio.ElencoCampi(chiave).Controllo(True) = risultato
                    End If
                    ' The change is reported for every field written, whether or not it has a
                    ' control.
                    Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(chiave))
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E089"
            errore.MessaggioErrore = ex.Message & " | " & espressione1 & " | " & fullkey
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The single entry point used by both evaluation paths and by every Risolvi_ method on its own
    ''' parameters. Its return value and errore come from RisolviFunzioni.
    ''' </summary>
    Public Function RisolviEspressione(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Espressione As String, ByRef errore As CPocketSell.CErrore) As Boolean
        If Not RisolviFunzioni(Dettaglio, Tabella, Riga, Espressione, errore) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Replaces every function call in the text with its result, working from the leftmost match
    ''' and starting again from the beginning after each replacement. Nested calls are handled
    ''' because each Risolvi_ method first calls RisolviEspressione on its own arguments. Example:
    ''' "ROO(SUM(1,2.5))" becomes "3.5": ROO reduces SUM(1,2.5) to "3.5" and rounds it. A call to an
    ''' unrecognised name is replaced by its bare arguments, so "ABC(5)" becomes "5".
    ''' </summary>
    Public Function RisolviFunzioni(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Espressione As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Espressione = Replace(Espressione, " ", "")
            ' A function is any run of letters directly followed by "(". Parentheses used only for
            ' grouping are not matched and are left for NCalc.
            Dim regex1 As New Regex("[A-Za-z]+\(")
            Dim Cursor As Integer = 0
            Dim result As Match = regex1.Match(Espressione)
            'Ricerca delle funzioni
            Do While result.Success
                ' The index after the "(" counted from zero is the same number as the 1-based
                ' position of the "(" itself. That is why the Mid scan below starts on the opening
                ' parenthesis and the counter goes up to 1 first.
                Dim PrimaParentesi1 As Integer = result.Index + result.Length
                ' The name is upper-cased, so "roo(", "Roo(" and "ROO(" all select the same
                ' function.
                Dim NomeFunzione As String = UCase(Espressione.Substring(result.Index, result.Length - 1))
                Dim ContatoreParentesi As Integer = 0
                Dim Parentesi1 As Integer = PrimaParentesi1
                'Parto dalla parentesi della funzione per cercare la chiusura dell'espressione associata
                Do
                    ' Reaching past the end means the call was never closed. The counter is then
                    ' still positive and the check below reports E090.
                    If Parentesi1 > Espressione.Length Then Exit Do
                    ' The scan walks 1-based positions and keeps a running parenthesis depth.
                    ' Example: for "ROO(1.234)" the "(" at position 4 raises it to 1, the ")" at
                    ' position 10 brings it back to 0, and Parentesi1 stops at 11, one past the
                    ' closing parenthesis.
                    Select Case Mid(Espressione, Parentesi1, 1)
                        Case "("
                            ContatoreParentesi += 1
                        Case ")"
                            ContatoreParentesi -= 1
                    End Select
                    Parentesi1 += 1
                Loop While ContatoreParentesi > 0
                ' The arguments are the text between the parentheses. With the numbers above,
                ' Mid(s, 5, 11 - 4 - 2) gives "1.234".
                If ContatoreParentesi = 0 Then
                    'Sostituisco la parte di formula che contiene le funzioni annidate.
                    Dim ParametriFunzione1 As String = Mid(Espressione, PrimaParentesi1 + 1, Parentesi1 - PrimaParentesi1 - 2)
                    ' Each handler receives the arguments ByRef and overwrites them with its
                    ' result. A handler returning False aborts the whole resolution with the
                    ' errore it filled in.
                    Select Case NomeFunzione
                        Case "ROO" 'Funzione Round 
                            If Not Risolvi_ROO(Dettaglio, Tabella, Riga, ParametriFunzione1, errore) Then Return False
                        Case "DAYS" 'Funzione giorni
                            If Not Risolvi_DAY(Dettaglio, Tabella, Riga, ParametriFunzione1, errore) Then Return False
                        ' A leading letter before an upper-case name, as in "XHOURS(", is captured
                        ' in the name and falls through to the unrecognised case.
                        Case "HOURS" 'Funzione ore
                            If Not Risolvi_HOURS(Dettaglio, Tabella, Riga, ParametriFunzione1, errore) Then Return False
                        Case "IF" 'Funzione condizionale
                            If Not Risolvi_IF(Dettaglio, Tabella, Riga, ParametriFunzione1, errore) Then Return False
                        Case "SUM" 'Funzione somma
                            If Not Risolvi_SUM(Dettaglio, Tabella, Riga, ParametriFunzione1, errore) Then Return False
                    End Select
                    'Sostituisco il risultato della funzione al posto della funzione stessa
                    Espressione = Espressione.Substring(Cursor, result.Index) & ParametriFunzione1 & Espressione.Substring(PrimaParentesi1 + 1 + Parentesi1 - PrimaParentesi1 - 2)
                    Espressione = Replace(Espressione, " ", "")
                Else
                    errore.CodiceErrore = "E090"
                    errore.MessaggioErrore = MMain.NT.TR("WRONGEXPRESSION")
                    Return False
                End If
                ' Searching again from the start is required, because the replacement shifts every
                ' later position and may expose further calls.
                result = regex1.Match(Espressione)
            Loop
        Catch ex As Exception
            errore.CodiceErrore = "E090"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Rounds its argument to two decimals. Nested functions inside the argument are resolved
    ''' first. A plain number is rounded directly. A formula with an arithmetic character is
    ''' evaluated by NCalc and then rounded. Anything else is returned unchanged. The result always
    ''' uses a dot as the decimal separator.
    ''' </summary>
    Public Function Risolvi_ROO(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Parametri As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Not RisolviEspressione(Dettaglio, Tabella, Riga, Parametri, errore) Then Return False
            ' No field substitution happens here. A bracketed field code therefore reaches NCalc
            ' as written and must be resolvable there.
            If IsNumeric(Parametri) Then
                ' The dot is swapped for a comma before CSng, so this conversion expects a comma
                ' decimal separator. Math.Round on 1.234 gives 1.23, written back as "1.23".
                Dim NumeroDecimali1 As Single = Math.Round(CSng(Replace(Parametri, ".", ",")), 2)
                Parametri = Replace(CStr(NumeroDecimali1), ",", ".")
            Else
                Dim risultato As Single = 0
                ' The NCalc result is stored in a Single before rounding, so large or very precise
                ' values lose digits.
                If Parametri.Contains("+") Or Parametri.Contains("-") Or Parametri.Contains("*") Or Parametri.Contains("/") Or Parametri.Contains("^") Then
                    Espressione = New NCalc.Expression(Parametri)
                    AddHandler Espressione.EvaluateFunction, AddressOf ValutazioneEspressione
                    Espressione.Options = NCalc.EvaluateOptions.NoCache
                    risultato = Espressione.Evaluate()
                    Parametri = Replace(CStr(Math.Round(risultato, 2)), ",", ".")
                End If
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E091A"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds a comma-separated list of values. Nested functions are resolved first. Then field codes
    ''' are substituted in Somma mode, which turns "table.column" codes into column totals. Example:
    ''' "2,3.5,[QTA]" with QTA = 4 gives "9.5".
    ''' </summary>
    Public Function Risolvi_SUM(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Parametri As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Not RisolviEspressione(Dettaglio, Tabella, Riga, Parametri, errore) Then Return False
            ' Substituted field values already have commas turned into dots, so a decimal value
            ' such as 3,5 cannot be split into two list items by the Split below.
            If Not InserisciValoriCampi(Dettaglio, Tabella, Riga, Parametri, TipoFunzione.Somma, errore, False, True) Then Return False
            ' An empty item or non-numeric text contributes 0 through Val.
            Dim ListaValori = Split(Parametri, ",")
            Dim result As Double = 0
            For Each valore1 As String In ListaValori
                result += Val(valore1)
            Next
            ' The total is written back with a dot as the decimal separator, so the outer
            ' expression can use it as a number.
            Parametri = Replace(Val(result).ToString, ",", ".")
        Catch ex As Exception
            errore.CodiceErrore = "E091"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the hours between two date fields written as "A:B", computed as A minus B. A
    ''' DataRow, when given, takes precedence over the detail. Example: A at 10:30 and B at 08:00
    ''' gives "2.5", and swapping them gives "-2.5". A DBNull in either field gives "0".
    ''' </summary>
    Public Function Risolvi_HOURS(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Parametri As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Not RisolviEspressione(Dettaglio, Tabella, Riga, Parametri, errore) Then
                Return False
            End If
            ' Exactly one colon is accepted. Any other shape sets only the message and returns
            ' False.
            Dim ListaCampi = Split(Parametri, ":")
            If ListaCampi.Count <> 2 Then
                errore.MessaggioErrore = MMain.NT.TR("WRONGEXPRESSION")
                Return False
            End If
            ListaCampi(0) = MMain.NT.NPAR(ListaCampi(0))
            ListaCampi(1) = MMain.NT.NPAR(ListaCampi(1))
            ' With neither a row nor a detail, the method returns True and leaves "A:B" unchanged,
            ' and that text goes into the outer expression.
            If Not IsNothing(Riga) Then
                If IsDBNull(Riga(ListaCampi(0))) Then
                    Parametri = "0"
                    Return True
                End If
                If IsDBNull(Riga(ListaCampi(1))) Then
                    Parametri = "0"
                    Return True
                End If
                Dim d1 As Date = Riga(ListaCampi(0))
                Dim d2 As Date = Riga(ListaCampi(1))

                ' Row values have their seconds and fractions removed before subtracting. So
                ' 10:30:59 minus 08:00:01 counts as exactly 2.5 hours.
                d1 = New Date(d1.Year, d1.Month, d1.Day, d1.Hour, d1.Minute, 0)
                d2 = New Date(d2.Year, d2.Month, d2.Day, d2.Hour, d2.Minute, 0)
                Dim difference As TimeSpan = d1 - d2
                Parametri = Replace(difference.TotalHours.ToString, ",", ".")
                Return True
            End If
            ' Detail values are subtracted as they are, seconds included, so the same two times
            ' can differ slightly from the row case.
            If Not IsNothing(Dettaglio) Then
                If IsDBNull(Dettaglio.ElencoCampi(ListaCampi(0)).ValoreCampo) Then
                    Parametri = "0"
                    Return True
                End If
                If IsDBNull(Dettaglio.ElencoCampi(ListaCampi(1)).ValoreCampo) Then
                    Parametri = "0"
                    Return True
                End If
                Dim d1 As Date = Dettaglio.ElencoCampi(ListaCampi(0)).ValoreCampo
                Dim d2 As Date = Dettaglio.ElencoCampi(ListaCampi(1)).ValoreCampo
                ' A ValoreCampo that is not a Date fails the implicit conversion above and ends
                ' with E092A.
                Dim difference As TimeSpan = d1 - d2
                Parametri = Replace(difference.TotalHours.ToString, ",", ".")
                Return True
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E092A"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The same as Risolvi_HOURS, but the difference is returned in days. For example 36 hours
    ''' gives "1.5". Seconds are likewise dropped only on the row path.
    ''' </summary>
    Public Function Risolvi_DAY(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Parametri As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Not RisolviEspressione(Dettaglio, Tabella, Riga, Parametri, errore) Then
                Return False
            End If

            ' Exactly two field names separated by one colon. Any other shape sets only the
            ' message and returns False.
            Dim ListaCampi = Split(Parametri, ":")
            If ListaCampi.Count <> 2 Then
                errore.MessaggioErrore = MMain.NT.TR("WRONGEXPRESSION")
                Return False
            End If
            ListaCampi(0) = MMain.NT.NPAR(ListaCampi(0))
            ListaCampi(1) = MMain.NT.NPAR(ListaCampi(1))
            If Not IsNothing(Riga) Then
                If IsDBNull(Riga(ListaCampi(0))) Then
                    Parametri = "0"
                    Return True
                End If
                If IsDBNull(Riga(ListaCampi(1))) Then
                    Parametri = "0"
                    Return True
                End If
                Dim d1 As Date = Riga(ListaCampi(0))
                Dim d2 As Date = Riga(ListaCampi(1))

                d1 = New Date(d1.Year, d1.Month, d1.Day, d1.Hour, d1.Minute, 0)
                d2 = New Date(d2.Year, d2.Month, d2.Day, d2.Hour, d2.Minute, 0)
                Dim difference As TimeSpan = d1 - d2
                ' TotalDays keeps the fraction, so values are not rounded to whole days.
                Parametri = Replace(difference.TotalDays.ToString, ",", ".")
                Return True
            End If
            If Not IsNothing(Dettaglio) Then
                If IsDBNull(Dettaglio.ElencoCampi(ListaCampi(0)).ValoreCampo) Then
                    Parametri = "0"
                    Return True
                End If
                If IsDBNull(Dettaglio.ElencoCampi(ListaCampi(1)).ValoreCampo) Then
                    Parametri = "0"
                    Return True
                End If
                Dim d1 As Date = Dettaglio.ElencoCampi(ListaCampi(0)).ValoreCampo
                Dim d2 As Date = Dettaglio.ElencoCampi(ListaCampi(1)).ValoreCampo
                Dim difference As TimeSpan = d1 - d2
                Parametri = Replace(difference.TotalDays.ToString, ",", ".")
                Return True
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E092B"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Chooses between two branches of "condition?then:else". Nested functions inside the text are
    ''' resolved first, so a nested IF is already replaced before the text is split. Field codes in
    ''' the condition are substituted and the condition is evaluated by NCalc. The chosen branch
    ''' text replaces Parametri without being evaluated further. Example: "[QTA]&gt;10?5:0" with QTA
    ''' = 12 becomes "12&gt;10", which is True, so the result is "5".
    ''' </summary>
    Public Function Risolvi_IF(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Parametri As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Not RisolviEspressione(Dettaglio, Tabella, Riga, Parametri, errore) Then Return False
            ' Exactly one "?" is accepted. A second question mark in the text makes the count
            ' differ from 2 and the method fails with WRONGIFCONDITION.
            Dim ListaCampi = Split(Parametri, "?")
            If ListaCampi.Count <> 2 Then
                errore.MessaggioErrore = MMain.NT.TR("WRONGIFCONDITION")
                Return False
            End If
            ' The branch part must contain exactly one colon, so a branch text holding a colon of
            ' its own, such as a time, is rejected.
            Dim ListaParametri = Split(ListaCampi(1), ":")
            If ListaParametri.Count <> 2 Then
                errore.MessaggioErrore = MMain.NT.TR("WRONGIFCONDITION")
                Return False
            End If
            Dim Condizione As String = ListaCampi(0)
            ' Only the condition is substituted. Field codes inside the branches stay as written
            ' and are substituted later by the caller.
            If Not InserisciValoriCampi(Dettaglio, Tabella, Riga, Condizione, TipoFunzione.Condizione, errore, False, True) Then Return False
            Espressione = New NCalc.Expression(Condizione)
            ' NCalc must return a Boolean. A condition that evaluates to a number or text makes
            ' this comparison throw, which ends with E092.
            If Espressione.Evaluate = True Then
                Parametri = ListaParametri(0)
            Else
                Parametri = ListaParametri(1)
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E092"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Replaces every code found in Stringa with a value. "[name]" refers to a row column, or to a
    ''' detail field when no table is given. "{name}" refers to a detail field, and "$name" is a
    ''' constant or parameter. PerSQL chooses SQL literals instead of plain values. PerEspressione
    ''' forces non-numeric plain values to "0". On success the result also goes through
    ''' SostituizioneChiaviSpeciali. On failure it returns False with E093, and those special keys
    ''' are not replaced.
    ''' </summary>
    Public Function InserisciValoriCampi(ByVal Dettaglio As IDettaglio, ByVal Tabella As CTabella, ByVal Riga As DataRow, ByRef Stringa As String, ByVal Funzione As TipoFunzione, ByRef errore As CPocketSell.CErrore, Optional ByVal PerSQL As Boolean = False, Optional ByVal PerEspressione As Boolean = True) As Boolean
        Dim NomeCampo As String = ""
        Dim TipoOggetto As String = ""
        Dim ValoreSTR As String = ""
        Try

            ' Replace substitutes every occurrence of a code, so a field that appears twice in the
            ' text is replaced in one step.
            Dim listacodici = MMain.NT.EstraiListaCondizioni(Stringa)
            Dim CampoBD As String = ""
            Dim chiave As String = ""
            For Each codice In listacodici
                ' The first character selects the kind. "$" codes keep everything after the sign,
                ' while bracketed codes lose their first and last characters, so "[QTA]" gives
                ' "QTA".
                chiave = Mid(codice, 1, 1)
                If chiave = "$" Then
                    CampoBD = Mid(codice, 2, Len(codice) - 1)
                Else
                    CampoBD = Mid(codice, 2, Len(codice) - 2)
                End If
                ' A non-null Tabella selects the row path: "[" reads the DataRow, "{" reads the
                ' detail and "$" reads constants. Without a table, "[" reads the detail and dotted
                ' names are treated as macros.
                If Not IsNothing(Tabella) Then
                    If chiave = "[" Then
                        TipoOggetto = "A"
                        NomeCampo = CampoBD
                        If Not PerSQL Then
                            ' Example: a cell holding 3,5 becomes "3.5". In expression mode, a
                            ' text such as "abc" becomes "0" so the arithmetic stays valid.
                            ValoreSTR = Replace(MMain.DB.ConvertiValoreRigaInStringa(MMain.NT.Sistema, Tabella.TabellaDati.Columns(CampoBD), Riga(CampoBD), False), ",", ".")
                            If PerEspressione Then
                                If Not IsNumeric(ValoreSTR) Then ValoreSTR = "0"
                            End If
                            Stringa = Replace(Stringa, codice, ValoreSTR)
                        Else
                            ' In SQL mode the value is formatted by PreparaCampoXSQL from the
                            ' column and the cell, with no numeric forcing.
                            Stringa = Replace(Stringa, codice, MMain.DB.PreparaCampoXSQL(Tabella.TabellaDati.Columns(CampoBD), Riga(CampoBD)))
                        End If
                    ElseIf chiave = "{" Then
                        ' With a table but no detail, every "{...}" code becomes "0". It also
                        ' becomes "0" when the detail does not have that field, but only outside
                        ' SQL mode.
                        If Not IsNothing(Dettaglio) Then
                            TipoOggetto = Dettaglio.NomeTabella
                            NomeCampo = CampoBD
                            If Not PerSQL Then
                                If Dettaglio.ElencoCampi.ContainsKey(CampoBD) Then
                                    ValoreSTR = Replace(MMain.DB.ConvertiValoreCampoInStringa(MMain.NT.Sistema, Dettaglio.ElencoCampi(CampoBD), Dettaglio.ElencoCampi(CampoBD).ValoreCampo, False), ",", ".")
                                    If PerEspressione Then
                                        If Not IsNumeric(ValoreSTR) Then ValoreSTR = "0"
                                    End If
                                    Stringa = Replace(Stringa, codice, ValoreSTR)
                                Else
                                    Stringa = Replace(Stringa, codice, "0")
                                End If
                            Else
                                Stringa = Replace(Stringa, codice, MMain.DB.PreparaCampoXSQL(Dettaglio.ElencoCampi(CampoBD).TipoCampo, MMain.NT.Sistema.TipoDB, Dettaglio.ElencoCampi(CampoBD).ValoreCampo))
                            End If
                        Else
                            Stringa = Replace(Stringa, codice, "0")
                        End If
                    ElseIf chiave = "$" Then
                        ' Constants from MMain.DB.Costanti are looked up with the whole code,
                        ' dollar sign included. Codes not found there are resolved through
                        ' MMain.NT.CPARAMETRO.
                        If MMain.DB.Costanti.ContainsKey(codice) Then
                            Stringa = Replace(Stringa, codice, MMain.DB.Costanti(codice))
                        Else
                            Stringa = Replace(Stringa, codice, MMain.NT.CPARAMETRO(codice))
                        End If
                    End If
                Else
                    ' Any code whose name contains a dot takes this branch, whatever its
                    ' delimiter, for example "[RIGHE.IMPORTO]".
                    If InStr(CampoBD, ".") > 0 Then
                        'Qui arrivano le macro come quelle che hanno i grandi componenti
                        If Funzione = TipoFunzione.Nessuna Then
                            ' Outside SUM and IF, a dotted name is an error and stops the
                            ' substitution with WRONGEXPRESSION.
                            errore.MessaggioErrore = MMain.NT.TR("WRONGEXPRESSION")
                            Return False
                        Else
                            ' In Condizione mode a dotted code is left in the text unchanged, so
                            ' the IF condition must not depend on it.
                            If Funzione = TipoFunzione.Somma Then
                                Dim lista = Split(CampoBD, ".")
                                If Dettaglio.TabelleAggiuntive.ContainsKey(lista(0)) Then
                                    ' The first part names an additional table of the detail and
                                    ' the second part a column of it. DataTable.Compute returns
                                    ' DBNull for an empty table, which is turned into 0 here.
                                    ' Example: amounts 10 and 2,5 give "12.5".
                                    Dim result As Object = Dettaglio.TabelleAggiuntive(lista(0)).TabellaDati.Compute("SUM(" & lista(1) & ")", String.Empty)
                                    If IsDBNull(result) Then
                                        result = 0
                                    End If
                                    Stringa = Replace(Stringa, codice, Replace(result.ToString, ",", "."))
                                Else
                                    Stringa = Replace(Stringa, codice, "0")
                                End If
                            End If
                        End If
                    Else
                        ' Without a table, a "[...]" code refers to a detail field, and a "{...}"
                        ' code on this path is left in the text unchanged.
                        If chiave = "[" Then
                            ' A null Dettaglio makes this lookup throw. The exception is caught
                            ' below and reported as E093.
                            If Dettaglio.ElencoCampi.ContainsKey(CampoBD) Then
                                ValoreSTR = Replace(MMain.DB.ConvertiValoreCampoInStringa(MMain.NT.Sistema, Dettaglio.ElencoCampi(CampoBD), Dettaglio.ElencoCampi(CampoBD).ValoreCampo, False), ",", ".")
                                If PerEspressione Then
                                    If Not IsNumeric(ValoreSTR) Then ValoreSTR = "0"
                                End If
                                ' The plain value is computed in both modes, but only used when
                                ' PerSQL is False. Otherwise the field is formatted as a SQL
                                ' literal.
                                Stringa = Replace(Stringa, codice, If(PerSQL, MMain.DB.PreparaCampoXSQL(Dettaglio.ElencoCampi(CampoBD).TipoCampo, MMain.NT.Sistema.TipoDB, Dettaglio.ElencoCampi(CampoBD).ValoreCampo), ValoreSTR))
                            Else
                                Stringa = Replace(Stringa, codice, "0")
                            End If
                        ElseIf chiave = "$" Then
                            If MMain.DB.Costanti.ContainsKey(codice) Then
                                Stringa = Replace(Stringa, codice, MMain.DB.Costanti(codice))
                            Else
                                Stringa = Replace(Stringa, codice, MMain.NT.CPARAMETRO(codice))
                            End If
                        End If
                    End If

                End If
            Next

        Catch ex As Exception
            ' The error message names the object kind, the field and the text as far as it had
            ' been substituted, to show which code failed.
            errore.CodiceErrore = "E093"
            errore.MessaggioErrore = ex.Message & " (" & TipoOggetto & " - " & NomeCampo & " - " & Stringa & ")"
            Return False
        End Try

        'Fa gia la sostituzione delle chiavi speciali direttamente qua dentro
        Stringa = MMain.DB.SostituizioneChiaviSpeciali(MMain.NT.Sistema, Stringa)

        Return True
    End Function


End Class
