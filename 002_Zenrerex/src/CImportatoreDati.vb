' Imports the rows of a spreadsheet file into a chosen database table. A hidden spreadsheet
' control reads the workbook, and a vertical grid shows it transposed. Each worksheet column
' becomes one grid record, where the user picks a target field and marks whether it is a match
' key. Each worksheet row becomes an editor row named A1, A2 and so on. Importa walks the
' worksheet rows, turns mapped cells into SQL literals through PreparaValore, and either updates
' the record found by the keys or inserts a new one and then updates it. The mapping, path and
' table can be saved as JSON templates in so_tempimport and reapplied later; class fields carry
' this state between the toolbar handlers.
Imports DevExpress.Utils.Menu
Imports System.IO
Imports DevExpress.Printing.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Class CImportatoreDati
    ''' <summary>
    ''' Target table of the import. Callers set it themselves, because CaricaFile's parameter of the
    ''' same name hides this field and does not assign it.
    ''' </summary>
    Dim NomeTabella As String = ""
    ''' <summary>
    ''' Editor rows added for each previewed worksheet row, tracked so that the next load removes
    ''' exactly these while the grid's fixed rows stay.
    ''' </summary>
    Dim RigheEditor As New List(Of DevExpress.XtraVerticalGrid.Rows.EditorRow)
    ''' <summary>
    ''' Path of the workbook currently loaded; it is stored as PATH when a template is saved.
    ''' </summary>
    Dim PercorsoFile As String = ""
    ''' <summary>
    ''' One-based worksheet row numbers that Importa skips. They are read from the captions of
    ''' hidden A rows and cleared on every load, because they belong to the previous file.
    ''' </summary>
    Dim IndiciEslusi As New List(Of Integer)
    ''' <summary>
    ''' gguid of the so_tempimport row tied to the current mapping. Empty means no template, which
    ''' makes the save handler insert a new one instead of updating.
    ''' </summary>
    Dim GGUIDTemplate As String = ""
    ''' <summary>
    ''' Template description written on every save, so a rename only reaches the database at the
    ''' next save.
    ''' </summary>
    Dim NomeTemplate As String = ""

    Public Sub New()
        ' La chiamata è richiesta dalla finestra di progettazione.
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        Panel1.Dock = DockStyle.Fill
        ' The grid stays hidden until CaricaFile fills it. The spreadsheet control only reads the
        ' workbook; none of this code makes it visible.
        VGridControl2.Visible = False
        SpreadsheetControl1.Visible = False

        row.Properties.Caption = MMain.NT.TR("FIELD")
        row1.Properties.Caption = MMain.NT.TR("UPGRADEDATAKEY")

        BarButtonItem1.Caption = MMain.NT.TR("OPENFILE")
        BarButtonItem3.Caption = MMain.NT.TR("EXCLUDEROW")
        BarButtonItem2.Caption = MMain.NT.TR("IMPORT")

        BarButtonItem8.Caption = MMain.NT.TR("GUIDE")
        BarButtonItem9.Caption = MMain.NT.TR("VIDEOTUTORIAL")

        BarSubItem1.Caption = MMain.NT.TR("TEMPLATEIMPORT")
        BarButtonItem4.Caption = MMain.NT.TR("OPEN")
        BarButtonItem5.Caption = MMain.NT.TR("SAVE")
        BarButtonItem6.Caption = MMain.NT.TR("DELETE")
        BarButtonItem7.Caption = MMain.NT.TR("RENAME")
    End Sub

    ''' <summary>
    ''' Loads the workbook at NomeFile, fills the field picker with the fields of NomeTabella and
    ''' rebuilds the transposed grid. It returns False with E287 when the workbook cannot be opened
    ''' and with E288 on any other exception. On success it remembers the path and resets the
    ''' exclusions.
    ''' </summary>
    Public Function CaricaFile(ByVal NomeFile As String, ByVal NomeTabella As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()

        Try
            'Carico i campi della tabella
            Dim DT As DataTable = MMain.NT.Sistema.Tabella("SELECT fieldname,fieldtype FROM so_fields WHERE tablename='" & MMain.NT.CONVAP(NomeTabella) & "' AND eli=0 ORDER BY fieldname")
            'Svuoto la repository
            RepositoryItemComboBox1.Items.Clear()
            ' The leading empty entry lets a column stay unmapped; Importa ignores columns whose
            ' field name is empty.
            RepositoryItemComboBox1.Items.Add("")
            Dim NoEscludere As Boolean = False
            For Each drw As DataRow In DT.Rows
                NoEscludere = True
                ' Image, colour, separator, button, file and signature fields are kept out of the
                ' picker, so no column can be mapped to them.
                If drw.Item("fieldtype") = CDati.TipoCampo.Immagine Then NoEscludere = False
                If drw.Item("fieldtype") = CDati.TipoCampo.Colore Then NoEscludere = False
                If drw.Item("fieldtype") = CDati.TipoCampo.Separatore Then NoEscludere = False
                If drw.Item("fieldtype") = CDati.TipoCampo.Pulsante Then NoEscludere = False
                If drw.Item("fieldtype") = CDati.TipoCampo.File Then NoEscludere = False
                If drw.Item("fieldtype") = CDati.TipoCampo.Firma Then NoEscludere = False
                If NoEscludere Then RepositoryItemComboBox1.Items.Add(drw.Item("fieldname"))
            Next

            Try
                ' If the workbook fails to open, the method returns before the grid is rebuilt, so
                ' the previous grid content stays bound.
                SpreadsheetControl1.LoadDocument(NomeFile)
            Catch ex As Exception
                errore.CodiceErrore = "E287"
                errore.MessaggioErrore = ex.Message
                Return False
            End Try

            BarButtonItem3.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            BarButtonItem2.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

            'Svuoto la tabella griglia
            VGridControl2.BeginUpdate()
            ' Removes only the rows added by an earlier call; clearing the list afterwards keeps
            ' it in step with the grid.
            For Each r As DevExpress.XtraVerticalGrid.Rows.EditorRow In RigheEditor
                VGridControl2.Rows.Remove(r)
            Next
            RigheEditor.Clear()
            VGridControl2.EndUpdate()

            'Carico le prime 1000 righe del foglio attivo
            Dim worksheet As DevExpress.Spreadsheet.Worksheet = SpreadsheetControl1.ActiveWorksheet
            ' The data range sizes the preview through its RowCount and ColumnCount, while cells
            ' are read by index starting from column 0 and row 0.
            Dim F As DevExpress.Spreadsheet.Range = worksheet.GetDataRange()

            'Aggiungo gli editor di riga
            Dim TabellaDatiGriglia As New DataTable()
            Dim column As DataColumn

            column = New DataColumn()
            column.ColumnName = "nomecampo"
            column.DataType = System.Type.GetType("System.String")
            TabellaDatiGriglia.Columns.Add(column)

            column = New DataColumn()
            column.ColumnName = "chiave"
            column.DataType = System.Type.GetType("System.Boolean")
            TabellaDatiGriglia.Columns.Add(column)

            ' Caps the preview at 1000 worksheet rows. Importa still reads every row of the data
            ' range, not only the previewed ones.
            Dim ColoneCaricate As Integer = 1000
            If F.RowCount < ColoneCaricate Then ColoneCaricate = F.RowCount
            ' Each column An is shown as a read-only editor row captioned n, the one-based
            ' worksheet row number that the exclude button reads back.
            For indice As Integer = 1 To ColoneCaricate
                column = New DataColumn()
                column.ColumnName = "A" & indice.ToString
                column.DataType = System.Type.GetType("System.String")
                TabellaDatiGriglia.Columns.Add(column)
                Dim riga As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                riga.Properties.FieldName = column.ColumnName
                riga.Properties.ReadOnly = True
                riga.Properties.Caption = indice.ToString
                riga.Height = 25
                VGridControl2.Rows.Add(riga)
                RigheEditor.Add(riga)
            Next

            ' Every row fits when the sheet has at most 1000 rows, because ColoneCaricate then
            ' equals RowCount. Example: 2500 rows give ColoneCaricate 1000, so the else branch
            ' fills A1..A999 and puts the marker ==TRUNC== in A1000 to show that the preview is
            ' cut.
            If ColoneCaricate = 1 Or ColoneCaricate = F.RowCount Then
                For Righe As Integer = 1 To F.ColumnCount
                    Dim Riga As DataRow = TabellaDatiGriglia.NewRow
                    Riga("nomecampo") = ""
                    Riga("chiave") = False
                    For indice As Integer = 1 To ColoneCaricate
                        ' GetCellValue takes the column index first and the row index second, so
                        ' Righe walks worksheet columns and indice walks worksheet rows.
                        Dim dato As Object = worksheet.GetCellValue(Righe - 1, indice - 1)
                        Riga("A" & indice.ToString) = dato
                    Next
                    TabellaDatiGriglia.Rows.Add(Riga)
                Next
            Else
                For Righe As Integer = 1 To F.ColumnCount
                    Dim Riga As DataRow = TabellaDatiGriglia.NewRow
                    Riga("nomecampo") = ""
                    Riga("chiave") = False
                    For indice As Integer = 1 To ColoneCaricate - 1
                        Dim dato As Object = worksheet.GetCellValue(Righe - 1, indice - 1)
                        Riga("A" & indice.ToString) = dato
                    Next
                    Riga("A" & ColoneCaricate.ToString) = "==TRUNC=="
                    TabellaDatiGriglia.Rows.Add(Riga)
                Next
            End If

            VGridControl2.DataSource = TabellaDatiGriglia
            ' The old exclusions referred to the previous file's row numbers, so they are dropped
            ' once the new grid is bound.
            IndiciEslusi.Clear()

            VGridControl2.Visible = True
            BarButtonItem5.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

            PercorsoFile = NomeFile
        Catch ex As Exception
            errore.CodiceErrore = "E288"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Asks for a file, then for a target table through a single-selection picker, and loads the
    ''' file with CaricaFile. A newly chosen file detaches any open template: GGUIDTemplate is
    ''' cleared and the delete and rename buttons are hidden, so the next save creates a new
    ''' template.
    ''' </summary>
    Private Sub BarButtonItem1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem1.ItemClick
        Dim fileDlg As OpenFileDialog = New OpenFileDialog

        'Imposta i filtri sui tipi di file accettati dall'open file dialog
        fileDlg.Filter = MMain.NT.TR("IMPORTDATAFILELOAD")
        fileDlg.Title = MMain.NT.TR("SELECTFILETOIMPORT")
        fileDlg.CheckPathExists = True

        Dim Risultato As DialogResult = fileDlg.ShowDialog()
        If fileDlg.FileName = "" Or Risultato <> DialogResult.OK Then Exit Sub

        Dim FS As New FSceltaSuTabella
        FS.Text = MMain.NT.TR("SELECTTABLE")
        ' Adds the tablename column to the picker grid. A Nothing result means the column could
        ' not be added, and the error text is in MMain.Errore.
        If IsNothing(MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, FS.CTabella1.VistaGriglia, FS.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tablename", MMain.NT.TR("TABLE"), 0), True, MMain.Errore, False)) Then
            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            Exit Sub
        End If
        FS.SelezioneSingola = True
        ' Lists tables with eli=0 whose name does not start with so_; the brackets make the
        ' underscore literal in the LIKE pattern.
        FS.CTabella1.TabellaDati = MMain.NT.Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0 AND tablename NOT LIKE 'so[_]%' ORDER BY tablename")
        FS.ShowDialog()
        ' When ChiusoConX is true the picker was dismissed, and nothing changes.
        If Not FS.ChiusoConX Then
            NomeTabella = FS.RigaSelezionata("tablename")
            If Not CaricaFile(fileDlg.FileName, NomeTabella, MMain.Errore) Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            End If

            GGUIDTemplate = ""
            BarButtonItem6.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            BarButtonItem7.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        End If
    End Sub

    ''' <summary>
    ''' Excludes the focused worksheet row from the import by recording its caption number and
    ''' hiding its editor row. Rows whose field name does not start with A are ignored. Only
    ''' previewed rows, at most the first 1000, can be excluded.
    ''' </summary>
    Private Sub BarButtonItem3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem3.ItemClick
        Dim riga As DevExpress.XtraVerticalGrid.Rows.BaseRow = VGridControl2.FocusedRow
        If IsNothing(riga) Then Exit Sub
        If TypeOf riga Is DevExpress.XtraVerticalGrid.Rows.EditorRow Then
            Dim R As DevExpress.XtraVerticalGrid.Rows.EditorRow = riga
            If Mid(R.Properties.FieldName, 1, 1) <> "A" Then Exit Sub
            ' The caption holds the one-based row number set in CaricaFile. Excluding the marker
            ' row A1000 of a truncated preview therefore excludes worksheet row 1000.
            IndiciEslusi.Add(CInt(R.Properties.Caption))
            R.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Writes every non-excluded row of the active worksheet into NomeTabella, one record per row,
    ''' and matches existing records through the key columns when some are marked. It returns False
    ''' when the user declines, with E289 when no column is mapped, when a statement fails, or with
    ''' E290 on an exception.
    ''' </summary>
    Public Function Importa(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()

        Try
            'Chiudo Editor e fisso modifiche
            VGridControl2.CloseEditor()
            VGridControl2.PostEditor()


            ' Answering No returns False without assigning an error code, which the import button
            ' handler treats as a plain cancel.
            Dim R As FMessaggio.TipoMessaggio = MMain.NT.CBOX(MMain.NT.TR("INITIATEIMPORT"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda)
            If R = FMessaggio.TipoMessaggio.No Then Return False

            Dim worksheet As DevExpress.Spreadsheet.Worksheet = SpreadsheetControl1.ActiveWorksheet
            Dim F As DevExpress.Spreadsheet.Range = worksheet.GetDataRange()

            Dim Tabella As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, NomeTabella)

            ' Keys are one-based positions of DataTable rows, which equal one-based worksheet
            ' column numbers; values are the target fields. Names missing from Tabella.Campi are
            ' skipped without notice. The key dictionary is a subset of the mapped one, so key
            ' fields are written by the UPDATE as well.
            Dim CampiConIndici As New Dictionary(Of Integer, CDati.CCampo)
            Dim CampiConIndiciChiave As New Dictionary(Of Integer, CDati.CCampo)

            Dim TD As DataTable = VGridControl2.DataSource
            Dim indice As Integer = 1
            For Each Rg As DataRow In TD.Rows
                Dim ChiaveCampo As String = Rg("nomecampo")
                If ChiaveCampo <> "" And Tabella.Campi.ContainsKey(ChiaveCampo) Then
                    CampiConIndici.Add(indice, Tabella.Campi(ChiaveCampo))
                    If Rg("chiave") Then
                        CampiConIndiciChiave.Add(indice, Tabella.Campi(ChiaveCampo))
                    End If
                End If
                indice += 1
            Next

            If CampiConIndici.Count = 0 Then
                errore.CodiceErrore = "E289"
                errore.MessaggioErrore = MMain.NT.TR("SELECTONEFIELDTOIMPORT")
                Return False
            End If

            Dim CodiceSingolo As String = ""
            Dim SqlInsert As String = ""
            Dim SqlUpdate As String = ""
            Dim SqlRichiestaChiave As String = ""
            Dim Compilato As Boolean = False
            Dim NoInsert As Boolean = False
            Dim ChiaveTrovata As Boolean = False

            ' The keys are copied once, so the per-row loops go through them in the order the
            ' columns were added, which is by ascending column number.
            Dim ListaCampiConIndici As New List(Of Integer)(CampiConIndici.Keys)
            Dim ListaCampiConIndiciChiave As New List(Of Integer)(CampiConIndiciChiave.Keys)

            'Controllo l'indice dell'ultima riga
            Dim ULTIMO_INDICE As Integer = CInt(MMain.DB.RecuperaIND(NomeTabella, MMain.NT.Sistema))

            Dim CVisualizzaProgresso As Integer = 0
            ' Progress is shown on a navigation button of the main form, and the nav pane is
            ' turned dark orange while the rows are processed.
            MMain.FM.NavButton2.Caption = MMain.NT.TR("LOADDATA") & " 0/" & F.RowCount
            MMain.FM.TileNavPane1.BeginUpdate()
            MMain.FM.TileNavPane1.Appearance.BackColor = System.Drawing.Color.DarkOrange
            MMain.FM.TileNavPane1.EndUpdate()
            MMain.FM.TileNavPane1.Refresh()
            ' IndiceRiga is a one-based worksheet row number, the same numbering stored in
            ' IndiciEslusi.
            For IndiceRiga As Integer = 1 To F.RowCount
                If IndiciEslusi.Contains(IndiceRiga) Then Continue For
                CVisualizzaProgresso += 1
                ' The caption is refreshed on every 21st processed row: the counter reaches 21,
                ' triggers the refresh and restarts from 0. The row number shown also counts
                ' excluded rows.
                If CVisualizzaProgresso > 20 Then
                    MMain.FM.TileNavPane1.BeginUpdate()
                    MMain.FM.NavButton2.Caption = MMain.NT.TR("LOADDATA") & " " & IndiceRiga.ToString & "/" & F.RowCount
                    MMain.FM.TileNavPane1.EndUpdate()
                    MMain.FM.TileNavPane1.Refresh()
                    CVisualizzaProgresso = 0
                End If
                ' Holds the field names already placed in this row's UPDATE. When two columns map
                ' to the same field, only the first is used, even when its cell gives no value.
                Dim ListaCampiChiave As New List(Of String)

                'Comincia update
                SqlUpdate = "UPDATE " & NomeTabella & " set tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                Compilato = False
                For Each IndiceCampo As Integer In ListaCampiConIndici
                    Dim NomeCampo As String = CampiConIndici(IndiceCampo).NomeCampo
                    If ListaCampiChiave.Contains(NomeCampo) Then Continue For
                    ' PreparaValore returns an empty string when a cell cannot become a literal of
                    ' the field's type, and such cells are left out of the SET list.
                    Dim Valore As String = PreparaValore(worksheet.GetCellValue(IndiceCampo - 1, IndiceRiga - 1), CampiConIndici(IndiceCampo))
                    If Valore <> "" Then
                        SqlUpdate &= "[" & NomeCampo & "]=" & Valore & ","
                        Compilato = True
                    End If
                    ListaCampiChiave.Add(NomeCampo)
                Next

                ' A row whose mapped cells all give no value writes nothing, neither insert nor
                ' update.
                If Compilato Then
                    ChiaveTrovata = False
                    'C'è sicuramente qualcosa aggiorno o ricerco (se passa devo solo updare)
                    If CampiConIndiciChiave.Count > 0 Then
                        SqlRichiestaChiave = "SELECT gguid FROM " & NomeTabella & " WHERE "
                        NoInsert = False
                        For Each IndiceChiave As Integer In ListaCampiConIndiciChiave
                            Dim Valore As String = PreparaValore(worksheet.GetCellValue(IndiceChiave - 1, IndiceRiga - 1), CampiConIndiciChiave(IndiceChiave))
                            If Valore <> "" Then
                                SqlRichiestaChiave &= "[" & CampiConIndiciChiave(IndiceChiave).NomeCampo & "]=" & Valore & " AND "
                                NoInsert = True
                            End If
                        Next
                        If NoInsert Then
                            ' Strips the trailing " AND ", five characters, left by the loop.
                            SqlRichiestaChiave = Mid(SqlRichiestaChiave, 1, Len(SqlRichiestaChiave) - 5)
                            Dim tb As DataTable = MMain.NT.Sistema.Tabella(SqlRichiestaChiave)
                            If tb.Rows.Count = 0 Then
                                CodiceSingolo = System.Guid.NewGuid.ToString
                            Else
                                ' When several records match, the first one returned is the one
                                ' updated.
                                CodiceSingolo = tb.Rows(0).Item("gguid")
                                ChiaveTrovata = True
                            End If
                        Else
                            CodiceSingolo = System.Guid.NewGuid.ToString
                        End If
                    Else
                        CodiceSingolo = System.Guid.NewGuid.ToString
                    End If

                    'Inserisco l'elemento se necessario
                    If Not ChiaveTrovata Then
                        SqlInsert = "INSERT INTO " & NomeTabella & "("
                        SqlInsert &= "gguid,"
                        SqlInsert &= "tid,"
                        SqlInsert &= "eli,"
                        SqlInsert &= "arc,"
                        SqlInsert &= "ut,"
                        SqlInsert &= "uta,"
                        SqlInsert &= "exp,"
                        SqlInsert &= "gguidp,"
                        SqlInsert &= "ind,"
                        SqlInsert &= "tap,"
                        SqlInsert &= "dsp,"
                        SqlInsert &= "dsc,"
                        SqlInsert &= "dsq1,"
                        SqlInsert &= "dsq2,"
                        SqlInsert &= "utc,"
                        SqlInsert &= "tidc,"
                        ' Drops the last comma of the column list before closing the parenthesis.
                        SqlInsert = Mid(SqlInsert, 1, Len(SqlInsert) - 1) & ")"
                        SqlInsert &= " VALUES('" & CodiceSingolo & "',"
                        'tid
                        SqlInsert &= MMain.NT.NTID & ","
                        'eli
                        SqlInsert &= "0,"
                        'arc
                        SqlInsert &= "0,"
                        'ut
                        SqlInsert &= "'" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                        'uta
                        SqlInsert &= "'',"
                        'exp
                        SqlInsert &= "'',"
                        'gguidp
                        SqlInsert &= "'',"
                        'ind
                        SqlInsert &= ULTIMO_INDICE & ","
                        ULTIMO_INDICE += 1
                        'tap
                        SqlInsert &= "'',"
                        'dsp
                        SqlInsert &= "'',"
                        'dsc
                        SqlInsert &= "'',"
                        'dsq1
                        SqlInsert &= "0,"
                        'dsq2
                        SqlInsert &= "0,"
                        'utc
                        SqlInsert &= "'" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                        'tidc
                        SqlInsert &= MMain.NT.NTID & ","

                        SqlInsert = Mid(SqlInsert, 1, Len(SqlInsert) - 1) & ")"

                        ' Stops at the first failed statement. Records written for earlier rows
                        ' stay as they are, since nothing is undone here.
                        If Not MMain.NT.Sistema.EseguiSQL(SqlInsert, errore, "300", False) Then Return False
                    End If

                    ' Trims the last comma of the SET list; Compilato guarantees that at least one
                    ' assignment was appended.
                    SqlUpdate = Mid(SqlUpdate, 1, Len(SqlUpdate) - 1)
                    SqlUpdate &= " WHERE gguid='" & CodiceSingolo & "'"

                    'Faccio l'update
                    If Not MMain.NT.Sistema.EseguiSQL(SqlUpdate, errore, "301", False) Then Return False
                End If 'Fine Compilato

            Next

        Catch ex As Exception
            errore.CodiceErrore = "E290"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Converts a cell to an SQL literal for the field's type, or returns an empty string when
    ''' there is no usable value, which both callers treat as skipping that cell.
    ''' </summary>
    Public Function PreparaValore(ByVal Valore As DevExpress.Spreadsheet.CellValue, ByVal Campo As CDati.CCampo) As String
        Select Case Campo.TipoCampo
            Case CDati.TipoCampo.Pulsante
                Return "'" & MMain.NT.CONVAP(Valore.ToString) & "'"
            ' Text-like types become quoted strings, with CONVAP applied to the cell text.
            Case CDati.TipoCampo.Nota, CDati.TipoCampo.Testo, CDati.TipoCampo.Immagine, CDati.TipoCampo.Separatore, CDati.TipoCampo.Elenco, CDati.TipoCampo.Email, CDati.TipoCampo.ContatoreGlobale, CDati.TipoCampo.SottoTabella, CDati.TipoCampo.StatoDocumento, CDati.TipoCampo.Albero, CDati.TipoCampo.PosizioneGeografica, CDati.TipoCampo.Link, CDati.TipoCampo.Telefono, CDati.TipoCampo.ElencoStati, CDati.TipoCampo.File, CDati.TipoCampo.RipartitoreValore, CDati.TipoCampo.Firma, CDati.TipoCampo.ElencoCheck, CDati.TipoCampo.ElencoUtenti
                Return "'" & MMain.NT.CONVAP(Valore.ToString) & "'"
            ' Numeric types accept only cells whose value is numeric. Any other cell falls through
            ' to the empty result and is skipped.
            Case CDati.TipoCampo.Valuta, CDati.TipoCampo.Percentuale, CDati.TipoCampo.NumeroInteroBIG, CDati.TipoCampo.NumeroIntero, CDati.TipoCampo.NumeroVirgola, CDati.TipoCampo.Colore
                If Valore.IsNumeric Then
                    Return MMain.NT.CONVI(CDbl(Valore.NumericValue.ToString))
                End If
            Case CDati.TipoCampo.Check
                If Valore.IsNumeric Then
                    ' For numeric cells, CInt of the value is passed to CONVBO. For boolean cells,
                    ' NumericValue is compared with zero.
                    Return MMain.NT.CONVBO(CInt(Valore.NumericValue))
                ElseIf Valore.IsBoolean Then
                    Return MMain.NT.CONVBO(Valore.NumericValue <> 0)
                End If
            Case CDati.TipoCampo.Data
                ' Only cells holding a date-time value are accepted; NDATASQL formats the value
                ' for the database type in use.
                If Valore.IsDateTime Then
                    Dim D As DateTime = Valore.DateTimeValue
                    Return MMain.NT.NDATASQL(D, MMain.NT.Sistema.TipoDB)
                End If
            ' An unhandled type shows a message box and skips the cell. This runs once per cell,
            ' so the box appears for each such cell processed.
            Case Else
                MMain.NT.CBOX("Tipo campo " & Campo.TipoCampo.ToString & " non gestito (PreparaValore)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                Return ""
        End Select

        Return ""
    End Function

    ''' <summary>
    ''' Runs Importa under a wait cursor. On failure it shows the error or returns to the normal
    ''' view; on success it refreshes any open view of the table through ForzaAggiornaAnagrafica and
    ''' shows a confirmation.
    ''' </summary>
    Private Sub BarButtonItem2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem2.ItemClick
        MMain.FM.Cursor = Cursors.WaitCursor
        If Not Importa(MMain.Errore) Then
            MMain.FM.Cursor = Cursors.Default
            ' Importa assigns a code only on real failures, so an "E000" code is taken as the user
            ' having declined the import.
            If MMain.Errore.CodiceErrore <> "E000" Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            Else
                MMain.FM.VisualizzaNormale()
            End If
        Else
            MMain.FM.Cursor = Cursors.Default
            'Forzo l'aggiornamento dell'anagrafica se tra quelle aperte
            If Not IsNothing(MMain.FM) Then
                If Not MMain.FM.ForzaAggiornaAnagrafica(NomeTabella, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If
            End If
            MMain.FM.VisualizzaConferma(MMain.NT.TR("IMPORTDATACONFIRM"))
        End If
    End Sub

    ''' <summary>
    ''' With no template loaded, asks for a name (the file name is the default), inserts a new
    ''' so_tempimport row and adopts its gguid. In every case it then updates that row with the
    ''' current mapping JSON and name, so the same button both creates and overwrites templates.
    ''' </summary>
    Private Sub BarButtonItem5_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem5.ItemClick
        'Salvataggio template
        Try
            'Chiudo Editor e fisso modifiche
            VGridControl2.CloseEditor()
            VGridControl2.PostEditor()

            Dim Sql As String = ""
            If GGUIDTemplate = "" Then
                Dim Percorso As CPocketSell.DatPercorsoFile = MMain.NT.SmontaPercorso(PercorsoFile)
                Dim NomeTemp As String = MMain.NT.CINPUT(MMain.NT.TR("TEMPLATEIMNAME"), Percorso.NomeFile, False)
                ' An empty name cancels the save before anything is written.
                If NomeTemp = "" Then Exit Sub

                Dim GGUIDTimport As String = System.Guid.NewGuid.ToString

                Sql = "INSERT INTO so_tempimport("
                Sql &= "gguid,"
                Sql &= "tid,"
                Sql &= "eli,"
                Sql &= "arc,"
                Sql &= "ut,"
                Sql &= "uta,"
                Sql &= "exp,"
                Sql &= "gguidp,"
                Sql &= "ind,"
                Sql &= "utc,"
                Sql &= "tidc,"
                Sql &= "tap,"
                Sql &= "dsp,"
                Sql &= "dsc,"
                Sql &= "dsq1,"
                Sql &= "dsq2,"
                Sql &= "timpdescription,"
                Sql &= "[param],"
                Sql = Mid(Sql, 1, Len(Sql) - 1) & ")"
                Sql &= " VALUES('" & GGUIDTimport & "',"
                'tid 
                Sql &= MMain.NT.NTID & ","
                'eli
                Sql &= "0,"
                'arc
                Sql &= "0,"
                'ut
                Sql &= "'" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                'uta
                Sql &= "'" & MMain.NT.Sistema.IDUtente & "',"
                'exp
                Sql &= "'',"
                'gguidp
                Sql &= "'',"
                'ind
                Sql &= MMain.DB.RecuperaIND("so_tempimport", MMain.NT.Sistema) & ","
                'utc
                Sql &= "'" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                'tidc
                Sql &= MMain.NT.NTID & ","
                'tap
                Sql &= "'',"
                'dsp
                Sql &= "'',"
                'dsc
                Sql &= "'',"
                'dsq1
                Sql &= "0,"
                'dsq2
                Sql &= "0,"
                'timpdescription
                Sql &= "'" & MMain.NT.CONVAP(NomeTemp) & "',"

                'param
                Sql &= "'" & MMain.NT.CONVAP(JsonConvert.SerializeObject(PreparaDizionarioTemplate)) & "',"

                Sql = Mid(Sql, 1, Len(Sql) - 1) & ")"

                If Not MMain.NT.Sistema.EseguiSQL(Sql, MMain.Errore, "302", False) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' From here on the form is tied to the new template, so later saves update that
                ' row.
                GGUIDTemplate = GGUIDTimport
                NomeTemplate = NomeTemp
            End If

            ' This also runs right after an insert, writing the same JSON again. It is the only
            ' place where a renamed template name reaches the database.
            Sql = "UPDATE so_tempimport SET tid=" & MMain.NT.NTID & ","
            Sql &= "ut='" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
            Sql &= "[param]='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(PreparaDizionarioTemplate)) & "',"
            Sql &= "timpdescription='" & MMain.NT.CONVAP(NomeTemplate) & "'"
            Sql &= " WHERE gguid='" & GGUIDTemplate & "'"

            If Not MMain.NT.Sistema.EseguiSQL(Sql, MMain.Errore, "303", False) Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                Exit Sub
            End If

            BarButtonItem6.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            BarButtonItem7.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Catch ex As Exception
            MMain.FM.VisualizzaErrore(ex.Message)
            Exit Sub
        End Try

        MMain.FM.VisualizzaConferma(MMain.NT.TR("TEMPIMPSAVESUCCES"))
    End Sub

    ''' <summary>
    ''' Builds the object stored as template JSON: PATH, TABLE, and NC, a list in worksheet column
    ''' order of entries with CA (field name) and CH (key flag through CONVBO). Example: three
    ''' columns mapped to nothing, a key field and a plain field give three NC entries, the first
    ''' with an empty CA.
    ''' </summary>
    Public Function PreparaDizionarioTemplate() As Dictionary(Of String, Object)
        'Chiudo Editor e fisso modifiche
        VGridControl2.CloseEditor()
        VGridControl2.PostEditor()

        Dim Dizionario As New Dictionary(Of String, Object)
        Dizionario.Add("PATH", PercorsoFile)
        Dizionario.Add("TABLE", NomeTabella)

        Dim ListaNomiColonne As New List(Of Dictionary(Of String, Object))

        Dim TD As DataTable = VGridControl2.DataSource
        For Each Rg As DataRow In TD.Rows
            Dim ChiaveCampo As String = Rg("nomecampo")
            Dim Dico As New Dictionary(Of String, Object)
            Dico.Add("CA", ChiaveCampo)
            Dico.Add("CH", MMain.NT.CONVBO(CBool(Rg("chiave"))))
            ListaNomiColonne.Add(Dico)
        Next

        Dizionario.Add("NC", ListaNomiColonne)
        Return Dizionario
    End Function

    ''' <summary>
    ''' Lets the user pick a template with eli=0, reloads its file through CaricaFile and reapplies
    ''' the mapping. It then ties the form to that template so that Save updates it.
    ''' </summary>
    Private Sub BarButtonItem4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem4.ItemClick
        'Apertura template
        Dim FS As New FSceltaSuTabella
        FS.Text = MMain.NT.TR("TEMPLATEIMPORT")
        If IsNothing(MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, FS.CTabella1.VistaGriglia, FS.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "timpdescription", MMain.NT.TR("TEMPLATEIMPORT"), 0), True, MMain.Errore, False)) Then
            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            Exit Sub
        End If
        FS.SelezioneSingola = True
        FS.CTabella1.TabellaDati = MMain.NT.Sistema.Tabella("SELECT * FROM so_tempimport WHERE eli=0 ORDER by timpdescription")
        FS.ShowDialog()
        If Not FS.ChiusoConX Then
            ' The JSON comes from the param column written from PreparaDizionarioTemplate.
            Dim Dizionario As JObject = JsonConvert.DeserializeObject(Of JObject)(CStr(FS.RigaSelezionata("param")))
            Try
                Dim Percorso As String = Dizionario.Item("PATH").ToString
                ' When the stored file no longer exists, a file dialog opens with the old file
                ' name prefilled. Cancelling leaves the Try without loading anything.
                If Not File.Exists(Percorso) Then
                    MMain.FM.VisualizzaErrore(MMain.NT.TR("FILENOEXIST"))

                    Dim fileDlg As OpenFileDialog = New OpenFileDialog

                    'Imposta i filtri sui tipi di file accettati dall'open file dialog
                    fileDlg.Filter = MMain.NT.TR("IMPORTDATAFILELOAD")
                    fileDlg.Title = MMain.NT.TR("SELECTFILETOIMPORT")
                    fileDlg.CheckPathExists = True

                    Dim Percorso2 As CPocketSell.DatPercorsoFile = MMain.NT.SmontaPercorso(Percorso)
                    fileDlg.FileName = Percorso2.NomeFile

                    Dim Risultato As DialogResult = fileDlg.ShowDialog()
                    If fileDlg.FileName = "" Or Risultato <> DialogResult.OK Then Exit Try
                    Percorso = fileDlg.FileName
                End If

                Dim NomeTabella As String = Dizionario.Item("TABLE").ToString
                If Not CaricaFile(Percorso, NomeTabella, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Try
                End If

                ' Mappings are applied by position: entry i goes to the DataTable row of worksheet
                ' column i+1. Example: a template with 5 entries applied to a sheet with 3 columns
                ' fills rows 0 to 2 and then stops. Columns beyond the template's entries stay
                ' unmapped.
                Dim ColonneDefinite As JArray = Dizionario.Item("NC")
                VGridControl2.BeginDataUpdate()
                Dim TD As DataTable = VGridControl2.DataSource
                Dim cont As Integer = 0
                For Each val As JObject In ColonneDefinite
                    TD.Rows(cont)("nomecampo") = val("CA").ToString
                    ' CH is read back as an integer and turned into the key flag through CONVBO,
                    ' mirroring how it was saved.
                    TD.Rows(cont)("chiave") = MMain.NT.CONVBO(CInt(val("CH")))
                    cont += 1
                    If cont >= TD.Rows.Count Then Exit For
                Next
                VGridControl2.EndDataUpdate()

                ' Stores the path actually loaded, possibly a replacement picked above, so the
                ' next save records it. The local NomeTabella hides the field, hence Me.
                PercorsoFile = Percorso
                Me.NomeTabella = NomeTabella
                GGUIDTemplate = FS.RigaSelezionata("gguid")
                NomeTemplate = FS.RigaSelezionata("timpdescription")

                BarButtonItem6.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                BarButtonItem7.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            Catch ex As Exception
                MMain.FM.VisualizzaErrore(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only changes the name in memory; it is written at the next Save, whose UPDATE sets
    ''' timpdescription. An empty answer keeps the old name.
    ''' </summary>
    Private Sub BarButtonItem7_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem7.ItemClick
        'Rinomina Template
        Dim NomeTemp As String = MMain.NT.CINPUT(MMain.NT.TR("TEMPLATEIMNAME"), NomeTemplate, False)
        If NomeTemp <> "" Then
            NomeTemplate = NomeTemp
        End If
    End Sub

    ''' <summary>
    ''' Any answer other than No goes ahead. On success the form is detached from the template but
    ''' keeps the grid mapping, so a later Save asks for a name and creates a new template.
    ''' </summary>
    Private Sub BarButtonItem6_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem6.ItemClick
        'Elimina template
        Dim R As FMessaggio.TipoMessaggio = MMain.NT.CBOX(MMain.NT.TR("DELETETEMPIM"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda)
        If R <> FMessaggio.TipoMessaggio.No Then
            If Not MMain.DB.EliminaDefinitivamenteLight(MMain.NT.Sistema, "so_tempimport", GGUIDTemplate, MMain.Errore) Then
                MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                Exit Sub
            Else
                GGUIDTemplate = ""
                BarButtonItem6.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                BarButtonItem7.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                MMain.FM.VisualizzaConferma(MMain.NT.TR("CONFDELTETEMPIN"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the help destination registered under the key "import".
    ''' </summary>
    Private Sub BarButtonItem8_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem8.ItemClick
        If Not MMain.NT.LinkRedirect("import", MMain.Errore) Then
            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
        End If
    End Sub

    ''' <summary>
    ''' Opens the destination registered under the key "import_v".
    ''' </summary>
    Private Sub BarButtonItem9_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem9.ItemClick
        If Not MMain.NT.LinkRedirect("import_v", MMain.Errore) Then
            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
        End If
    End Sub
End Class
