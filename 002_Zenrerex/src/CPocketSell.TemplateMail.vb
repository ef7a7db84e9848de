' Reacts to edits in a detail form and renders mail templates from its data. A field change runs
' table scripts and then Lua scripts. It then pushes the new value into subtable conditions,
' triggers, expressions, additional tables, Ripartitori and pending documents, in that order.
' Grid-table changes take a shorter path through triggers, expressions and grid summaries.
' Dettaglio.BLOCCAMODATT is shared state: field-change handling returns at once while it is set,
' and expression recalculation sets it. Mail generation decodes Base64 subject and body documents
' into the shared MMain.FM.TFinale text control, fills each text field from a data row or from the
' detail's fields, and returns the plain text as a two-element array.
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports System.IO
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors.Repository
Imports System.Data.SqlClient
Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Linq

Partial Class CPocketSell

    '*********************************************** DA QUI
    Public Sub CambioValoreSottoTabellaDettaglio(Dettaglio As IDettaglio, NomeCampo As String, GGUIDRiga As String)
        ' Loops over a copy of the key list, so the dictionary itself is not being enumerated
        ' while SelezionataRiga runs. Because of the Exit For below, only the first subtable bound
        ' to NomeCampo is handled.
        Dim FieldNames As New List(Of String)(Dettaglio.SottoTabelleLocali.Keys)
        For Each FieldName As String In FieldNames
            Dim ST As CBOXSottoTabella = Dettaglio.SottoTabelleLocali(FieldName)
            If ST.Campo.NomeCampo = NomeCampo Then
                ' Finds the row by its gguid column in the grid's DataTable. An unmatched id
                ' leaves rows empty, and then only the refresh below happens.
                Dim rows As Data.DataRow() = CType(ST.Griglia.DataSource, Data.DataTable).Select("gguid='" & GGUIDRiga & "'")
                If rows.Count > 0 Then
                    ' CampiFatti is cleared before re-selecting, so SelezionataRiga starts from an
                    ' empty set of handled fields. The field's ABBI parameter is passed as a
                    ' JArray.
                    ST.CampiFatti.Clear()
                    ST.SelezionataRiga(rows(0), CType(ST.Campo.Parametri("ABBI"), JArray), CType(ST.Griglia.DataSource, Data.DataTable), True, True)
                End If

                ' Both grid views are refreshed at their focused row even when no matching row was
                ' found.
                ST.VistaGriglia.RefreshRow(ST.VistaGriglia.FocusedRowHandle)
                ST.VistaGriglia2.RefreshRow(ST.VistaGriglia2.FocusedRowHandle)

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs every reaction to a changed detail field in a fixed order. A failure in the Lua
    ''' scripts, the expressions, an additional table or a Ripartitore stops the remaining steps.
    ''' Failures of the compiled script and of triggers are only shown, and processing continues.
    ''' </summary>
    Public Sub CambioValoreCampoDettaglio(Dettaglio As IDettaglio, Campo As CDati.CCampoControllo)
        ' BLOCCAMODATT is set around the expression calculation below. If that calculation changes
        ' fields that call back into this method, those calls return here at once instead of
        ' recursing.
        If Dettaglio.BLOCCAMODATT Then Exit Sub
        If IsNothing(MMain.NT.Sistema) Then Exit Sub


        'CALCOLO SCRIPT
        If (Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & 14)) Then
            ' Scripts are indexed by table name plus "-14"; for example, a detail on table Ordini
            ' looks up the key Ordini-14.
            Dim Oggetto As Object = Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & 14)
            If Oggetto.Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, Campo, MMain.Errore) = False Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            End If
        End If
        ' Each Lua script under the same key receives this detail and field through its dataview
        ' and datafield globals before running. The first failing script ends the method, so
        ' MODATT is not set.
        If (Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & 14)) Then
            For Each S As CLUA.CScriptLUA In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & 14)
                CType(S.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                CType(S.Script.Globals("datafield"), CLUA.DataField).Campo = Campo

                If MMain.LUA.Esegui(S, MMain.Errore, True) = False Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If
            Next
        End If

        ' The detail is marked as modified only after all scripts have succeeded.
        Dettaglio.MODATT = True

        ' CAMBIO VALORE CAMPO NELLE CONDIZIONI DELLE SOTTOTABELLE

        Dim FieldNames As New List(Of String)(Dettaglio.SottoTabelleLocali.Keys)
        For Each FieldName As String In FieldNames
            Dim ST As CBOXSottoTabella = Dettaglio.SottoTabelleLocali(FieldName)
            ' Subtable conditions keyed by the bracketed field name, for example [Cliente],
            ' receive the value converted by PreparaCampoXSQL for the current database type.
            If ST.Condizioni.ContainsKey("[" & Campo.NomeCampo & "]") Then
                ST.Condizioni("[" & Campo.NomeCampo & "]") = MMain.DB.PreparaCampoXSQL(Campo.TipoCampo, MMain.NT.Sistema.TipoDB, Campo.ValoreCampo)
            End If
        Next

        ' TRIGGER 
        If Dettaglio.TriggerLettura.Count > 0 Then
            ' TriggerEseguiti is shared by all triggers evaluated in this call and is passed to
            ' each CalcolaTriggerDettaglio call.
            Dim TriggerEseguiti As New List(Of String)
            For Each Trigger As JObject In Dettaglio.TriggerLettura
                ' A trigger runs when its key or cond text mentions the field as [Campo] or
                ' {Campo}. With Or, every Contains is evaluated, and AndAlso runs the trigger only
                ' after a match. A failed trigger is shown and the loop goes on.
                If (Trigger.Item("key").ToString.Contains("[" & Campo.NomeCampo & "]") Or Trigger.Item("key").ToString.Contains("{" & Campo.NomeCampo & "}") Or
                    Trigger.Item("cond").ToString.Contains("[" & Campo.NomeCampo & "]") Or Trigger.Item("cond").ToString.Contains("{" & Campo.NomeCampo & "}")) AndAlso MMain.CE.CalcolaTriggerDettaglio(Trigger, Dettaglio, TriggerEseguiti, MMain.Errore) = False Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If
            Next
        End If

        ' ESPRESSIONI
        If Dettaglio.ChiaviEspressioni.Count > 0 Then
            ' Expressions are recalculated only when the field appears among their keys in either
            ' bracket form.
            If (Dettaglio.ChiaviEspressioni.ContainsKey("[" & Campo.NomeCampo & "]") Or Dettaglio.ChiaviEspressioni.ContainsKey("{" & Campo.NomeCampo & "}")) Then
                ' The flag stays set for the whole recalculation and is cleared on both the
                ' failure and success paths, so the detail is not left blocked.
                Dettaglio.BLOCCAMODATT = True
                If MMain.CE.CalcolaEspressioniDettaglio(Dettaglio, MMain.Errore) = False Then
                    Dettaglio.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Dettaglio.BLOCCAMODATT = False
                    Exit Sub
                End If
                Dettaglio.BLOCCAMODATT = False
            End If
        End If

        'aggiorno i dati delle eventuali tabelle aggiuntive
        Dim FieldNames2 As New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
        ' Additional tables refer to the main detail's fields only in the {Campo} form.
        For Each NomeTabella As String In FieldNames2
            Dim SottoTabellePA As New List(Of String)(Dettaglio.TabelleAggiuntive(NomeTabella).SottoTabelleLocali.Keys)
            For Each FieldName As String In SottoTabellePA
                Dim ST As CBOXSottoTabella = Dettaglio.TabelleAggiuntive(NomeTabella).SottoTabelleLocali(FieldName)

                If ST.Condizioni.ContainsKey("{" & Campo.NomeCampo & "}") Then
                    ST.Condizioni("{" & Campo.NomeCampo & "}") = MMain.DB.PreparaCampoXSQL(Campo.TipoCampo, MMain.NT.Sistema.TipoDB, Campo.ValoreCampo)
                    ' ResetAbbinamenti is called only for subtables whose conditions actually held
                    ' the field.
                    ST.ResetAbbinamenti()
                End If
            Next

            ' A failed forced recalculation of an additional table's expressions or triggers ends
            ' the method, skipping the later tables and the Ripartitori.
            If Dettaglio.TabelleAggiuntive(NomeTabella).ChiaviEspressioni.ContainsKey("{" & Campo.NomeCampo & "}") Then
                If Dettaglio.TabelleAggiuntive(NomeTabella).ForzaRicalcoloEspressioni(MMain.Errore) = False Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If
            End If

            If Dettaglio.TabelleAggiuntive(NomeTabella).TriggerLettura.Count > 0 Then
                ' ForzaRicalcoloTrigger works on the whole table, so RicalcolatoTrigger limits it
                ' to one call per table even when several trigger keys mention the field. Only key
                ' is checked here, not cond.
                Dim RicalcolatoTrigger As Boolean = False
                For Each Trigger As JObject In Dettaglio.TabelleAggiuntive(NomeTabella).TriggerLettura
                    If Trigger.Item("key").ToString.Contains("{" & Campo.NomeCampo & "}") And Not RicalcolatoTrigger Then
                        If Dettaglio.TabelleAggiuntive(NomeTabella).ForzaRicalcoloTrigger(MMain.Errore) = False Then
                            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                            Exit Sub
                        End If
                        RicalcolatoTrigger = True
                    End If
                Next
            End If
        Next



        ' Only Ripartitori whose ListaCampi lists the field are notified, and the first failure
        ' stops the method.
        For Each Ripartitore As CLRipartitore In Dettaglio.Ripartitori
            If Ripartitore.ListaCampi.Contains(Campo.NomeCampo) AndAlso Ripartitore.ValoreCambiato(Campo, MMain.Errore) = False Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                Exit Sub
            End If
        Next

        ' DOCUMENTI IN SOSPESO
        If IsNothing(Dettaglio.DocumentiInSospeso) = False Then
            ' Loaded pending documents whose CPCOL names the changed field are marked as not
            ' loaded; any others keep their data.
            If Dettaglio.DocumentiInSospeso.DatiCaricati And Dettaglio.DocumentiInSospeso.CPCOL = Campo.NomeCampo Then
                Dettaglio.DocumentiInSospeso.DatiCaricati = False
            End If
        End If
    End Sub

    Public Sub PreEliminazioneRigheTabella(Dettaglio As IDettaglio, Tabella As CTabella, RigheEliminate As List(Of DataRow))
    End Sub
    ''' <summary>
    ''' Forwards a deleted grid row to the pending documents, when the detail has them.
    ''' </summary>
    Public Sub ControlloRigaEliminataTabella(Dettaglio As IDettaglio, Tabella As CTabella, Riga As DataRow)
        If Not IsNothing(Dettaglio.DocumentiInSospeso) Then Dettaglio.DocumentiInSospeso.ControlloRigaEliminata(Dettaglio, Tabella, Riga)
    End Sub


    ''' <summary>
    ''' Forces a full recalculation. For each additional table it runs the triggers (unless
    ''' SaltaTriggerTabelle is set) and then the expressions; finally it runs the detail's own
    ''' expressions. A failure in an additional table returns False, with errore as that table
    ''' filled it. A failure in the detail's expressions is only shown, and the function still
    ''' returns True. Exceptions are mapped to code E378.
    ''' </summary>
    Public Function ForzaRicalcoloEspressioni(ByVal Dettaglio As IDettaglio, ByRef errore As CErrore, Optional SaltaTriggerTabelle As Boolean = False) As Boolean
        errore.Reset()
        Try
            Dim ListaChiavi As New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
            For Each NomeTabella As String In ListaChiavi

                If SaltaTriggerTabelle = False AndAlso Dettaglio.TabelleAggiuntive(NomeTabella).ForzaRicalcoloTrigger(errore) = False Then Return False

                If Dettaglio.TabelleAggiuntive(NomeTabella).ForzaRicalcoloEspressioni(errore) = False Then Return False
            Next

            If MMain.CE.CalcolaEspressioniDettaglio(Dettaglio, errore) = False Then MMain.FM.VisualizzaErrore(errore.MessaggioErrore)
        Catch ex As Exception
            errore.CodiceErrore = "E378"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Handles a change inside a grid table of the detail. Here triggers and expression keys name
    ''' the column as Tabella.Campo, for example [Righe.Prezzo] or {Righe.Prezzo}. Campo may be
    ''' Nothing; triggers are then skipped and expressions are recalculated unconditionally.
    ''' </summary>
    Public Sub CambioValoriTabellaDettaglio(Dettaglio As IDettaglio, Tabella As CTabella, Campo As CDati.CCampoControllo, Riga As DataRow, Optional CalcoloEspressioni As Boolean = True)
        If Dettaglio.BLOCCAMODATT Then Exit Sub

        Dettaglio.MODATT = True
        If Dettaglio.TriggerLettura.Count > 0 And Not IsNothing(Campo) Then

            Dim TriggerEseguiti As New List(Of String)
            For Each Trigger As JObject In Dettaglio.TriggerLettura
                If (Trigger.Item("key").ToString.Contains("[" & Tabella.NomeTabella & "." & Campo.NomeCampo & "]") Or Trigger.Item("key").ToString.Contains("{" & Tabella.NomeTabella & "." & Campo.NomeCampo & "}") Or
                    Trigger.Item("cond").ToString.Contains("[" & Tabella.NomeTabella & "." & Campo.NomeCampo & "]") Or Trigger.Item("cond").ToString.Contains("{" & Tabella.NomeTabella & "." & Campo.NomeCampo & "}")) AndAlso MMain.CE.CalcolaTriggerDettaglio(Trigger, Dettaglio, TriggerEseguiti, MMain.Errore) = False Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If
            Next
        End If

        ' Passing CalcoloEspressioni = False skips expressions entirely, while the grid summary
        ' and pending documents are still updated.
        If Dettaglio.ChiaviEspressioni.Count > 0 And CalcoloEspressioni Then
            If Not IsNothing(Campo) Then
                If Dettaglio.ChiaviEspressioni.ContainsKey("[" & Tabella.NomeTabella & "." & Campo.NomeCampo & "]") Or Dettaglio.ChiaviEspressioni.ContainsKey("{" & Tabella.NomeTabella & "." & Campo.NomeCampo & "}") Then
                    ' With a known field, a failed calculation is only shown, and the summary
                    ' update still happens.
                    If MMain.CE.CalcolaEspressioniDettaglio(Dettaglio, MMain.Errore) = False Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    End If
                End If
            Else
                ' Without a field, a failure is shown on the detail, and the method returns before
                ' the summary and pending documents are updated.
                If MMain.CE.CalcolaEspressioniDettaglio(Dettaglio, MMain.Errore) = False Then
                    Dettaglio.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If
            End If
        End If

        ' Refreshes the grid's summary values after any recalculation above.
        Tabella.VistaGriglia.UpdateSummary()


        ' DOCUMENTI IN SOSPESO
        If IsNothing(Dettaglio.DocumentiInSospeso) = False And IsNothing(Riga) = False Then
            Dettaglio.DocumentiInSospeso.ModificatoValoreTabella(Dettaglio, Tabella, Campo, Riga)
        End If
    End Sub
    ''' <summary>
    ''' Turns one Base64-encoded TX Text Control document into plain text using values from a data
    ''' row. Each text field's Name holds JSON with NC (column name), TC (field type as an integer)
    ''' and MS (mask), and the field's text becomes the formatted value. Any exception is shown and
    ''' yields an empty string, so callers never receive it.
    ''' </summary>
    Private Function GeneraBloccoTemplateMail(BloccoTesto As String, Riga As DataRow) As String
        Dim Testo As String = ""
        ' TFinale is a single shared control, and ResetContents clears what the previous block
        ' left, so blocks must be generated one at a time.
        Dim TxTControl As TXTextControl.TextControl = MMain.FM.TFinale
        TxTControl.ResetContents()
        Try
            Dim ByteTesto As Byte() = Convert.FromBase64String(BloccoTesto)
            TxTControl.Load(ByteTesto, CType(2, TXTextControl.BinaryStreamType))
            For i As Int32 = 0 To TxTControl.TextFields.Count - 1
                Dim CF As TXTextControl.TextField = TxTControl.TextFields(i)

                Dim DatiCampo As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CF.Name)
                Dim NomeCampoDB As String = DatiCampo.Item("NC").ToString
                Dim TipoCampo As CDati.TipoCampo = CType(CInt(DatiCampo.Item("TC")), CDati.TipoCampo)
                Dim Maschera As String = DatiCampo.Item("MS").ToString
                Dim TestoCampo As String = ""

                ' A column missing from the row, or a DBNull value, goes to the formatter as
                ' Nothing and gets the empty-value text, for example "0" for a number with no
                ' mask.
                If Riga.Table.Columns.Contains(NomeCampoDB) Then
                    TestoCampo = FormattaCampoTemplateMail(TipoCampo, If(IsDBNull(Riga(NomeCampoDB)), Nothing, Riga(NomeCampoDB)), Maschera)
                Else
                    TestoCampo = FormattaCampoTemplateMail(TipoCampo, Nothing, Maschera)
                End If

                CF.Text = TestoCampo
                ' Clearing Name marks the field for the removal loop below.
                CF.Name = ""
            Next

            ' Removes text fields one at a time and restarts the scan after each removal, because
            ' removing shifts the collection's indexes. All names were cleared above, so Mid
            ' returns "" for each field and every field is removed. The loop ends when a full pass
            ' removes nothing.
            Dim Trovato As Boolean = True
            While Trovato
                Trovato = False
                For i As Int32 = 0 To TxTControl.TextFields.Count - 1
                    Dim CF As TXTextControl.TextField = TxTControl.TextFields(i)
                    If Mid(CF.Name, 1, 1) <> "<" Then
                        TxTControl.TextFields.Remove(CF, True)
                        Trovato = True
                        Exit For
                    End If
                Next
            End While


            ' The result is the control's plain text after the fields were filled and removed.
            Testo = TxTControl.Text
        Catch ex As Exception
            MMain.FM.VisualizzaErrore(ex.Message)
            Return ""
        End Try

        Return Testo
    End Function

    ''' <summary>Reads a currency mask's JSON, ND (format string) and CU1 (culture name), into Formato and Cultura.</summary>
    Private Sub LeggiMascheraValuta(Maschera As String, ByRef Formato As String, ByRef Cultura As String)
        ' A mask that deserializes to Nothing leaves Formato and Cultura at the caller's defaults.
        ' A missing ND or CU1 key makes Item throw.
        Dim Dati As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Maschera)
        If IsNothing(Dati) = False Then
            Formato = Dati.Item("ND").ToString
            Cultura = Dati.Item("CU1").ToString
        End If
    End Sub

    ''' <summary>
    ''' Formats one field value for a mail template. When the value is Nothing, text-like and other
    ''' non-numeric types give "", numbers give a formatted zero, and Check gives "p". When a value
    ''' is present, a numeric zero gives "", and other values use the mask or a default format.
    ''' </summary>
    Private Function FormattaCampoTemplateMail(Tipo As CDati.TipoCampo, Valore As Object, Maschera As String) As String
        Dim Testo As String = ""

        If IsNothing(Valore) Then
            Select Case Tipo
                Case CDati.TipoCampo.Testo, CDati.TipoCampo.Nota, CDati.TipoCampo.Elenco, CDati.TipoCampo.Email, CDati.TipoCampo.ContatoreGlobale _
                    , CDati.TipoCampo.SottoTabella, CDati.TipoCampo.RipartitoreValore, CDati.TipoCampo.ElencoCheck, CDati.TipoCampo.ElencoUtenti
                    Return ""
                Case CDati.TipoCampo.StatoDocumento, CDati.TipoCampo.Albero, CDati.TipoCampo.PosizioneGeografica, CDati.TipoCampo.Link, CDati.TipoCampo.Telefono, CDati.TipoCampo.ElencoStati, CDati.TipoCampo.File
                    Return ""
                Case CDati.TipoCampo.Percentuale, CDati.TipoCampo.Valuta, CDati.TipoCampo.NumeroIntero, CDati.TipoCampo.NumeroVirgola, CDati.TipoCampo.NumeroInteroBIG
                    If Maschera <> "" Then
                        If Tipo = CDati.TipoCampo.Valuta Then
                            ' Here MS may be digits and culture separated by "|". For example,
                            ' "2|en-US" splits into ds(0) = "2" and ds(1) = "en-US", giving format
                            ' c2 in culture en-US. A mask without "|" is read as JSON instead.
                            Dim ds() As String = Split(Maschera, "|")
                            Dim Formato As String = "c2"
                            Dim Cultura As String = "it-IT"
                            If ds.Length > 1 Then
                                Formato = "c" & ds(0)
                                Cultura = ds(1)
                            Else
                                LeggiMascheraValuta(Maschera, Formato, Cultura)
                            End If
                            Dim Numero As Integer = 0
                            Return Numero.ToString(Formato, New CultureInfo(Cultura))
                        Else
                            ' Other numeric types pass the mask to VB's Format with the value 0.
                            Return Format(0, Maschera)
                        End If
                    Else
                        Return "0"
                    End If
                Case CDati.TipoCampo.Check
                    Return "p"
                Case CDati.TipoCampo.Data
                    Return ""
                Case Else
                    ' An unhandled type shows an error box through CBOX and returns "".
                    CBOX("Tipo campo " & Tipo.ToString & " non gestito (ConvertiValoreCampoInStringa)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore) : Return ""
            End Select
        Else
            Select Case Tipo
                Case CDati.TipoCampo.NumeroVirgola

                    ' The default n2 gives two decimals with grouping in the current culture; for
                    ' example, 1234.5 becomes 1,234.50 under en-US. A value of 0 gives "".
                    Dim Mask As String = "n2"
                    If Maschera <> "" Then Mask = Maschera

                    Dim Numero As Double = CType(Valore, Double)
                    If Numero = 0 Then
                        Return ""
                    Else
                        Return Numero.ToString(Mask)
                    End If

                Case CDati.TipoCampo.Percentuale
                    Dim Mask As String = "P0"
                    If Maschera <> "" Then Mask = Maschera
                    ' P0 is replaced by P, so the default mask shows the culture's default percent
                    ' decimals rather than none. For example, 0.25 is shown as 25 percent with
                    ' those decimals.
                    If Mask = "P0" Then Mask = "P"

                    Dim Numero As Double = CType(Valore, Double)
                    If Numero = 0 Then
                        Return ""
                    Else
                        Return Numero.ToString(Mask)
                    End If

                Case CDati.TipoCampo.Valuta
                    Dim Mask As String = "c2"
                    Dim Cultura As String = "it-IT"
                    Dim Numero As Decimal = CType(Valore, Decimal)
                    ' Here MS is JSON with ND (format string, e.g. "c2") and CU1 (culture name),
                    ' while the null branch also accepts MS as "digits|culture".
                    If Maschera <> "" Then LeggiMascheraValuta(Maschera, Mask, Cultura)

                    ' A non-null zero prints as "", whereas a null currency value in the other
                    ' branch prints a formatted zero.
                    If Numero = 0 Then
                        Return ""
                    Else
                        Return Numero.ToString(Mask, New CultureInfo(Cultura))
                    End If
                Case CDati.TipoCampo.Check
                    ' Check values render as [X] or [ ].
                    If CType(Valore, Boolean) Then
                        Return "[X]"
                    Else
                        Return "[ ]"
                    End If
                Case CDati.TipoCampo.Data
                    ' The masks data or date give the current culture's short date, ora or time
                    ' give its short time, and dataora gives the full ToString. Any other
                    ' non-empty mask falls through to Return Testo and yields "", and an empty
                    ' mask returns Valore.ToString.
                    Dim d As Date = CType(Valore, Date)
                    If Maschera <> "" Then
                        If Maschera = "data" Or Maschera = "date" Then Return d.ToShortDateString
                        If Maschera = "ora" Or Maschera = "time" Then Return d.ToShortTimeString
                        If Maschera = "dataora" Then Return d.ToString
                    Else
                        Return Valore.ToString
                    End If
                Case Else
                    ' All remaining types convert the value with CType to String.
                    Return CType(Valore, String)
            End Select
        End If

        Return Testo
    End Function

    ''' <summary>
    ''' Works like the row-based overload, except values come from the detail's ElencoCampi by field
    ''' name through ValoreCampo. Fields not in ElencoCampi are formatted as Nothing.
    ''' </summary>
    Private Function GeneraBloccoTemplateMail(BloccoTesto As String, Dettaglio As IDettaglio) As String
        Dim Testo As String = ""
        Dim TxTControl As TXTextControl.TextControl = MMain.FM.TFinale
        TxTControl.ResetContents()
        Try
            Dim ByteTesto As Byte() = Convert.FromBase64String(BloccoTesto)
            TxTControl.Load(ByteTesto, CType(2, TXTextControl.BinaryStreamType))
            For i As Int32 = 0 To TxTControl.TextFields.Count - 1
                Dim CF As TXTextControl.TextField = TxTControl.TextFields(i)

                Dim DatiCampo As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CF.Name)
                Dim NomeCampoDB As String = DatiCampo.Item("NC").ToString
                Dim TipoCampo As CDati.TipoCampo = CType(CInt(DatiCampo.Item("TC")), CDati.TipoCampo)
                Dim Maschera As String = DatiCampo.Item("MS").ToString
                Dim TestoCampo As String = ""

                If Dettaglio.ElencoCampi.ContainsKey(NomeCampoDB) Then
                    TestoCampo = FormattaCampoTemplateMail(TipoCampo, Dettaglio.ElencoCampi(NomeCampoDB).ValoreCampo, Maschera)
                Else
                    TestoCampo = FormattaCampoTemplateMail(TipoCampo, Nothing, Maschera)
                End If
                CF.Text = TestoCampo
                CF.Name = ""
            Next

            Dim Trovato As Boolean = True
            While Trovato
                Trovato = False
                For i As Int32 = 0 To TxTControl.TextFields.Count - 1
                    Dim CF As TXTextControl.TextField = TxTControl.TextFields(i)
                    If Mid(CF.Name, 1, 1) <> "<" Then
                        TxTControl.TextFields.Remove(CF, True)
                        Trovato = True
                        Exit For
                    End If
                Next
            End While

            Testo = TxTControl.Text
        Catch ex As Exception
            MMain.FM.VisualizzaErrore(ex.Message)
            Return ""
        End Try

        Return Testo
    End Function

    ''' <summary>
    ''' Builds a mail from DatiTemplate(2), a JSON object whose optional subject and body entries
    ''' are Base64 documents. The result is always a two-element array, with the subject at index 0
    ''' and the body at index 1, each "" when absent. Only errors outside block generation, such as
    ''' bad JSON, reach errore with code E300, and the array is still returned.
    ''' </summary>
    Public Function GeneraTemplateMail(Riga As DataRow, DatiTemplate() As Object, ByRef errore As CErrore) As Object()
        errore.Reset()

        Dim RisTemplate(1) As Object
        RisTemplate(0) = ""
        RisTemplate(1) = ""

        Try
            Dim ListaStr As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CStr(DatiTemplate(2)))
            ' The subject is generated before the body. Both reuse the shared control, and the
            ' subject text is read out before the body is loaded.
            If ListaStr.ContainsKey("subject") Then RisTemplate(0) = GeneraBloccoTemplateMail(CStr(ListaStr("subject")), Riga)
            If ListaStr.ContainsKey("body") Then RisTemplate(1) = GeneraBloccoTemplateMail(CStr(ListaStr("body")), Riga)
        Catch ex As Exception
            errore.CodiceErrore = "E300"
            errore.MessaggioErrore = ex.Message
        End Try

        Return RisTemplate

    End Function

    ''' <summary>
    ''' Detail-based counterpart of the overload above; failures outside block generation set code
    ''' E301.
    ''' </summary>
    Public Function GeneraTemplateMail(Dettaglio As IDettaglio, DatiTemplate() As Object, ByRef errore As CErrore) As Object()
        errore.Reset()

        Dim RisTemplate(1) As Object
        RisTemplate(0) = ""
        RisTemplate(1) = ""

        Try
            Dim ListaStr As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CStr(DatiTemplate(2)))
            If ListaStr.ContainsKey("subject") Then RisTemplate(0) = GeneraBloccoTemplateMail(CStr(ListaStr("subject")), Dettaglio)
            If ListaStr.ContainsKey("body") Then RisTemplate(1) = GeneraBloccoTemplateMail(CStr(ListaStr("body")), Dettaglio)
        Catch ex As Exception
            errore.CodiceErrore = "E301"
            errore.MessaggioErrore = ex.Message
        End Try

        Return RisTemplate

    End Function
    Public Sub ClickRigaDettaglioTabella(Tabella As CTabella, Riga As DataRow, e As MouseEventArgs)
    End Sub

End Class
