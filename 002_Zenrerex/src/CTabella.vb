Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports Newtonsoft.Json.Linq

''' <summary>
''' The grid of the program: VistaGriglia shows the rows of TabellaDati, and the bar above it holds
''' the buttons (AGGIUNGI, ELIMINA, SU, GIU, PROMEMORIA, those added with AggiungiBottone and the
''' help). A press raises EventoBottonePremuto with the button's verb; SU and GIU move the focused
''' row, and a table of a card (Dettaglio set) also adds and deletes its rows itself. A cell edit
''' marks the row (NN) and the table (MODATT), runs the row's triggers, expressions and scripts
''' and tells the card. As a field control of a card it carries the IControlloCampo members;
''' its value is TabellaDati.
''' </summary>
Partial Class CTabella
    Implements IControlloCampo

    ''' <summary>
    ''' Each member's value is its index into VerbiBottoni, so Aggiungi (0) finds "AGGIUNGI" and
    ''' Promemoria (4) finds "PROMEMORIA". A new member needs its verb at the same position in the
    ''' array, or Bottone and VisualizzaBottone read the wrong verb or go out of range.
    ''' </summary>
    Enum TipoBottone
        Aggiungi = 0
        Elimina = 1
        Su = 2
        Giu = 3
        Promemoria = 4
    End Enum
    ''' <summary>
    ''' These verbs must equal the Tag of the built-in bar buttons, because Pulsante finds a button
    ''' only by comparing its Tag. The help button's verb "GUIDA" has no TipoBottone and is reached
    ''' through VisualizzaBottoneGuida instead.
    ''' </summary>
    Private Shared ReadOnly VerbiBottoni() As String = {"AGGIUNGI", "ELIMINA", "SU", "GIU", "PROMEMORIA"}

    ''' <summary>
    ''' Raised for every pressed button except SU, GIU and GUIDA, which PremutoBottone handles
    ''' itself. For a card's table it is raised before the control adds or deletes rows on its own.
    ''' </summary>
    Public Event EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String)
    Public Event PremutoGuida(sender As Object)
    ''' <summary>
    ''' Riga is whatever GetDataRow gives for the new focused handle, so it can be Nothing when the
    ''' focus lands on a handle with no data row, such as an empty grid.
    ''' </summary>
    Public Event CambioFocusRiga(Tabella As CTabella, Riga As DataRow)
    ''' <summary>
    ''' Raised for every cell after the CC colouring is applied, so a handler can override those
    ''' colours.
    ''' </summary>
    Public Event StileRiga(Tabella As CTabella, e As RowCellStyleEventArgs)
    ''' <summary>
    ''' Raised by ApriRiga, which the grid's double click and every column editor button handler
    ''' below go through.
    ''' </summary>
    Public Event DoppioClickRiga(Sender As CTabella, Riga As DataRow)
    Public Event CampoLasciato(sender As Object, e As EventArgs) Implements IControlloCampo.CampoLasciato
    Public Event CambioValore(Campo As Object) Implements IControlloCampo.CambioValore

    ' Table, fields and rules, as the card sets them (Espressioni {key, exp}; triggers {key, cond, sql, ABBI}).
    Public Property NomeTabella As String = ""
    Public Property TabellaDB As CDati.CTabellaDB
    Public Property Dettaglio As IDettaglio Implements IControlloCampo.Dettaglio
    Public Property ElencoCampi As New Dictionary(Of String, CDati.CCampoControllo) Implements IControlloCampo.ElencoCampi
    Public Property Espressioni As New List(Of JObject)
    ''' <summary>
    ''' Read triggers are JObjects whose "key" and "cond" texts CalcolaTriggerRiga searches for
    ''' "[field]" to decide which triggers a changed field runs.
    ''' </summary>
    Public Property TriggerLettura As New List(Of JObject)
    Public Property TriggerScrittura As New List(Of JObject)
    Public Property Commenti As New JArray
    Public Property ModificatoriValori As New JArray
    Public Property TemplatePromemoria As New JArray
    ''' <summary>
    ''' Local sub-tables and temporary files kept per key for the card; this class only holds them.
    ''' </summary>
    Public Property SottoTabelleLocali As New Dictionary(Of String, CBOXSottoTabella)
    Public Property ElencoTEMPFile As New Dictionary(Of String, CDati.CTEMPFile)
    ''' <summary>
    ''' Backing fields for the two key dictionaries; their setters never store Nothing.
    ''' </summary>
    Private _ChiaviEspressioni As New Dictionary(Of String, Object), _ChiaviTrigger As New Dictionary(Of String, Object)
    Public Property ChiaviEspressioni As Dictionary(Of String, Object)
        Get
            Return _ChiaviEspressioni
        End Get
        Set(value As Dictionary(Of String, Object))
            ' Assigning Nothing stores a new empty dictionary, so readers of ChiaviEspressioni
            ' never need a Nothing check.
            _ChiaviEspressioni = If(value, New Dictionary(Of String, Object))
        End Set
    End Property
    Public Property ChiaviTrigger As Dictionary(Of String, Object)
        Get
            Return _ChiaviTrigger
        End Get
        Set(value As Dictionary(Of String, Object))
            ' Same rule as ChiaviEspressioni: Nothing becomes an empty dictionary.
            _ChiaviTrigger = If(value, New Dictionary(Of String, Object))
        End Set
    End Property

    ' State of the data: rows removed since the load (copies, to be deleted by the save), the copy
    ' taken at load and save, the arc and eli that new rows get.
    Public Property MODATT As Boolean
    Public Property DatiModificati As Boolean
    ''' <summary>
    ''' Filled only by EliminaRighe, with detached copies of rows whose gguid is longer than 6
    ''' characters, and emptied whenever TabellaDati is assigned.
    ''' </summary>
    Public ReadOnly Property RigheEliminate As New List(Of DataRow)
    ''' <summary>
    ''' Set by CreaCopiaTabella; DataTable.Copy gives schema and rows independent of later edits to
    ''' TabellaDati.
    ''' </summary>
    Public Property CopiaTabella As DataTable
    ''' <summary>
    ''' Written into the arc column of every row AggiungiRiga adds; ValoreELI does the same for eli.
    ''' </summary>
    Public Property ValoreARC As Integer
    Public Property ValoreELI As Integer

    ' Designer switches kept for the callers; the bar shows no button for them.
    Public Property VisualizzaBottoniSettaggi As Boolean
    Public Property VisualizzaBottoneTabella As Boolean
    Public Property VisualizzaBottoneVideo As Boolean
    Public Property ColonneBloccate As Boolean
    Public Property ContenitoreScroll As DevExpress.XtraEditors.XtraScrollableControl

    ''' <summary>
    ''' Re-entry guard. While True, CambioValoriRiga only marks the row and MODATT and skips
    ''' scripts, triggers, expressions and the card notification, so values written by that work do
    ''' not start it again.
    ''' </summary>
    Private InRicalcolo As Boolean
    ''' <summary>
    ''' Created once, from the font of the first cell whose row has CC 5, and reused for every later
    ''' such cell.
    ''' </summary>
    Private FontGrassetto As Font

    Public Sub New()
        InitializeComponent()
        ' The view's Tag points back to this control, so code holding only the view can reach it.
        VistaGriglia.Tag = Me
        BottoneAggiungi.ToolTipText = NT.TR("ADD")
        BottoneElimina.ToolTipText = NT.TR("DELETE")
        BottonePromemoria.ToolTipText = NT.TR("REMINDER")
        BottoneGuida.ToolTipText = NT.TR("GUIDE")
    End Sub

#Region "Dati"

    ''' <summary>The rows shown. The setter adds the base columns (gguid, ind, NN, CC, arc, eli) and starts clean.</summary>
    Public Property TabellaDati As DataTable
        Get
            ' Nothing when the grid has no source or its source is not a DataTable.
            Return TryCast(Griglia.DataSource, DataTable)
        End Get
        Set(value As DataTable)
            ' Nothing is accepted and simply unbinds the grid. Base columns are prepared before
            ' binding, and a new table starts with no pending deletions and MODATT False.
            If Not IsNothing(value) Then DB.CreaColonneBase(value)
            RigheEliminate.Clear()
            MODATT = False
            Griglia.DataSource = value
        End Set
    End Property

    Public Sub CreaCopiaTabella()
        ' CopiaTabella becomes Nothing when there is no table.
        CopiaTabella = If(IsNothing(TabellaDati), Nothing, TabellaDati.Copy())
    End Sub

    ''' <summary>
    ''' Deleted rows are skipped because reading their values throws. The iterator is lazy, so
    ''' callers that write to rows while looping take .ToList first; with no table it yields
    ''' nothing.
    ''' </summary>
    Private Iterator Function Righe() As IEnumerable(Of DataRow)
        If IsNothing(TabellaDati) Then Return
        For Each R As DataRow In TabellaDati.Rows
            If R.RowState <> DataRowState.Deleted Then Yield R
        Next
    End Function

    ''' <summary>
    ''' Builds a new list on each call, in ElencoCampi key order, so Contatori, Obbligatori and the
    ''' other role lists always reflect the current ElencoCampi.
    ''' </summary>
    Private Function CampiDove(Condizione As Func(Of CDati.CCampoControllo, Boolean)) As List(Of String)
        Return ElencoCampi.Keys.Where(Function(K) Condizione(ElencoCampi(K))).ToList
    End Function

    ' The fields by role, read from ElencoCampi.
    Public ReadOnly Property Contatori As List(Of String)
        Get
            Return CampiDove(Function(C) C.TipoCampo = CDati.TipoCampo.ContatoreGlobale)
        End Get
    End Property
    Public ReadOnly Property Obbligatori As List(Of String)
        Get
            Return CampiDove(Function(C) C.Obbligatorio)
        End Get
    End Property
    Public ReadOnly Property CampiNONDuplicabili As List(Of String)
        Get
            Return CampiDove(Function(C) C.NoDuplicabile)
        End Get
    End Property
    Public ReadOnly Property ListaUtenti As List(Of String)
        Get
            Return CampiDove(Function(C) C.TipoCampo = CDati.TipoCampo.ElencoUtenti)
        End Get
    End Property
    Public ReadOnly Property CampiStati As Dictionary(Of String, CDati.CCampoControllo)
        Get
            ' The dictionary values are the same CCampoControllo objects held in ElencoCampi, not
            ' copies.
            Return CampiDove(Function(C) C.TipoCampo = CDati.TipoCampo.StatoDocumento).ToDictionary(Function(K) K, Function(K) ElencoCampi(K))
        End Get
    End Property
    ''' <summary>Value field to the column holding its modifier tokens (CPVAL to CPMOD of ModificatoriValori).</summary>
    Public ReadOnly Property ListaModificatori As Dictionary(Of String, String)
        Get
            ' Every entry of ModificatoriValori must hold CPVAL and CPMOD. A later entry with the
            ' same CPVAL, after NT.NPAR, overwrites the earlier one.
            Dim L As New Dictionary(Of String, String)
            For Each M As JObject In ModificatoriValori
                L(NT.NPAR(M("CPVAL").ToString)) = NT.NPAR(M("CPMOD").ToString)
            Next
            Return L
        End Get
    End Property

    ''' <summary>The selected rows, or the focused one when none is selected.</summary>
    Public Function RigheSelezionate() As List(Of DataRow)
        ' Selected handles can include handles without a data row; GetDataRow gives Nothing for
        ' them and they are skipped. Contains keeps a row from being listed twice. With nothing
        ' selected and no focused data row the list is empty.
        Dim L As New List(Of DataRow)
        For Each H As Integer In VistaGriglia.GetSelectedRows()
            Dim R As DataRow = VistaGriglia.GetDataRow(H)
            If Not IsNothing(R) AndAlso Not L.Contains(R) Then L.Add(R)
        Next
        If L.Count = 0 AndAlso Not IsNothing(VistaGriglia.GetDataRow(VistaGriglia.FocusedRowHandle)) Then L.Add(VistaGriglia.GetDataRow(VistaGriglia.FocusedRowHandle))
        Return L
    End Function

    ''' <summary>
    ''' Appends a row with DB.ValoreDefaultRiga's values (a short gguid, NN True), the next ind and the
    ''' table's arc and eli, and focuses it; EseguiScript runs the table's new-row scripts (16).
    ''' </summary>
    Public Function AggiungiRiga(EseguiScript As Boolean) As DataRow
        ' Returns Nothing without changing anything when no table is bound.
        Dim T As DataTable = TabellaDati
        If IsNothing(T) Then Return Nothing
        Dim R As DataRow
        ' The update is closed in Finally, so the view is resumed even when the function returns
        ' early below.
        VistaGriglia.BeginDataUpdate()
        Try
            ' ind becomes one more than the largest ind among rows not deleted, ignoring DBNull.
            ' For example, ind values 1, 4 and 2 give the new row 5, and an empty table gives 1.
            Dim Ind As Integer = 0
            For Each Rg As DataRow In Righe()
                If Not IsDBNull(Rg("ind")) AndAlso Rg("ind") > Ind Then Ind = Rg("ind")
            Next
            R = DB.AggiungiRigaVuota(NT.Sistema, T, MMain.Errore)
            ' When no row comes back, MODATT and the focus stay as they were.
            If IsNothing(R) Then Return Nothing
            R("ind") = Ind + 1
            R("arc") = ValoreARC
            R("eli") = ValoreELI
        Finally
            VistaGriglia.EndDataUpdate()
        End Try
        MODATT = True
        ' The row's index in the table is turned into the view's row handle, since handles need
        ' not follow table order once the view sorts or filters.
        VistaGriglia.FocusedRowHandle = VistaGriglia.GetRowHandle(T.Rows.IndexOf(R))
        ' A failing script only shows its message: the row stays added and is still returned.
        If EseguiScript AndAlso Not EseguiScriptRiga(CEditorScript.TipoScript.AggiuntaRigaTabella, R, Nothing, MMain.Errore) Then MostraErrore(MMain.Errore.MessaggioErrore)
        Return R
    End Function

    ''' <summary>
    ''' Removes the selected rows. Rows already saved go to RigheEliminate as copies, which the save
    ''' deletes; the card hears of the removal.
    ''' </summary>
    Public Sub EliminaRighe()
        If IsNothing(TabellaDati) Then Exit Sub
        ' The active editor is closed first, so no editor stays open on a row about to be removed.
        VistaGriglia.CloseEditor()
        Dim Lista As List(Of DataRow) = RigheSelezionate()
        If Lista.Count = 0 Then Exit Sub
        ' The card hears of the whole list once before any removal, then of each row just before
        ' it goes.
        If Not IsNothing(Dettaglio) Then NT.PreEliminazioneRigheTabella(Dettaglio, Me, Lista)
        VistaGriglia.BeginDataUpdate()
        Try
            For Each R As DataRow In Lista
                If Not IsNothing(Dettaglio) Then NT.ControlloRigaEliminataTabella(Dettaglio, Me, R)
                ' A gguid longer than 6 characters marks a row already saved. A row added in this
                ' session with a short gguid is dropped without a record, and a table without a
                ' gguid column records nothing.
                Dim G As String = If(TabellaDati.Columns.Contains("gguid"), R("gguid").ToString, "")
                If Len(G) > 6 Then
                    ' The copy is made with NewRow and ItemArray because Remove detaches the
                    ' original; the copy is never added, so it stays Detached.
                    Dim Copia As DataRow = TabellaDati.NewRow
                    Copia.ItemArray = R.ItemArray
                    RigheEliminate.Add(Copia)
                End If
                ' Rows.Remove takes the row out entirely instead of marking it Deleted, so the
                ' pending deletion lives only in RigheEliminate.
                TabellaDati.Rows.Remove(R)
            Next
        Finally
            VistaGriglia.EndDataUpdate()
        End Try
        MODATT = True
        ' Called with no field and no row once all rows are gone.
        If Not IsNothing(Dettaglio) Then NT.CambioValoriTabellaDettaglio(Dettaglio, Me, Nothing, Nothing)
    End Sub

    ''' <summary>Moves the focused row by Passo places: the two rows swap their values and keep their ind.</summary>
    Private Sub SpostaRiga(Passo As Integer)
        VistaGriglia.CloseEditor()
        Dim H As Integer = VistaGriglia.FocusedRowHandle
        ' Passo is -1 for up and 1 for down. On the first or last row, or when either handle has
        ' no data row, GetDataRow gives Nothing and nothing moves.
        Dim A As DataRow = VistaGriglia.GetDataRow(H), B As DataRow = VistaGriglia.GetDataRow(H + Passo)
        If IsNothing(A) OrElse IsNothing(B) Then Exit Sub
        VistaGriglia.BeginDataUpdate()
        ' The key (gguid) moves with its row: the unique constraint waits until both rows are swapped.
        TabellaDati.BeginLoadData()
        For Each C As DataColumn In TabellaDati.Columns
            ' ind stays with its position, so the order by ind is kept. Read-only and expression
            ' columns cannot be assigned, so they are left out. If rows with ind 3 and 4 swap, ind
            ' 3 now holds the second row's values.
            If C.ColumnName <> "ind" AndAlso Not C.ReadOnly AndAlso C.Expression = "" Then
                Dim V As Object = A(C)
                A(C) = B(C)
                B(C) = V
            End If
        Next
        TabellaDati.EndLoadData()
        ' Both rows are marked NN, since each now holds changed values.
        A("NN") = True
        B("NN") = True
        VistaGriglia.EndDataUpdate()
        MODATT = True
        ' The focus follows the moved values to the other handle.
        VistaGriglia.FocusedRowHandle = H + Passo
    End Sub

