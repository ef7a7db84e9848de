Imports DevExpress.XtraBars.Navigation
Imports Newtonsoft.Json.Linq

''' <summary>
''' The LUA report editor: a report's group and name, and its three scripts, each on a
''' CReportScriptAZ page named after the object it works on (filtertable builds the filters,
''' reporttable fills the report table, viewrow colours its cells; see CElencoReport), saved into
''' so_reports by SalvaReport (the save button, or Ctrl+S on a page). Each page's side list holds
''' the commands of the objects the scripts see; a click writes one at the cursor.
''' </summary>
Friend Class FReportScript

    ''' <summary>
    ''' The reports list that SalvaReport reloads after a successful write; left as Nothing, no
    ''' reload is attempted.
    ''' </summary>
    Public Elenco As CElencoReport = Nothing
    ''' <summary>
    ''' The gguid of the so_reports row being edited; "" means the report has not been written yet,
    ''' which makes SalvaReport use INSERT instead of UPDATE.
    ''' </summary>
    Private GGUID As String = ""
    ''' <summary>
    ''' Group and name as last loaded or saved; Modificato compares the two text boxes against
    ''' these.
    ''' </summary>
    Private GruppoSalvato As String = ""
    Private NomeSalvato As String = ""
    ''' <summary>
    ''' Page i belongs to Sezioni(i): the constructor adds one page per section in that order, and
    ''' Carica and SalvaReport index both arrays with the same i.
    ''' </summary>
    Private ReadOnly Pagine As New List(Of CReportScriptAZ)
    ''' <summary>
    ''' The keys of the JSON object stored in reportbody; each tab caption is the lower-case form of
    ''' its key.
    ''' </summary>
    Private Shared ReadOnly Sezioni() As String = {"FILTERTABLE", "REPORTTABLE", "VIEWROW"}
    ''' <summary>
    ''' Every page gets these names as the editor's known objects and as the groups of its side
    ''' list, each group filled from NT.ComandiLua.
    ''' </summary>
    Private Shared ReadOnly Oggetti() As String = {"filtertable", "reporttable", "viewrow", "datarow", "database", "utility", "program", "output", "errorn"}

    Public Sub New()
        InitializeComponent()
        Text = NT.TR("REPORT") & " - " & NT.TR("SCRIPT")
        LabelControl1.Text = NT.TR("GROUP")
        LabelControl2.Text = NT.TR("REPORT")
        SimpleButton1.Text = NT.TR("SAVE")
        SimpleButton1.Image = My.Resources.Resources.diskette32
        SimpleButton2.Text = NT.TR("CLOSE")
        SimpleButton2.Image = My.Resources.Resources.close32
        BackColor = NT.ColoreSfondoFinestre
        For Each S As String In Sezioni
            Dim P As New CReportScriptAZ With {.ReportPadre = Me, .Dock = DockStyle.Fill}
            P.Pagina = XtraTabControl1.TabPages.Add(LCase(S))
            P.Pagina.Controls.Add(P)
            P.nomioggetti.AddRange(Oggetti)
            P.RC.Styles(2) = New FastColoredTextBoxNS.TextStyle(Brushes.DarkOrange, Nothing, FontStyle.Italic)
            P.RC.Styles(3) = New FastColoredTextBoxNS.TextStyle(Brushes.RoyalBlue, Nothing, FontStyle.Bold)
            ' BeginUpdate and EndUpdate wrap the adding of all groups and items, so the accordion
            ' is laid out once at the end.
            P.AccordionControl3.BeginUpdate()
            For Each O As String In Oggetti
                Dim Gruppo As AccordionControlElement = P.AccordionControl3.AddGroup()
                Gruppo.Text = O
                For Each C In NT.ComandiLua(O)
                    Dim Voce As New AccordionControlElement With {.Text = C.Comando, .Tag = C.Comando, .Style = ElementStyle.Item}
                    ' The lambda captures this loop's P and Voce, so an item always writes its
                    ' command into the editor of its own page.
                    AddHandler Voce.Click, Sub() P.RC.InsertText(CStr(Voce.Tag))
                    Gruppo.Elements.Add(Voce)
                Next
            Next
            P.AccordionControl3.EndUpdate()
            Pagine.Add(P)
        Next
    End Sub

    ''' <summary>Loads the so_reports row GGUIDReport; "" starts a new LUA report.</summary>
    Public Function Carica(GGUIDReport As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        GGUID = GGUIDReport
        Dim Corpo As New JObject
        ' With "" the text boxes keep their contents and Corpo stays empty, so every page starts
        ' blank.
        If GGUID <> "" Then
            Dim dt As DataTable = NT.Sistema.Tabella("SELECT reportname,reportgroup,reportbody FROM so_reports WHERE gguid=@p0", GGUID)
            ' No matching row gives E487 with the table's error text, and the pages are left as
            ' they were.
            If dt.Rows.Count = 0 Then
                errore.CodiceErrore = "E487"
                errore.MessaggioErrore = NT.Sistema.ErroreTabella
                Return False
            End If
            TextEdit1.Text = dt.Rows(0)("reportgroup").ToString
            TextEdit2.Text = dt.Rows(0)("reportname").ToString
            ' A body that does not parse to a JSON object falls back to an empty one, so the pages
            ' load blank instead of failing.
            Corpo = If(TryCast(Newtonsoft.Json.JsonConvert.DeserializeObject(dt.Rows(0)("reportbody").ToString), JObject), New JObject)
        End If
        For i As Integer = 0 To Sezioni.Length - 1
            ' A missing key reads as Nothing and becomes ""; Testo keeps the loaded text as the
            ' baseline for Modificato.
            Pagine(i).RC.Text = If(Corpo.Value(Of String)(Sezioni(i)), "")
            Pagine(i).Testo = Pagine(i).RC.Text
        Next
        GruppoSalvato = TextEdit1.Text
        NomeSalvato = TextEdit2.Text
        Return True
    End Function

    Private ReadOnly Property Modificato As Boolean
        Get
            ' True when the group, the name or any page differs from what was last loaded or
            ' saved; FormClosing asks only in that case.
            Return TextEdit1.Text <> GruppoSalvato OrElse TextEdit2.Text <> NomeSalvato OrElse Pagine.Any(Function(P) P.RC.Text <> P.Testo)
        End Get
    End Property

    ''' <summary>Writes the report (a new one as a LUA report that every category and client may see) and reloads the reports page.</summary>
    Public Function SalvaReport() As Boolean
        Dim Corpo As New JObject
        For i As Integer = 0 To Sezioni.Length - 1
            Corpo(Sezioni(i)) = Pagine(i).RC.Text
        Next
        Try
            Dim Comando As String
            Dim Valori As Object()
            ' GGUID takes Nuovo only after the command has run, so a failed INSERT leaves the form
            ' as new, and the next save inserts with a fresh GUID.
            Dim Nuovo As String = If(GGUID = "", Guid.NewGuid.ToString, GGUID)
            If GGUID = "" Then
                Comando = "INSERT INTO so_reports (gguid,tid,ut,utc,tidc,reportname,reportgroup,reportbody,reporttype,displayable,clienttype) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10)"
                ' The values fill @p0 to @p10 by position; a new report gets the script type and
                ' full visibility in both displayable and clienttype.
                Valori = {Nuovo, NT.NTID, NT.Sistema.NomeUtente, NT.Sistema.NomeUtente, NT.NTID, TextEdit2.Text, TextEdit1.Text, Corpo.ToString, CInt(CDati.TipoReport.Script), DB.PermessoTotale, DB.PermessoTotale}
            Else
                ' An UPDATE leaves reporttype, visibility and the creation fields unchanged.
                Comando = "UPDATE so_reports SET tid=@p0,ut=@p1,reportname=@p2,reportgroup=@p3,reportbody=@p4 WHERE gguid=@p5"
                Valori = {NT.NTID, NT.Sistema.NomeUtente, TextEdit2.Text, TextEdit1.Text, Corpo.ToString, GGUID}
            End If
            NT.Sistema.ComandoSQL(Comando, Valori).ExecuteNonQuery()
            DB.DASINCRONIZZARE = True
            GGUID = Nuovo
        Catch ex As Exception
            ' On failure the baselines stay as they were, so the form still counts as modified
            ' when it closes.
            Errore.CodiceErrore = "E488"
            Errore.MessaggioErrore = ex.Message
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Return False
        End Try
        ' The baselines move to the saved text only after a successful write.
        For Each P As CReportScriptAZ In Pagine
            P.Testo = P.RC.Text
        Next
        GruppoSalvato = TextEdit1.Text
        NomeSalvato = TextEdit2.Text
        ' A failed reload is shown but does not undo the save, which still returns True.
        If Not IsNothing(Elenco) AndAlso Not Elenco.CaricaReport(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
        Return True
    End Function

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        If SalvaReport() Then FM.VisualizzaConferma(NT.TR("SAVECOMPLETE"))
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Close()
    End Sub

    Private Sub FReportScript_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not Modificato Then Exit Sub
        ' Annulla keeps the window open; Si closes it only if the save succeeds; any other answer
        ' closes it and discards the changes.
        Select Case NT.CBOX(NT.TR("SAVE?"), FMessaggio.TipoPulsanti.SINOAnnulla, FMessaggio.TipoIcona.Domanda)
            Case FMessaggio.TipoMessaggio.Annulla
                e.Cancel = True
            Case FMessaggio.TipoMessaggio.Si
                e.Cancel = Not SalvaReport()
        End Select
    End Sub

End Class
