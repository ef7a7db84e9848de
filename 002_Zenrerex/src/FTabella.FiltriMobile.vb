' Three click handlers each fill an `FSceltaSuTabella` or `FDocumentiSospeso` dialog and show it
' modally. The first two dialogs get a `DataTable` built here. After the dialog closes, each
' handler rebuilds one of the form's collections from the edited rows: `FiltriMobile`,
' `DocumentiInSospeso` or `TabelleAggiuntive`. Each collection is cleared only when the dialog
' reports a confirmed close, so a cancelled dialog leaves it untouched. The first and third
' handlers read `so_fields` and `so_tables` to list the candidates and pre-select the entries
' already stored. In the first handler, the sort choice travels as translated combo text and is
' mapped back to an optional numeric `asc` key.
Imports Newtonsoft.Json.Linq

Partial Class FTabella
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Lists every field of the table named in `_RigaTabella`, with current `FiltriMobile` entries
    ''' first and ticked, and lets the user choose selection, search and sorting for each.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit2_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit2.Click
        Dim F As New FSceltaSuTabella

        F.Text = NT.TR("SELECTFIELDSORDSEARCHM")
        F.Width = 500


        F.CTabella1.VisualizzaBottone(CTabella.TipoBottone.Aggiungi) = False
        F.CTabella1.VisualizzaBottone(CTabella.TipoBottone.Elimina) = False
        F.CTabella1.VisualizzaBottoniSettaggi = True
        F.CTabella1.VisualizzaBottoneTabella = False
        F.CTabella1.VisualizzaBottoneGuida = True
        F.LinkGuida = "morder"

        ' The `asc` column holds the translated combo text, not a number, so it is converted on
        ' load and again on save.
        Dim T As New DataTable
        Dim C As New DataColumn
        C.ColumnName = "nomecampo"
        C.DataType = System.Type.GetType("System.String")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "etichetta"
        C.DataType = System.Type.GetType("System.String")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "ind"
        C.DataType = System.Type.GetType("System.Int32")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "asc"
        C.DataType = System.Type.GetType("System.String")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "sel"
        C.DataType = System.Type.GetType("System.Int32")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "src"
        C.DataType = System.Type.GetType("System.Int32")
        T.Columns.Add(C)
        ' The rows below assign `NN` and `CC`, which are not declared here, so this call must
        ' provide them.
        DB.CreaColonneBase(T)

        F.CTabella1.VistaGriglia.Columns.Clear()
        Dim col As DevExpress.XtraGrid.Columns.GridColumn
        col = DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "sel", NT.TR("SEL."), 60, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, Errore, False)
        col.OptionsColumn.FixedWidth = True
        col = DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "etichetta", NT.TR("FIELD"), 150, NT.ColoreTestoColonna, NT.ColoreDisattivatoCampo), False, Errore, False)
        col = DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "src", NT.TR("SEARCH"), 60, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, Errore, False)
        col.OptionsColumn.FixedWidth = True

        ' This column is built by hand rather than through `AggiungiColonnaGriglia` so that it can
        ' carry a combo box editor.
        col = New DevExpress.XtraGrid.Columns.GridColumn
        col.FieldName = "asc"
        col.Caption = NT.TR("SORTING")
        ' The column count at this point (three) puts the sorting column last.
        col.VisibleIndex = F.CTabella1.VistaGriglia.Columns.Count
        col.OptionsColumn.FixedWidth = True
        col.Width = 100

        col.AppearanceHeader.Options.UseTextOptions = True
        col.AppearanceHeader.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        col.AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap

        Dim comboSort As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        ' With text editing disabled, the cell can hold only one of the three translated strings,
        ' which the save loop compares against.
        comboSort.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        comboSort.Items.Add(NT.TR("NO"))
        comboSort.Items.Add(NT.TR("ASCENDING"))
        comboSort.Items.Add(NT.TR("DESCENDING"))
        col.ColumnEdit = comboSort

        F.CTabella1.VistaGriglia.Columns.Add(col)

        Dim colonneElaborate As New List(Of String)()
        Dim indice As Integer = 0

        ' Quotes in the table name are doubled before being embedded in the SQL literal, so `ab'c`
        ' becomes `ab''c`.
        Dim T3 As DataTable = NT.Sistema.Tabella("SELECT * FROM so_fields WHERE tablename = '" & Replace(_RigaTabella("tablename").ToString(), "'", "''") & "' ORDER BY fieldname")
        Dim trovato As Boolean = False
        Dim etichetta As String = ""
        ' A filter whose field is not found in `so_fields` produces no row, so it disappears from
        ' `FiltriMobile` once the dialog is confirmed.
        For Each filtromobile As JObject In FiltriMobile
            trovato = False
            etichetta = ""
            ' This is a linear scan per filter, and the label comes from the first matching field.
            For Each t3row As DataRow In T3.Rows
                If t3row("fieldname") = filtromobile("field") Then
                    etichetta = CStr(t3row("fieldlabel"))
                    trovato = True
                    Exit For
                End If
            Next
            If trovato Then
                Dim r As DataRow
                r = T.NewRow

                r("nomecampo") = filtromobile("field")
                r("etichetta") = etichetta
                ' `ind` counts from 0 in filter order and keeps counting through the second loop,
                ' so existing filters sit ahead of the other fields.
                r("ind") = indice
                indice += 1
                r("sel") = 1
                r("src") = filtromobile("src")

                ' A missing `asc` key means no sorting; 0 means descending and any other integer
                ' ascending, so `{"asc":1}` shows "ASCENDING".
                If filtromobile.TryGetValue("asc", Nothing) Then
                    If CInt(filtromobile("asc")) = 0 Then
                        r("asc") = NT.TR("DESCENDING")
                    Else
                        r("asc") = NT.TR("ASCENDING")
                    End If
                Else
                    r("asc") = NT.TR("NO")
                End If

                r("NN") = False
                r("CC") = 0

                T.Rows.Add(r)
                colonneElaborate.Add(CStr(r("nomecampo")))
            End If
        Next

        ' Every field not already listed is appended unticked, without search or sorting, in
        ' `fieldname` order taken from the query.
        For Each t3row As DataRow In T3.Rows
            If colonneElaborate.Contains(t3row("fieldname")) = False Then
                Dim r As DataRow
                r = T.NewRow

                r("nomecampo") = t3row("fieldname")
                r("etichetta") = t3row("fieldlabel")
                r("ind") = indice
                indice += 1
                r("sel") = 0
                r("src") = 0
                r("asc") = NT.TR("NO")
                r("NN") = False
                r("CC") = 0

                T.Rows.Add(r)
            End If
        Next

        F.CTabella1.TabellaDati = T

        F.ShowDialog()
        If F.ChiusoConX = False Then
            ' The list is cleared only here; closing with X keeps the previous filters.
            FiltriMobile.Clear()

            ' The rows are read from the grid's data source after editing, in that table's row
            ' order.
            Dim returnT As DataTable = F.CTabella1.Griglia.DataSource

            For Each R2 As DataRow In returnT.Rows
                ' Rows deleted in the dialog stay in the table with the `Deleted` state and must
                ' be skipped before their values are read.
                If R2.RowState <> DataRowState.Deleted Then
                    If R2("sel") = 1 Then
                        Dim fmnew As JObject = New JObject()
                        fmnew.Add("field", CStr(R2("nomecampo")))
                        ' Choosing "NO" omits the `asc` key entirely, which is the case read back
                        ' as no sorting above.
                        If R2("asc") <> NT.TR("NO") Then
                            If R2("asc") = NT.TR("DESCENDING") Then
                                fmnew.Add("asc", 0)
                            ElseIf R2("asc") = NT.TR("ASCENDING") Then
                                fmnew.Add("asc", 1)
                            End If
                        End If
                        ' Unlike `asc`, `src` is written for every selected field, as 0 or 1.
                        fmnew.Add("src", CInt(R2("src")))
                        FiltriMobile.Add(fmnew)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Passes the current `DocumentiInSospeso` to the suspended-documents dialog and rebuilds the
    ''' list from its rows when it reports a confirmed close.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit7_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit7.Click
        Dim F As New FDocumentiSospeso

        F.Text = NT.TR("PARAMFORSUSPENDDOCFORTAB") & " " & Riga("tablename")
        F.NomeTabellaPadre = Me.Text
        F.DocumentiInSospeso = DocumentiInSospeso

        F.ShowDialog()

        ' When `StatiDocumentiInSospeso` is False, the list is left as it was.
        If F.StatiDocumentiInSospeso Then
            DocumentiInSospeso.Clear()

            For Each r As DataRow In F.CTabella1.TabellaDati.Rows
                If r.RowState <> DataRowState.Deleted Then
                    Dim nuovoDoc As New Dictionary(Of String, Object)

                    ' Every text setting is stored lower-cased under a short key, so later
                    ' comparisons against these values see lower case only.
                    nuovoDoc.Add("CPCOL", LCase(r("campocollegamento")))
                    nuovoDoc.Add("TAAR", LCase(r("sottotabellaraccolta")))
                    nuovoDoc.Add("TQTAR", LCase(r("campoqtasottotabellaraccolta")))
                    nuovoDoc.Add("TACONF", LCase(r("tabellacampocollegamento")))
                    nuovoDoc.Add("CPCONF", LCase(r("campocollegamentoarrivo")))
                    nuovoDoc.Add("TARE", LCase(r("tabellarecuperorighe")))
                    nuovoDoc.Add("TQTRE", LCase(r("campoqtarecupero")))
                    nuovoDoc.Add("SQL", LCase(r("filtrosql")))
                    nuovoDoc.Add("CDESC", LCase(r("campoaccorpamento")))
                    nuovoDoc.Add("TARC", LCase(r("tabellaarchivi")))
                    nuovoDoc.Add("ARC", LCase(r("archivio")))

                    ' The two pairing columns hold JSON array text, which is parsed into lists and
                    ' not lower-cased.
                    nuovoDoc.Add("ABBI", Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(r("abbinamenti")))
                    nuovoDoc.Add("ABBIA", Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(r("abbinamentiaccorpamento")))

                    DocumentiInSospeso.Add(nuovoDoc)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lists user tables other than the current one, ticks those in `TabelleAggiuntive`, and
    ''' replaces that list with the ticked names on confirmation.
    ''' </summary>
    Private Sub RepositoryItemHyperLinkEdit1_Click(sender As Object, e As EventArgs) Handles RepositoryItemHyperLinkEdit1.Click
        Dim F As New FSceltaSuTabella
        F.Text = NT.TR("ACDITIONALTABLEFORTAB") & " " & Me.Text

        ' All grid buttons and settings are hidden, so the user can only tick rows in this dialog.
        F.CTabella1.VisualizzaBottoni = False
        F.CTabella1.VisualizzaBottoniSettaggi = False
        F.SimpleButton1.Visible = True
        F.LinkGuida = "atable"

        Dim T As New DataTable
        Dim C As New DataColumn
        C.ColumnName = "tablename"
        C.DataType = System.Type.GetType("System.String")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "etichetta"
        C.DataType = System.Type.GetType("System.String")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "sel"
        C.DataType = System.Type.GetType("System.Int32")
        T.Columns.Add(C)
        C = New DataColumn
        C.ColumnName = "ind"
        C.DataType = System.Type.GetType("System.Int32")
        T.Columns.Add(C)
        DB.CreaColonneBase(T)


        F.CTabella1.VistaGriglia.Columns.Clear()
        Dim col As DevExpress.XtraGrid.Columns.GridColumn
        col = DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "sel", NT.TR("SEL."), 60, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, Errore, False)
        col.OptionsColumn.FixedWidth = True
        col = DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tablename", NT.TR("TABLE"), 150, NT.ColoreTestoColonna, NT.ColoreDisattivatoCampo), False, Errore, False)

        Dim T2 As New DataTable
        ' In T-SQL `LIKE`, `[_]` matches a literal underscore, so only names starting with `so_`
        ' are excluded. Rows with `eli` set are left out, and the order follows `ind`.
        T2 = NT.Sistema.Tabella("SELECT * FROM so_tables WHERE tablename NOT LIKE 'so[_]%' AND eli=0  ORDER BY ind")
        Dim R As DataRow
        ' Numbering starts at 1 here, unlike the first handler.
        Dim indice As Integer = 1
        For Each r2 As DataRow In T2.Rows
            If r2.RowState <> DataRowState.Deleted Then
                ' The current table is skipped so that it cannot be chosen as its own additional
                ' table.
                If r2("tablename") <> _RigaTabella("tablename") Then
                    R = T.NewRow
                    R("ind") = indice
                    indice += 1
                    R("tablename") = r2("tablename")
                    R("etichetta") = r2("tablelabel")
                    R("NN") = False
                    R("CC") = 0
                    R("sel") = 0
                    ' Stored entries are compared as strings, and an unknown stored name simply
                    ' ticks nothing.
                    For Each tabella As JValue In TabelleAggiuntive
                        If r2("tablename") = tabella.ToString Then
                            R("sel") = 1
                            Exit For
                        End If
                    Next
                    T.Rows.Add(R)
                End If
            End If
        Next

        F.CTabella1.TabellaDati = T

        F.ShowDialog()
        If F.ChiusoConX = False Then
            ' Clearing happens only after a confirmed close, so the list then contains exactly the
            ' ticked tables in row order.
            TabelleAggiuntive.Clear()

            Dim returnT As DataTable = F.CTabella1.Griglia.DataSource

            For Each R2 As DataRow In returnT.Rows
                If R2.RowState <> DataRowState.Deleted Then
                    If R2("sel") = 1 Then
                        TabelleAggiuntive.Add(CStr(R2("tablename")))
                    End If
                End If
            Next
        End If
    End Sub
End Class
