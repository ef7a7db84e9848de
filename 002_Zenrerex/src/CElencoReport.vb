Imports MoonSharp.Interpreter
Imports Newtonsoft.Json.Linq

''' <summary>
''' The reports page (FMain's REPORTS button): it lists the system's reports (the so_reports rows that
''' the user's category and this client may see, and the report plug-ins of
''' CSistema.ListaReportEsterni) and runs the chosen one. A LUA report (TipoReport.Script) keeps in
''' reportbody the three scripts that FReportScript edits, as JSON {FILTERTABLE, REPORTTABLE,
''' VIEWROW}: choosing the report runs FILTERTABLE, which builds the filters (filtertable); EXECUTE
''' runs REPORTTABLE, which fills the report grid (reporttable), reading the filters; VIEWROW runs
''' for each cell of the grid drawn (viewrow). The three share one LUA state. Administrators add,
''' edit and delete LUA reports.
''' </summary>
Friend Class CElencoReport

    Public PaginaTAB As DevExpress.XtraTab.XtraTabPage = Nothing

    ''' <summary>
    ''' Created once and reused for every report: the constructor binds Filtri to VGridControl1 and
    ''' Report to GridView1, and ApriReport hands all three to each new LUA state as globals.
    ''' </summary>
    Private ReadOnly Filtri As New CLUA.FilterTable
    Private ReadOnly Report As New CLUA.ReportTable
    Private ReadOnly Cella As New CLUA.ViewRow
    ''' <summary>
    ''' Nothing when no report is open or the open one is not a LUA report; EseguiReport and the
    ''' cell-style handler check it.
    ''' </summary>
    Private Script As CLUA.CScriptLUA = Nothing
    Private Corpo As New JObject
    ''' <summary>
    ''' Set after VIEWROW fails once, so a broken script shows one message instead of one per cell
    ''' drawn; opening or running a report clears it.
    ''' </summary>
    Private StileInErrore As Boolean = False
    ''' <summary>
    ''' Compared by reference, so re-focusing the same row does not rerun FILTERTABLE; after
    ''' CaricaReport the rows are new objects and the report opens again.
    ''' </summary>
    Private Aperto As DataRow = Nothing
    ''' <summary>The reporttype of a report plug-in's row.</summary>
    Private Const TipoEsterno As Integer = -1

    Public Sub New()
        InitializeComponent()
        BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
        SimpleButton1.Text = NT.TR("EXECUTE")
        SimpleButton1.Image = My.Resources.Resources.razzo32
        SimpleButton1.ImageAlign = ContentAlignment.MiddleLeft
        GridControl1.LookAndFeel.SkinName = MMain.SkinTabella
        Filtri.Controllo = VGridControl1
        Report.VistaGriglia = GridView1
        GridControl1.DataSource = Report.Tabella
    End Sub

    Private ReadOnly Property Amministratore As Boolean
        Get
            Return NT.SuperU OrElse NT.Sistema.Amministratore
        End Get
    End Property

    Public Function CaricaReport(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If CTabella1.VistaGriglia.Columns.Count = 0 Then
                CTabella1.VisualizzaBottoniSettaggi = False
                CTabella1.VisualizzaBottoneTabella = False
                CTabella1.VisualizzaBottoneGuida = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Promemoria) = False
                ' Only administrators get the add, delete and edit buttons.
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Aggiungi) = Amministratore
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Elimina) = Amministratore
                If Amministratore Then CTabella1.AggiungiBottone(NT.TR("EDIT1"), "EDITAREPORT", My.Resources.Resources.edita16nero)
                CTabella1.EvidenziaSelezione = True
                For Each C As String() In {New String() {"reportgroup", "GROUP"}, New String() {"reportname", "REPORT"}, New String() {"treporttype", "TYPE"}}
                    If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, C(0), NT.TR(C(1)), 100, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore)) Then Return False
                Next
            End If

            Dim Tabella As DataTable = NT.Sistema.Tabella("SELECT gguid,reportname,reportgroup,reporttype,reportbody,displayable,clienttype FROM so_reports WHERE eli=0 ORDER BY reportgroup,reportname")
            Tabella.Columns.Add("treporttype", GetType(String))
            ' Select() returns an array, so rows can be deleted during the loop; the AcceptChanges
            ' below then drops them.
            For Each R As DataRow In Tabella.Select()
                ' A user who is not an administrator keeps a report only if its displayable mask
                ' shares a bit with the user's category and clienttype has its lowest bit set;
                ' e.g. displayable 6 with category 2 gives 2 and the report stays, with category 1
                ' it gives 0 and it goes.
                If Not Amministratore AndAlso ((R("displayable") And NT.Sistema.CategoriaUtente) = 0 OrElse (R("clienttype") And 1) = 0) Then
                    R.Delete()
                    Continue For
                End If
                R("treporttype") = ""
                ' Each entry is {label, code}; a code with no entry leaves the label "".
                For Each T As Object() In DB.TipiReport
                    If T(1) = R("reporttype") Then R("treporttype") = T(0)
                Next
            Next
            For Each E As IReportE In NT.Sistema.ListaReportEsterni.Values
                ' Values follow the query's column order plus treporttype; plug-ins get no group,
                ' reporttype -1 and no category check.
                Tabella.Rows.Add(E.GGUID, E.ReportName, "", TipoEsterno, "", 0, 0, NT.TR("PLUGIN"))
            Next
            Tabella.AcceptChanges()
            CTabella1.TabellaDati = Tabella
            ' After binding, the focused row is opened at once, so a LUA report's filters are
            ' ready.
            ApriReport(CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle))
        Catch ex As Exception
            errore.CodiceErrore = "E484"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>The chosen report: a LUA report gets its LUA state, with its filters built by FILTERTABLE.</summary>
    Private Sub ApriReport(R As DataRow)
        If Not IsNothing(R) AndAlso R Is Aperto Then Exit Sub
        Aperto = R
        ' The previous report's filters, columns and LUA state are cleared before the type is
        ' checked, so a plug-in or another type leaves an empty grid.
        Filtri.clear()
        Report.clearcolumns()
        GridControl1.DataSource = Report.Tabella
        Script = Nothing
        StileInErrore = False
        LabelControl1.Text = If(IsNothing(R), "", CStr(R("reportname")))
        If IsNothing(R) OrElse R("reporttype") <> CDati.TipoReport.Script Then Exit Sub
        ' A body that does not give a JSON object is treated as an empty one, whose sections then
        ' run as empty scripts.
        Corpo = If(TryCast(Newtonsoft.Json.JsonConvert.DeserializeObject(CStr(R("reportbody"))), JObject), New JObject)
        ' Each opening gets a new LUA state; the globals are set before FILTERTABLE so all three
        ' sections work on the same objects.
        Script = LUA.InizializzaScript(R("gguid"))
        Script.Script.Globals("filtertable") = UserData.Create(Filtri)
        Script.Script.Globals("reporttable") = UserData.Create(Report)
        Script.Script.Globals("viewrow") = UserData.Create(Cella)
        If Not Esegui("FILTERTABLE", Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    Private Function Esegui(Sezione As String, ByRef errore As CPocketSell.CErrore) As Boolean
        ' A missing section runs as an empty script.
        Script.CorpoScript = If(Corpo.Value(Of String)(Sezione), "")
        Return LUA.Esegui(Script, errore)
    End Function

    ''' <summary>Runs the chosen report: a LUA report's REPORTTABLE fills the grid again; a plug-in runs on its own.</summary>
    Public Function EseguiReport(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Dim R As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
        If IsNothing(R) Then Return True
        If R("reporttype") = TipoEsterno Then
            Dim ER As New CZenrerex.CError
            ' A plug-in reports through its own error object, copied into errore as E485.
            If NT.Sistema.ListaReportEsterni(R("gguid")).Execute(ER) Then Return True
            errore.CodiceErrore = "E485"
            errore.MessaggioErrore = ER.Message
            Return False
        End If
        If IsNothing(Script) Then
            errore.CodiceErrore = "E486"
            errore.MessaggioErrore = NT.TR("REPORTNOTAVAILABLE") & " " & R("treporttype")
            Return False
        End If
        ' Only the rows are cleared: the columns and filters built so far stay for REPORTTABLE to
        ' fill, and VIEWROW may run again.
        Report.clearrows()
        StileInErrore = False
        If Not Esegui("REPORTTABLE", errore) Then Return False
        GridControl1.DataSource = Report.Tabella
        Return True
    End Function

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        If Not EseguiReport(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    Private Sub CTabella1_CambioFocusRiga(Tabella As CTabella, Riga As DataRow) Handles CTabella1.CambioFocusRiga
        ApriReport(Riga)
    End Sub

    ''' <summary>VIEWROW colours the cell being drawn; after an error it stops until the report runs again.</summary>
    Private Sub GridView1_RowCellStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowCellStyleEventArgs) Handles GridView1.RowCellStyle
        If IsNothing(Script) OrElse StileInErrore OrElse If(Corpo.Value(Of String)("VIEWROW"), "") = "" Then Exit Sub
        Cella.RigaStile = e
        Cella.RigaDati = GridView1.GetDataRow(e.RowHandle)
        ' Row handles not bound to a data row, such as group rows, are skipped.
        If IsNothing(Cella.RigaDati) Then Exit Sub
        If Not Esegui("VIEWROW", Errore) Then
            StileInErrore = True
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
    End Sub

    Private Sub ApriEditor(GGUID As String)
        Dim F As New FReportScript
        F.Elenco = Me
        ' A failed load disposes the form without showing it; an empty GGUID is the add case.
        If Not F.Carica(GGUID, Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            F.Dispose()
            Exit Sub
        End If
        F.Show()
    End Sub

    Private Sub Modifica(R As DataRow)
        If IsNothing(R) OrElse Not Amministratore Then Exit Sub
        ' Only LUA reports open in the editor.
        If R("reporttype") = CDati.TipoReport.Script Then ApriEditor(R("gguid"))
    End Sub

    Private Sub CTabella1_DoppioClickRiga(Sender As CTabella, Riga As DataRow) Handles CTabella1.DoppioClickRiga
        Modifica(Riga)
    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Dim R As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
        Select Case Verbo
            Case "AGGIUNGI"
                ApriEditor("")
            Case "EDITAREPORT"
                Modifica(R)
            Case "ELIMINA"
                ' Plug-in rows cannot be deleted here; the list is reloaded only after the
                ' deletion succeeded.
                If IsNothing(R) OrElse R("reporttype") = TipoEsterno Then Exit Sub
                If NT.CBOX(NT.TR("DELETEREPORT?"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) <> FMessaggio.TipoMessaggio.Si Then Exit Sub
                If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_reports", R("gguid"), Errore) OrElse Not CaricaReport(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
        End Select
    End Sub

End Class
