' Event handlers of a table-settings form that open modal editor dialogs for parts of one table's
' configuration. Most handlers follow the same pattern. Each passes the form's current data to a
' child dialog and shows it modally. Only when the dialog reports a confirmed outcome does it
' clear one of the form's in-memory collections and rebuild it from the dialog's grid rows,
' skipping rows marked deleted. The collections are duplication tables, modifiers, comments,
' formatting rules, splitters and reminder templates. The last two handlers either delete the
' table or open the "ptable" link.
Imports DevExpress.Utils.About
Imports DevExpress.XtraVerticalGrid.Rows
Imports TXTextControl
Imports DevExpress.XtraEditors.Controls
Imports Newtonsoft.Json, Newtonsoft.Json.Linq
Imports DevExpress.XtraGrid
Partial Friend Class FTabella
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Routine Editor Condizioni"


    ''' <summary>
    ''' Edits the value of the focused vertical-grid row with a field selector limited to plain
    ''' fields (no expressions) of the table named in _RigaTabella("tablename"). The new text is
    ''' written back only when the selector reports AbbinamentoCorretto, so cancelling leaves the
    ''' row unchanged.
    ''' </summary>
    Private Sub RepositoryItemButtonEdit2_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles RepositoryItemButtonEdit2.ButtonClick
        Dim ROW As EditorRow = VGridControl2.FocusedRow
        Dim Selettore As New FEditorAbbinamento
        Selettore.Text = MMain.NT.TR("SELECTFIELDS")
        Selettore.Label1.Text = MMain.NT.TR("FIELDSUBTITLE")
        Selettore.Testo.Text = ROW.Properties.Value
        Selettore.PerEspressioni = False
        Selettore.SoloTabella = True
        Selettore.NomeTabella = _RigaTabella("tablename")
        Selettore.ShowDialog()
        If Selettore.AbbinamentoCorretto Then
            ' The assignment is bracketed by BeginDataUpdate/EndDataUpdate, so the grid refreshes
            ' once after the value changes.
            VGridControl2.BeginDataUpdate()
            ROW.Properties.Value = Selettore.Testo.Text
            VGridControl2.EndDataUpdate()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds a throwaway DataTable of candidate tables with a check column, shows it, and on
    ''' confirmation replaces TabelleDuplicazione with the names that are still ticked.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit6_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit6.Click
        Dim Selettore As New FSceltaSuTabella
        Selettore.Text = MMain.NT.TR("TABLESFORDUP") + " " + Me.Text
        Selettore.CTabella1.VisualizzaBottoni = False
        Selettore.CTabella1.VisualizzaBottoniSettaggi = False
        Selettore.SimpleButton1.Visible = True
        Selettore.LinkGuida = "dupicable"
        Dim tabella As New DataTable
        Dim campo As New DataColumn
        campo.ColumnName = "tablename"
        campo.DataType = System.Type.GetType("System.String")
        tabella.Columns.Add(campo)
        campo = New DataColumn()
        campo.ColumnName = "etichetta"
        campo.DataType = System.Type.GetType("System.String")
        tabella.Columns.Add(campo)
        campo = New DataColumn()
        campo.ColumnName = "sel"
        campo.DataType = System.Type.GetType("System.Int32")
        tabella.Columns.Add(campo)
        campo = New DataColumn()
        campo.ColumnName = "ind"
        campo.DataType = System.Type.GetType("System.Int32")
        tabella.Columns.Add(campo)
        ' The loop below sets NN and CC on each row, but neither column is added here, so they are
        ' expected to come from this call; without them those assignments would throw.
        MMain.DB.CreaColonneBase(tabella)
        Selettore.CTabella1.VistaGriglia.Columns.Clear()
        ' Only the check column and the label column get grid columns, so tablename and ind stay
        ' hidden while still being carried in the data.
        Dim colonnacheck = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, Selettore.CTabella1.VistaGriglia, Selettore.CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "sel", MMain.NT.TR("SEL."), 60, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreSfondoColonna), True, MMain.Errore, False)
        colonnacheck.OptionsColumn.FixedWidth = True
        MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, Selettore.CTabella1.VistaGriglia, Selettore.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "etichetta", MMain.NT.TR("TABLE"), 150, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreDisattivatoCampo), False, MMain.Errore, False)
        Dim strsql As String
        ' In bracket-aware LIKE patterns, [_] matches a literal underscore, so only names
        ' beginning "so_" are excluded; a bare _ would match any single character. Rows with eli
        ' other than 0 are also left out.
        strsql = "SELECT * FROM so_tables WHERE tablename NOT LIKE 'so[_]%' AND eli=0  ORDER BY ind"
        Dim tabellaDati As New DataTable
        tabellaDati = MMain.NT.Sistema.Tabella(strsql)
        ' ind numbers the rows 1, 2, 3… in so_tables.ind order. Deleted rows are skipped before i
        ' is incremented, so the numbering has no gaps.
        Dim i As Integer = 1
        For Each rigaDati As DataRow In tabellaDati.Rows
            If rigaDati.RowState = DataRowState.Deleted Then Continue For
            Dim nuovariga As DataRow
            nuovariga = tabella.NewRow
            nuovariga.Item("ind") = i
            i = i + 1
            nuovariga.Item("tablename") = rigaDati("tablename")
            nuovariga.Item("etichetta") = rigaDati("tablelabel")
            nuovariga.Item("NN") = False
            nuovariga.Item("CC") = 0
            nuovariga.Item("sel") = 0
            ' Tables already in TabelleDuplicazione start ticked, so reopening the dialog shows
            ' the current choice.
            If Me.TabelleDuplicazione.Contains(rigaDati("tablename")) Then
                nuovariga.Item("sel") = 1
            End If
            tabella.Rows.Add(nuovariga)
        Next
        Selettore.CTabella1.TabellaDati = tabella
        Selettore.ShowDialog()
        ' Unless the dialog was closed with X, the list is rebuilt from scratch. Confirming with
        ' nothing ticked therefore leaves TabelleDuplicazione empty.
        If Not Selettore.ChiusoConX Then
            Me.TabelleDuplicazione.Clear()
            ' The result is read from the grid's DataSource, which holds the user's edits to the
            ' sel column.
            Dim TabellaDuplica As DataTable = Selettore.CTabella1.Griglia.DataSource
            For Each R As DataRow In TabellaDuplica.Rows
                If R.RowState = DataRowState.Deleted Then Continue For
                If R("sel") = 1 Then Me.TabelleDuplicazione.Add(R("tablename"))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the modifier editor on the current Modificatori list. On confirmation, each surviving
    ''' row becomes a dictionary keyed DESC, CPMOD and CPVAL, taken from descrizione,
    ''' camposalvataggio and campovalore.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit8_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit8.Click
        Dim tabellaModificatori As New FModificatori
        tabellaModificatori.Text = MMain.NT.TR("MASSIVEMODIFIERFORTAB") & " " & Riga("tablename")
        tabellaModificatori.tablenamePadre = Me.Text
        tabellaModificatori.Modificatori = Me.Modificatori
        tabellaModificatori.ShowDialog()
        If tabellaModificatori.StatoModificatori Then
            Modificatori.Clear()
            For Each Rm As DataRow In tabellaModificatori.CTabella1.TabellaDati.Rows
                If Rm.RowState = DataRowState.Deleted Then Continue For
                Dim campo As New Dictionary(Of String, Object)
                campo.Add("DESC", Rm("descrizione"))
                campo.Add("CPMOD", Rm("camposalvataggio"))
                campo.Add("CPVAL", Rm("campovalore"))
                Modificatori.Add(campo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same confirm-then-rebuild flow for comments: each row becomes DESC, TAB and ABBI entries.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit9_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit9.Click
        Dim commentidoc As New FCommentiDOC
        commentidoc.Text = MMain.NT.TR("COMMENTSTABLEFORTAB") & " " & Riga("tablename")
        commentidoc.tablenamePadre = Me.Text
        commentidoc.Commenti = Commenti
        commentidoc.ShowDialog()
        If commentidoc.StatoCommenti Then
            Commenti.Clear()
            For Each Rm As DataRow In commentidoc.CTabella1.TabellaDati.Rows
                If Rm.RowState = DataRowState.Deleted Then Continue For
                Dim campo As New Dictionary(Of String, Object)
                campo.Add("DESC", Rm("descrizione"))
                campo.Add("TAB", Rm("tabella"))
                ' abbinamenti holds JSON text parsed into List(Of Object). Text that is not a JSON
                ' array makes the call throw after Commenti has already been cleared.
                campo.Add("ABBI", JsonConvert.DeserializeObject(Of List(Of Object))(Rm("abbinamenti")))
                Commenti.Add(campo)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds RegoleF from the formatting-rule editor. Rule and style arrive as translated
    ''' display labels and are turned back into numeric codes by comparing them with the current
    ''' language's TR strings.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit11_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit11.Click
        Dim selettoreregole As New FRegoleFormattazione
        selettoreregole.NomeTabellaPadre = Me.Text
        selettoreregole.RegoleF = Me.RegoleF
        selettoreregole.ShowDialog()
        If selettoreregole.RegoleCorrette Then
            RegoleF.Clear()
            For Each Rm As DataRow In selettoreregole.CTabella1.TabellaDati.Rows
                If Rm.RowState = DataRowState.Deleted Then Continue For
                Dim campo As New Dictionary(Of String, Object)
                campo.Add("COL1", Rm("colonna1"))
                campo.Add("COL2", Rm("colonna2"))
                Dim selregola As Integer = 0
                ' Example: a rule shown as TR("BETWEEN") is stored as REG 7. A label matching none
                ' of the cases keeps the default 0, the same code as NOTHINGB.
                Select Case (Rm("regola"))
                    Case MMain.NT.TR("NOTHINGB")
                        selregola = 0
                    Case MMain.NT.TR("EQUAL")
                        selregola = 1
                    Case MMain.NT.TR("NOTEQUAL")
                        selregola = 2
                    Case MMain.NT.TR("MIN")
                        selregola = 3
                    Case MMain.NT.TR("MINEQUAL")
                        selregola = 4
                    Case MMain.NT.TR("MAX")
                        selregola = 5
                    Case MMain.NT.TR("MAXEQUAL")
                        selregola = 6
                    Case MMain.NT.TR("BETWEEN")
                        selregola = 7
                    Case MMain.NT.TR("NOTBETWEEN")
                        selregola = 8
                    Case MMain.NT.TR("CONTAIN")
                        selregola = 9
                End Select
                campo.Add("REG", selregola)
                ' Both values are converted to Single whatever the rule is. A DBNull or
                ' non-numeric cell makes CType throw.
                campo.Add("VAL1", CType(Rm("valore1"), Single))
                campo.Add("VAL2", CType(Rm("valore2"), Single))

                Dim selstyle As Integer = 0
                ' Styles map to 0 (normal), 1 (bold) and 2 (italic). Unrecognised labels fall back
                ' to 0.
                Select Case Rm("stile")
                    Case MMain.NT.TR("FONTNORMAL")
                        selstyle = 0
                    Case MMain.NT.TR("FONTBOLD")
                        selstyle = 1
                    Case MMain.NT.TR("FONTITALIC")
                        selstyle = 2
                End Select
                campo.Add("ST", selstyle)
                campo.Add("CR1", Rm("colore1"))
                campo.Add("CR2", Rm("colore2"))
                RegoleF.Add(campo)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds Ripartitori from the splitter editor as JObjects: DES is the description, and DAT
    ''' is the imposta column parsed from JSON text into a nested object.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit10_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit10.Click
        Dim selettoreripartitori As New FRipartitori
        selettoreripartitori.NomeTabellaPadre = Me.Text
        selettoreripartitori.Ripartitori = Ripartitori
        selettoreripartitori.ShowDialog()
        If selettoreripartitori.RipartitoriCorretti Then
            Ripartitori.Clear()
            For Each Rm As DataRow In selettoreripartitori.CTabella1.TabellaDati.Rows
                If Rm.RowState = DataRowState.Deleted Then Continue For
                Dim campo As New JObject
                campo.Add("DES", CType(Rm("descrizione"), String))
                campo.Add("DAT", JsonConvert.DeserializeObject(Of JObject)(Rm("imposta")))
                Ripartitori.Add(campo)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds TemplatePromemoria from the reminder editor. Each row becomes a JObject with the
    ''' description, date field, title and description-field names, all as strings.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit13_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit13.Click
        Dim selettoreripartitori As New FEditorPromemoria
        selettoreripartitori.TemplatePromemoria = Me.TemplatePromemoria
        selettoreripartitori.NomeTabella = Me.Text
        selettoreripartitori.ShowDialog()
        If selettoreripartitori.PromemoriaCorretti Then
            TemplatePromemoria.Clear()
            For Each Rm As DataRow In selettoreripartitori.CTabella1.TabellaDati.Rows
                If Rm.RowState = DataRowState.Deleted Then Continue For
                Dim campo As New JObject
                campo.Add("DES", CType(Rm("descrizione"), String))
                campo.Add("CDATA", CType(Rm("campodata"), String))
                campo.Add("CTITLE", CType(Rm("titolo"), String))
                campo.Add("CDESC", CType(Rm("descrizionep"), String))
                TemplatePromemoria.Add(campo)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The button's caption decides its action. When it equals the translated "DELETE", the table
    ''' is deleted; otherwise the "ptable" link is opened.
    ''' </summary>
    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        If SimpleButton1.Text = MMain.NT.TR("DELETE") Then
            ' PreEliminaTabella runs first. If it fails, the error is shown and the form stays
            ' open, and none of the reloads below happen.
            If Not MMain.DB.PreEliminaTabella(MMain.NT.Sistema, Riga, MMain.Errore) Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                Exit Sub
            End If
            ' The options page's table list is reloaded only if that page currently exists.
            If Not IsNothing(MMain.FM.PaginaOpzioni) Then
                MMain.FM.PaginaOpzioni.CEditorTabelle1.CaricaTabelle(MMain.Errore)
            End If
            ' Base tables are reloaded and a silent sync runs before TabellaEliminata is set and
            ' the form closes. Code that reads the flag after Close therefore sees the updated
            ' state.
            Call MMain.DB.CaricaTabelleBase(MMain.NT.Sistema, MMain.Errore)
            MMain.FM.SincronizzaSilenzioso()
            TabellaEliminata = True
            Me.Close()
        Else
            If Not MMain.NT.LinkRedirect("ptable", MMain.Errore) Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the same "ptable" link as the non-delete branch of SimpleButton1, and shows the error
    ''' message if the redirect fails.
    ''' </summary>
    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        If Not MMain.NT.LinkRedirect("ptable", MMain.Errore) Then
            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            Exit Sub
        End If
    End Sub

End Class