#End Region

#Region "Ricalcoli e controlli"

    ''' <summary>
    ''' After a value of Riga changed (a cell edit, a picker, a trigger): marks the row and the table,
    ''' runs the row's value-changed scripts (25) and the triggers naming the field, recalculates the
    ''' row's expressions and tells the card.
    ''' </summary>
    Public Sub CambioValoriRiga(Campo As CDati.CCampoControllo, Riga As DataRow, CalcoloEspressioni As Boolean)
        ' Rows removed by EliminaRighe are Detached and rows marked for deletion are Deleted; both
        ' are ignored.
        If IsNothing(Riga) OrElse Riga.RowState = DataRowState.Deleted OrElse Riga.RowState = DataRowState.Detached Then Exit Sub
        ' The marks are set before the guard, so values written by triggers and expressions still
        ' flag their row and the table.
        If Riga.Table.Columns.Contains("NN") Then Riga("NN") = True
        MODATT = True
        ' Values written by the recalculation itself stop here.
        If InRicalcolo Then Exit Sub
        InRicalcolo = True
        Try
            ' Scripts and triggers need the field; with Campo Nothing only the expressions run.
            If Not IsNothing(Campo) Then
                ' Each failure shows its message and the remaining steps still run.
                If Not EseguiScriptRiga(CEditorScript.TipoScript.ValoreCambiatoRigaTabella, Riga, Campo, MMain.Errore) Then MostraErrore(MMain.Errore.MessaggioErrore)
                If Not CalcolaTriggerRiga(Riga, Campo.NomeCampo, MMain.Errore) Then MostraErrore(MMain.Errore.MessaggioErrore)
            End If
            If CalcoloEspressioni AndAlso Espressioni.Count > 0 AndAlso Not CE.CalcolaEspressioniTabella(Me, Riga, MMain.Errore) Then MostraErrore(MMain.Errore.MessaggioErrore)
        Finally
            ' Cleared in Finally, so an exception from a script or trigger cannot leave the guard
            ' on and silence every later change.
            InRicalcolo = False
        End Try
        ' The card is told outside the guard, after the row holds its recalculated values.
        If Not IsNothing(Dettaglio) Then NT.CambioValoriTabellaDettaglio(Dettaglio, Me, Campo, Riga, CalcoloEspressioni)
        ' The row is repainted through its view handle, found from its index in the table.
        VistaGriglia.RefreshRow(VistaGriglia.GetRowHandle(Riga.Table.Rows.IndexOf(Riga)))
    End Sub

    ''' <summary>Recalculates the expressions of every row; a row whose values change is marked NN.</summary>
    Public Function ForzaRicalcoloEspressioni(ByRef errore As CPocketSell.CErrore) As Boolean
        ' The error is reset first, so a True result leaves errore empty.
        errore.Reset()
        If Espressioni.Count = 0 Then Return True
        VistaGriglia.BeginDataUpdate()
        Try
            ' Rows are listed first because the recalculation writes to them. ItemArray is
            ' compared item by item with Equals, so a total recalculated to the same 10.5 leaves
            ' NN untouched.
            For Each Riga As DataRow In Righe().ToList
                Dim Prima() As Object = Riga.ItemArray
                ' On failure the rows already recalculated keep their new values, and Finally
                ' still ends the data update. The summary is refreshed only when every row
                ' succeeds.
                If Not CE.CalcolaEspressioniTabella(Me, Riga, errore) Then Return False
                If Not Prima.SequenceEqual(Riga.ItemArray) Then
                    Riga("NN") = True
                    MODATT = True
                End If
            Next
        Finally
            VistaGriglia.EndDataUpdate()
        End Try
        VistaGriglia.UpdateSummary()
        Return True
    End Function

    ''' <summary>Runs the read triggers on every row.</summary>
    Public Function ForzaRicalcoloTrigger(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        If TriggerLettura.Count = 0 Then Return True
        VistaGriglia.BeginDataUpdate()
        Try
            For Each Riga As DataRow In Righe().ToList
                ' An empty field name runs every read trigger on each row. The first failing row
                ' stops the loop and keeps errore.
                If Not CalcolaTriggerRiga(Riga, "", errore) Then Return False
            Next
        Finally
            VistaGriglia.EndDataUpdate()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs on Riga the read triggers whose key or conditions name [NomeCampo] (all when it is
    ''' empty), then blanks the targets the triggers found nothing for.
    ''' </summary>
    Private Function CalcolaTriggerRiga(Riga As DataRow, NomeCampo As String, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Calcolati As New List(Of String), Sbiancati As New List(Of String)
        ' The previous guard value is saved and restored, so this works both nested inside
        ' CambioValoriRiga, where it is already True, and alone from ForzaRicalcoloTrigger.
        Dim Prima As Boolean = InRicalcolo
        InRicalcolo = True
        Try
            For Each Trigger As JObject In TriggerLettura
                ' The match is plain text over key followed by cond: a change of qta runs a
                ' trigger whose cond contains "[qta]" and skips one naming only "[prezzo]".
                If NomeCampo <> "" AndAlso Not (Trigger("key").ToString & Trigger("cond").ToString).Contains("[" & NomeCampo & "]") Then Continue For
                ' Calcolati and Sbiancati are shared by all triggers of this run, and the first
                ' failing trigger stops the rest.
                If Not CE.CalcolaTriggerTabella(Trigger, Me, Riga, Dettaglio, Calcolati, Sbiancati, errore) Then Return False
            Next
            ' A column is blanked only if no trigger in this run filled it. If one trigger lists
            ' "prezzo" to blank and a later one fills it, it keeps its value. Distinct handles
            ' each column once, and a column must exist in the table.
            For Each C As String In Sbiancati.Distinct
                If Not Calcolati.Contains(C) AndAlso Riga.Table.Columns.Contains(C) Then
                    Riga(C) = DB.ValoreDefaultRiga(Riga.Table.Columns(C))
                    Riga("NN") = True
                End If
            Next
        Finally
            ' Restored in Finally, so the early Return False also gives the guard back.
            InRicalcolo = Prima
        End Try
        Return True
    End Function

    ''' <summary>Runs the table's VB and LUA scripts of the given kind on Riga (and Campo when given).</summary>
    Private Function EseguiScriptRiga(Tipo As Integer, Riga As DataRow, Campo As CDati.CCampoControllo, ByRef errore As CPocketSell.CErrore) As Boolean
        ' With no system loaded there is nothing to run, and the call counts as a success.
        If IsNothing(NT.Sistema) Then Return True
        ' Scripts are found by table name and kind joined with a dash: table "righe" with kind 25
        ' gives the key "righe-25".
        Dim Chiave As String = NomeTabella & "-" & Tipo
        If NT.Sistema.IndiceScript.ContainsKey(Chiave) Then
            Dim S As IScript = NT.Sistema.IndiceScript(Chiave)
            ' The Execute overload with the field is used only when a field is given.
            If IsNothing(Campo) Then
                If Not S.Execute(FM, NT, DB, Me, Riga, errore) Then Return False
            ElseIf Not S.Execute(FM, NT, DB, Me, Riga, Campo, errore) Then
                Return False
            End If
        End If
        ' Any VB script runs before the LUA scripts of the same key. Each LUA script gets its
        ' tableview and datarow globals set to this control and row, while datafield is set only
        ' when Campo is given. The first failure stops the scripts after it.
        If NT.Sistema.IndiceScriptLUA.ContainsKey(Chiave) Then
            For Each S As CLUA.CScriptLUA In NT.Sistema.IndiceScriptLUA(Chiave)
                CType(S.Script.Globals("tableview"), CLUA.TableView).Tabella = Me
                CType(S.Script.Globals("datarow"), CLUA.DataRow).Riga = Riga
                If Not IsNothing(Campo) Then CType(S.Script.Globals("datafield"), CLUA.DataField).Campo = Campo
                If Not LUA.Esegui(S, errore, True) Then Return False
            Next
        End If
        Return True
    End Function

    ''' <summary>Every required field is filled in every row (DB.ObbligatorioCompilatoRiga); else the message names the field.</summary>
    Public Function ControllaCampiObbligatori(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        For Each NomeCampo As String In Obbligatori
            ' A required field with no table or no matching column is skipped rather than failing.
            If IsNothing(TabellaDati) OrElse Not TabellaDati.Columns.Contains(NomeCampo) Then Continue For
            For Each Riga As DataRow In Righe()
                ' Only the first empty required cell is reported, and the grid focuses it so the
                ' user lands on it.
                If Not DB.ObbligatorioCompilatoRiga(TabellaDati.Columns(NomeCampo), Riga(NomeCampo)) Then
                    errore.MessaggioErrore = NT.TR("FIELDOBBLIGATORYNO") & "(" & ElencoCampi(NomeCampo).EtichettaCampo & ")"
                    FocusCella(Riga, NomeCampo)
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>No row holds, in a non-duplicable field, a value another record of the table has.</summary>
    Public Function ControllaCampiNONDuplicabili(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        For Each NomeCampo As String In CampiNONDuplicabili
            If IsNothing(TabellaDati) OrElse Not TabellaDati.Columns.Contains(NomeCampo) Then Continue For
            For Each Riga As DataRow In Righe()
                ' Empty values are never checked for duplicates.
                Dim Valore As String = Riga(NomeCampo).ToString
                ' Besides the value, the row's gguid and the field are passed, with no date and no
                ' date field.
                If Valore <> "" AndAlso Not DB.ControlloSingolaRigaDoppiContatori(NT.Sistema, Riga("gguid").ToString, Valore, ElencoCampi(NomeCampo), Nothing, Nothing) Then
                    errore.MessaggioErrore = NT.TR("FINDDOUBLEVALUE!") & "(" & ElencoCampi(NomeCampo).EtichettaCampo & " = " & Valore & ")"
                    FocusCella(Riga, NomeCampo)
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' A counter changed in a row (and not empty) is not held by another record, in the same year
    ''' when the counter names its date field (cmpdata); else EDOP as DB.ControlloSingolaRigaDoppiContatori gives it.
    ''' </summary>
    Public Function ControllaCampiContatori(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        For Each NomeCampo As String In Contatori
            If IsNothing(TabellaDati) OrElse Not TabellaDati.Columns.Contains(NomeCampo) Then Continue For
            Dim Campo As CDati.CCampoControllo = ElencoCampi(NomeCampo)
            Dim CampoData As CDati.CCampoControllo = Nothing
            ' The date field is used only when cmpdata names, after NT.NPAR, a field that is both
            ' in ElencoCampi and a column of the table; otherwise the counter is checked without a
            ' date.
            If Campo.Parametri.ContainsKey("cmpdata") AndAlso Campo.Parametri("cmpdata").ToString <> "" Then
                Dim NomeData As String = NT.NPAR(Campo.Parametri("cmpdata").ToString)
                If ElencoCampi.ContainsKey(NomeData) AndAlso TabellaDati.Columns.Contains(NomeData) Then CampoData = ElencoCampi(NomeData)
            End If
            For Each Riga As DataRow In Righe()
                Dim Valore As String = Riga(NomeCampo).ToString
                If Valore = "" Then Continue For
                ' A row whose original value equals the current one is skipped, so an unchanged
                ' loaded counter such as 12 is not checked again. Rows added since the last accept
                ' have no original version and are always checked.
                If Riga.HasVersion(DataRowVersion.Original) AndAlso Riga(NomeCampo, DataRowVersion.Original).ToString = Valore Then Continue For
                ' Data stays at the default Date and CD at Nothing when there is no date field or
                ' the row's date is DBNull.
                Dim Data As Date = Nothing
                Dim CD As CDati.CCampoControllo = Nothing
                If Not IsNothing(CampoData) AndAlso Not IsDBNull(Riga(CampoData.NomeCampo)) Then
                    Data = CDate(Riga(CampoData.NomeCampo))
                    CD = CampoData
                End If
                If Not DB.ControlloSingolaRigaDoppiContatori(NT.Sistema, Riga("gguid").ToString, Valore, Campo, Data, CD) Then
                    ' The error is copied from MMain.Errore, not from errore.
                    errore.CodiceErrore = MMain.Errore.CodiceErrore
                    errore.MessaggioErrore = MMain.Errore.MessaggioErrore
                    FocusCella(Riga, NomeCampo)
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    Private Sub FocusCella(Riga As DataRow, NomeCampo As String)
        ' The row is focused through its handle, and the column only when the view has one bound
        ' to that field.
        VistaGriglia.FocusedRowHandle = VistaGriglia.GetRowHandle(Riga.Table.Rows.IndexOf(Riga))
        Dim C = VistaGriglia.Columns.ColumnByFieldName(NomeCampo)
        If Not IsNothing(C) Then VistaGriglia.FocusedColumn = C
    End Sub

    Private Sub MostraErrore(Messaggio As String)
        ' With no FM the message is not shown anywhere.
        If Not IsNothing(FM) Then FM.VisualizzaErrore(Messaggio)
    End Sub

#End Region

#Region "Eventi della griglia e dei bottoni"

    ''' <summary>
    ''' The button's Tag is its verb; buttons made by AggiungiBottone use this same handler, so
    ''' their verbs also reach EventoBottonePremuto.
    ''' </summary>
    Private Sub PremutoBottone(sender As Object, e As EventArgs) Handles BottoneAggiungi.Click, BottoneElimina.Click, BottoneSu.Click, BottoneGiu.Click, BottonePromemoria.Click, BottoneGuida.Click
        Dim Verbo As String = CType(sender, ToolStripItem).Tag
        Select Case Verbo
            Case "SU"
                SpostaRiga(-1)
            Case "GIU"
                SpostaRiga(1)
            Case "GUIDA"
                RaiseEvent PremutoGuida(Me)
            Case Else
                ' Case Else covers AGGIUNGI, ELIMINA, PROMEMORIA and every added verb. The editor
                ' is closed so handlers and the row add or delete do not run with an editor still
                ' open.
                VistaGriglia.CloseEditor()
                RaiseEvent EventoBottonePremuto(Me, New DevExpress.XtraBars.Docking2010.ButtonEventArgs(sender), Verbo)
                ' Without a Dettaglio the control leaves adding and deleting entirely to the
                ' event's handlers.
                If IsNothing(Dettaglio) Then Exit Sub
                If Verbo = "AGGIUNGI" Then AggiungiRiga(True)
                If Verbo = "ELIMINA" Then EliminaRighe()
        End Select
    End Sub

    Private Sub VistaGriglia_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles VistaGriglia.CellValueChanged
        Dim Campo As CDati.CCampoControllo = Nothing
        If Not IsNothing(e.Column) Then
            ' The field comes from ElencoCampi by the column's field name, else from the column's
            ' Tag when it holds a CCampoControllo. With neither, Campo stays Nothing and only the
            ' expressions run.
            If ElencoCampi.ContainsKey(e.Column.FieldName) Then Campo = ElencoCampi(e.Column.FieldName) Else Campo = TryCast(e.Column.Tag, CDati.CCampoControllo)
        End If
        CambioValoriRiga(Campo, VistaGriglia.GetDataRow(e.RowHandle), True)
    End Sub

    Private Sub VistaGriglia_FocusedRowChanged(sender As Object, e As FocusedRowChangedEventArgs) Handles VistaGriglia.FocusedRowChanged
        RaiseEvent CambioFocusRiga(Me, VistaGriglia.GetDataRow(e.FocusedRowHandle))
    End Sub

    ''' <summary>The CC column colours the row: 1 error, 3 warning, 4 blocking, 5 current or heading.</summary>
    Private Sub VistaGriglia_RowCellStyle(sender As Object, e As RowCellStyleEventArgs) Handles VistaGriglia.RowCellStyle
        Dim R As DataRow = VistaGriglia.GetDataRow(e.RowHandle)
        ' Rows without a CC column, with DBNull, or with another value such as 0 or 2 keep the
        ' default look. A CC value that cannot convert to Integer throws.
        If Not IsNothing(R) AndAlso R.Table.Columns.Contains("CC") AndAlso Not IsDBNull(R("CC")) Then
            Select Case CInt(R("CC"))
                Case 1
                    e.Appearance.ForeColor = Color.Red
                Case 3
                    e.Appearance.ForeColor = Color.DarkOrange
                Case 4
                    e.Appearance.BackColor = Color.MistyRose
                Case 5
                    If IsNothing(FontGrassetto) Then FontGrassetto = New Font(e.Appearance.Font, FontStyle.Bold)
                    e.Appearance.Font = FontGrassetto
            End Select
        End If
        RaiseEvent StileRiga(Me, e)
    End Sub

    Private Sub VistaGriglia_DoubleClick(sender As Object, e As EventArgs) Handles VistaGriglia.DoubleClick
        ' The hit test uses the mouse position converted to grid coordinates, so double clicks on
        ' headers or empty space open nothing.
        If VistaGriglia.CalcHitInfo(Griglia.PointToClient(MousePosition)).InRow Then ApriRiga(sender, e)
    End Sub

    ''' <summary>A right click on a row of a card's table opens the row menu of the card.</summary>
    Private Sub VistaGriglia_MouseUp(sender As Object, e As MouseEventArgs) Handles VistaGriglia.MouseUp
        ' Only a right click on a card's table reacts; a plain grid ignores it.
        If e.Button <> MouseButtons.Right OrElse IsNothing(Dettaglio) Then Exit Sub
        Dim Info = VistaGriglia.CalcHitInfo(e.Location)
        If Info.InRow Then NT.ClickDestroRigaDettaglioTabella(Me, VistaGriglia.GetDataRow(Info.RowHandle), e)
    End Sub

    Private Sub CTabella_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        ' Leaving the control is reported as leaving the card's field.
        RaiseEvent CampoLasciato(Me, e)
    End Sub

    ' The column editors CDati.AggiungiColonnaGriglia makes: a change is posted to the row at once,
    ' a double click opens the row (the editor takes the grid's double click).
    Public Sub CambioValoreRepository(sender As Object, e As EventArgs)
        ' Posting the editor value right away writes it to the row, so CellValueChanged and
        ' CambioValoriRiga run before the user leaves the cell.
        VistaGriglia.PostEditor()
    End Sub
    Public Sub CambioValoreCheck(sender As Object, e As EventArgs)
        VistaGriglia.PostEditor()
    End Sub
    Private Sub ApriRiga(sender As Object, e As EventArgs)
        ' The focused row is opened, not the one under the mouse; nothing happens when the focus
        ' has no data row.
        Dim R As DataRow = VistaGriglia.GetDataRow(VistaGriglia.FocusedRowHandle)
        If Not IsNothing(R) Then RaiseEvent DoppioClickRiga(Me, R)
    End Sub
    ''' <summary>
    ''' Press events of the combo's own button are ignored here; any other event opens the focused
    ''' row.
    ''' </summary>
    Public Sub BottoneElenco(sender As Object, e As EventArgs)
        ' The combo's own button opens its list.
        If Not TypeOf e Is DevExpress.XtraEditors.Controls.ButtonPressedEventArgs Then ApriRiga(sender, e)
    End Sub
    ''' <summary>
    ''' This and each editor button handler down to BottoneNumeroMoneta open the focused row the
    ''' same way, through ApriRiga and DoppioClickRiga.
    ''' </summary>
    Public Sub BottoneMemo(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneFile(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneFirma(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneImmagine(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneTelefono(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottonePosizioneGeografica(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneLink(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneEmail(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneAlbero(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneData(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneSottoTabella(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneColore(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneCheck(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneTipiCampi(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneCampiTotali(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneElencoTabelle(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneGiorniSettimana(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneTipiTabelle(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneTipiReport(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneTipiModulo(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneCategorieUtenti(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneCategorieClient(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneCategorieClientOS(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneNumeroIntero(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneNumeroInteroBIG(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneNumerovirgola(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub
    Public Sub BottoneNumeroMoneta(sender As Object, e As EventArgs)
        ApriRiga(sender, e)
    End Sub

#End Region

#Region "Bottoni"

    ''' <summary>
    ''' The first item whose Tag equals the verb wins, so an added button that reuses a built-in
    ''' verb is never found. An unknown verb gives Nothing.
    ''' </summary>
    Private Function Pulsante(Verbo As String) As ToolStripItem
        For Each B As ToolStripItem In BarraBottoni.Items
            If Verbo.Equals(B.Tag) Then Return B
        Next
        Return Nothing
    End Function

    ''' <summary>A built-in button is enabled (Bottone and Bottoni are the same switch).</summary>
    Default Public Property Bottone(Tipo As TipoBottone) As Boolean
        Get
            ' Expects a bar button tagged with the verb of Tipo; the getter and setter use the
            ' found button directly.
            Return Pulsante(VerbiBottoni(Tipo)).Enabled
        End Get
        Set(value As Boolean)
            Pulsante(VerbiBottoni(Tipo)).Enabled = value
        End Set
    End Property
    Public Property Bottoni(Tipo As TipoBottone) As Boolean
        Get
            ' Bottoni forwards both ways to Bottone.
            Return Bottone(Tipo)
        End Get
        Set(value As Boolean)
            Bottone(Tipo) = value
        End Set
    End Property

    ''' <summary>A button is shown on the bar: a built-in one, or one added with AggiungiBottone by its verb.</summary>
    Public Property VisualizzaBottone(Tipo As TipoBottone) As Boolean
        Get
            Return VisualizzaBottone(VerbiBottoni(Tipo))
        End Get
        Set(value As Boolean)
            VisualizzaBottone(VerbiBottoni(Tipo)) = value
        End Set
    End Property
    Public Property VisualizzaBottone(Verbo As String) As Boolean
        Get
            Dim B As ToolStripItem = Pulsante(Verbo)
            ' Available is read instead of Visible because it reports the item's own setting even
            ' while the bar is hidden. An unknown verb reads False.
            Return Not IsNothing(B) AndAlso B.Available
        End Get
        Set(value As Boolean)
            Dim B As ToolStripItem = Pulsante(Verbo)
            ' Setting an unknown verb does nothing.
            If Not IsNothing(B) Then B.Available = value
        End Set
    End Property

    Public Sub AggiungiBottone(Caption As String, Verbo As String, Immagine As Image)
        ' The tooltip falls back to the verb when the caption is empty. The button is appended
        ' after the existing ones and sends its verb through PremutoBottone.
        Dim B As New ToolStripButton(Caption, Immagine) With {.Tag = Verbo, .ToolTipText = If(Caption = "", Verbo, Caption)}
        AddHandler B.Click, AddressOf PremutoBottone
        BarraBottoni.Items.Add(B)
    End Sub

    Private _VisualizzaBottoni As Boolean = True
    Public Property VisualizzaBottoni As Boolean
        Get
            Return _VisualizzaBottoni
        End Get
        Set(value As Boolean)
            _VisualizzaBottoni = value
            ' Hiding the whole bar keeps each button's own Available setting for when the bar
            ' returns.
            BarraBottoni.Visible = value
        End Set
    End Property
    Public Property VisualizzaBottoneGuida As Boolean
        Get
            ' The help button is shown or hidden only through this property, since it has no
            ' TipoBottone.
            Return BottoneGuida.Available
        End Get
        Set(value As Boolean)
            BottoneGuida.Available = value
        End Set
    End Property

#End Region

#Region "Aspetto"

    Public Property Sfondo As Color
        Get
            Return BackColor
        End Get
        Set(value As Color)
            ' The bar takes the same colour, so the control looks uniform.
            BackColor = value
            BarraBottoni.BackColor = value
        End Set
    End Property
    Public Property SelezioneMultipla As Boolean
        Get
            Return VistaGriglia.OptionsSelection.MultiSelect
        End Get
        Set(value As Boolean)
            VistaGriglia.OptionsSelection.MultiSelect = value
        End Set
    End Property
    ''' <summary>The focused row is shown whole, without the focused cell.</summary>
    Public Property EvidenziaSelezione As Boolean
        Get
            ' Both selection switches read the grid option inverted: EvidenziaSelezione True means
            ' focused cells get no own appearance.
            Return Not VistaGriglia.OptionsSelection.EnableAppearanceFocusedCell
        End Get
        Set(value As Boolean)
            VistaGriglia.OptionsSelection.EnableAppearanceFocusedCell = Not value
        End Set
    End Property
    ''' <summary>The focused row is not highlighted.</summary>
    Public Property DisattivaSelezione As Boolean
        Get
            Return Not VistaGriglia.OptionsSelection.EnableAppearanceFocusedRow
        End Get
        Set(value As Boolean)
            VistaGriglia.OptionsSelection.EnableAppearanceFocusedRow = Not value
        End Set
    End Property

#End Region

#Region "IControlloCampo"

    Public Sub ImpostaFocus() Implements IControlloCampo.ImpostaFocus
        ' NT.TabCampo is called before the grid takes the focus.
        NT.TabCampo(Me)
        Griglia.Focus()
    End Sub
    ''' <summary>The value of the table as a card's field is its data.</summary>
    Public Property ValoreCampo(BloccoMODATT As Boolean) As Object Implements IControlloCampo.ValoreCampo
        Get
            Return TabellaDati
        End Get
        Set(value As Object)
            ' Assigning through TabellaDati resets MODATT to False; it is then set True unless
            ' BloccoMODATT, so a card can load a table without marking it modified.
            TabellaDati = value
            If Not BloccoMODATT Then MODATT = True
        End Set
    End Property
    Public Property Editabile As Boolean Implements IControlloCampo.Editabile
        Get
            ' Editable is read from and written to the view's behaviour options, so it governs
            ' every cell of the grid.
            Return VistaGriglia.OptionsBehavior.Editable
        End Get
        Set(value As Boolean)
            VistaGriglia.OptionsBehavior.Editable = value
        End Set
    End Property
    Public Property Etichetta As String Implements IControlloCampo.Etichetta
        Get
            Return EtichettaTabella.Text
        End Get
        Set(value As String)
            EtichettaTabella.Text = value
        End Set
    End Property
    Public Property HeightC As Integer Implements IControlloCampo.HeightC
        Get
            ' The C properties map straight onto the control's own Height, Width, Top, Left,
            ' Anchor and Dock.
            Return Height
        End Get
        Set(value As Integer)
            Height = value
        End Set
    End Property
    Public Property WidthC As Integer Implements IControlloCampo.WidthC
        Get
            Return Width
        End Get
        Set(value As Integer)
            Width = value
        End Set
    End Property
    Public Property TopC As Integer Implements IControlloCampo.TopC
        Get
            Return Top
        End Get
        Set(value As Integer)
            Top = value
        End Set
    End Property
    Public Property LeftC As Integer Implements IControlloCampo.LeftC
        Get
            Return Left
        End Get
        Set(value As Integer)
            Left = value
        End Set
    End Property
    Public Property AnchorC As AnchorStyles Implements IControlloCampo.AnchorC
        Get
            Return Anchor
        End Get
        Set(value As AnchorStyles)
            Anchor = value
        End Set
    End Property
    Public Property DockC As DockStyle Implements IControlloCampo.DockC
        Get
            Return Dock
        End Get
        Set(value As DockStyle)
            Dock = value
        End Set
    End Property
    Public Property Margini As Padding Implements IControlloCampo.Margini
        Get
            ' Margini maps onto the control's Margin and VisibleC onto Visible.
            Return Margin
        End Get
        Set(value As Padding)
            Margin = value
        End Set
    End Property
    Public Property VisibleC As Boolean Implements IControlloCampo.VisibleC
        Get
            Return Visible
        End Get
        Set(value As Boolean)
            Visible = value
        End Set
    End Property
    ''' <summary>
    ''' The remaining card-field members are stored as given; nothing in this class reads them.
    ''' </summary>
    Public Property Visualizzabile As Boolean = True Implements IControlloCampo.Visualizzabile
    Public Property Cella As CCella Implements IControlloCampo.Cella
    Public Property AltezzaControllo As Integer = -1 Implements IControlloCampo.AltezzaControllo
    Public Property ColoreCampo As Color Implements IControlloCampo.ColoreCampo
    Public Property ColoreEtichetta As Color Implements IControlloCampo.ColoreEtichetta
    Public Property ColoreBordo As Color Implements IControlloCampo.ColoreBordo
    Public Property ColoreSfondoCampo As Color Implements IControlloCampo.ColoreSfondoCampo
    Public Property FontEtichetta As Font Implements IControlloCampo.FontEtichetta
    Public Property FontCampo As Font Implements IControlloCampo.FontCampo
    Public Property Chiave As String = "" Implements IControlloCampo.Chiave
    Public Property Bloccato As Boolean Implements IControlloCampo.Bloccato
    Public Property Obbligatorio As Boolean Implements IControlloCampo.Obbligatorio
    Public Property Campo As CDati.CCampoControllo Implements IControlloCampo.Campo
    Public Property PaginaTab As DevExpress.XtraTab.XtraTabPage Implements IControlloCampo.PaginaTab

#End Region

End Class
