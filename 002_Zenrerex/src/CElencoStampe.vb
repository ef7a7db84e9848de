Imports DevExpress.XtraEditors.Repository
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The prints (so_prints) that a card's STAMPA runs through CStampa: the list on the left (table, name,
''' the categories that see it), each print opened in a page of ContenitoreTAB. A print's layout is
''' kept in printwindows as CStampa reads it: the title, the page, the queries (stringhesql) and five
''' blocks of TX text (report start, page start, detail, page end, report end) whose text fields carry
''' the field to print. Salva writes the list and the open pages.
''' </summary>
Friend Class CElencoStampe
    Implements IOpzioni

    Public Sub New()
        InitializeComponent()
        Me.BackColor = NT.ColoreSfondo
        TableLayoutPanel1.BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
    End Sub

    Public ReadOnly Property MODATT As Boolean Implements IOpzioni.MODATT
        Get
            ' No list loaded means nothing changed; otherwise the grid's flag, any open page with
            ' unsaved edits, or any live row flagged NN counts.
            If IsNothing(CTabella1.TabellaDati) Then Return False
            If CTabella1.MODATT Then Return True
            For Each P As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                ' Each page holds one CPaginaStampa as its first control, as ApriStampa adds it.
                If CType(P.Controls(0), CPaginaStampa).Modificata Then Return True
            Next
            For Each R As DataRow In CTabella1.TabellaDati.Rows
                If R.RowState <> DataRowState.Deleted AndAlso R("NN") = True Then Return True
            Next
            Return False
        End Get
    End Property

    Public Function CaricaStampe(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' Columns are built only on the first call; tablename is read-only with the disabled
            ' colour, and the UPDATE in Salva never writes it.
            If CTabella1.VistaGriglia.Columns.Count = 0 Then
                CTabella1.VistaGriglia.OptionsCustomization.AllowFilter = False
                CTabella1.VistaGriglia.OptionsCustomization.AllowSort = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
                CTabella1.VisualizzaBottoniSettaggi = False
                CTabella1.VisualizzaBottoneTabella = False
                CTabella1.VisualizzaBottoneGuida = True
                If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tablename", NT.TR("TABLENAME"), 100, NT.ColoreTestoColonna, NT.ColoreDisattivatoCampo), False, errore, True)) Then Return False
                If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "printname", NT.TR("PRINTNAME"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, True)) Then Return False
                If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.CategorieUtenti, "tdisplayable", NT.TR("PERMVIEW"), 110, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, True)) Then Return False
                Dim Edita As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.LinkImpostazioni, "tedita", NT.TR("EDIT1"), 60, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, True)
                If IsNothing(Edita) Then Return False
                ' The click reads the focused row when it happens, not when the handler is added.
                AddHandler CType(Edita.ColumnEdit, RepositoryItemHyperLinkEdit).Click, Sub() ApriStampa(CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle))
            End If
            ' Open pages hold rows of the table being replaced, so they are dropped along with any
            ' edits Scrivi has not yet written.
            ContenitoreTAB.TabPages.Clear()
            Dim T As DataTable = NT.Sistema.Tabella("SELECT * FROM so_prints WHERE eli=0 ORDER BY tablename,printname")
            T.Columns.Add("tdisplayable", GetType(String))
            T.Columns.Add("tedita", GetType(String))
            For Each R As DataRow In T.Rows
                ' The bit mask becomes the list of category names shown.
                R("tdisplayable") = DB.GeneraStringaCategorieUtenti(NT.Sistema, R("displayable"))
                R("tedita") = NT.TR("EDIT1")
            Next
            CTabella1.TabellaDati = T
        Catch ex As Exception
            errore.CodiceErrore = "E192"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Sub CTabella1_DoppioClickRiga(Sender As CTabella, Riga As DataRow) Handles CTabella1.DoppioClickRiga
        ApriStampa(Riga)
    End Sub

    Private Function PaginaDi(Riga As DataRow) As DevExpress.XtraTab.XtraTabPage
        For Each P As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
            ' The Tag holds the row itself and is compared by reference, so each row has at most
            ' one page.
            If P.Tag Is Riga Then Return P
        Next
        Return Nothing
    End Function

    Private Sub ApriStampa(Riga As DataRow)
        If IsNothing(Riga) Then Exit Sub
        Dim P As DevExpress.XtraTab.XtraTabPage = PaginaDi(Riga)
        If IsNothing(P) Then
            ' A row opened again just has its page selected.
            P = ContenitoreTAB.TabPages.Add(Riga("printname").ToString)
            P.Tag = Riga
            P.Controls.Add(New CPaginaStampa(Riga) With {.Dock = DockStyle.Fill})
        End If
        ContenitoreTAB.SelectedTabPage = P
    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "AGGIUNGI"
                ' Users who are not super see no so_ or lo_ tables, the same rule as the tables
                ' editor.
                Dim Tabelle As List(Of String) = NT.Sistema.ListaTabelle.Where(Function(N) NT.SuperU OrElse Not (LCase(Mid(N, 1, 3)) = "so_" Or LCase(Mid(N, 1, 3)) = "lo_")).ToList
                Tabelle.Sort()
                Dim F As New FSceltaSuVGriglia
                F.Text = NT.TR("PRINTER")
                F.AggiungiRigaElenco(NT.TR("TABLE"), "TABELLA", Tabelle)
                F.AggiungiRiga(NT.TR("PRINTNAME"), "NOME", FSceltaSuVGriglia.TipoRiga.Testo, "")
                AddHandler F.ControllaValori, Sub(S As FSceltaSuVGriglia)
                                                  S.ValoriControllati = False
                                                  If Not Tabelle.Contains(If(S.Valore("TABELLA"), "").ToString) Then
                                                      FM.VisualizzaErrore(NT.TR("SELECTTABLE"))
                                                  ElseIf Trim(If(S.Valore("NOME"), "").ToString) = "" Then
                                                      FM.VisualizzaErrore(NT.TR("NAMENOTALLOWED"))
                                                  Else
                                                      S.ValoriControllati = True
                                                  End If
                                              End Sub
                F.ShowDialog()
                If F.ChiusoConX Then Exit Sub
                ' Nothing means no row was added, and nothing else is done.
                Dim Riga As DataRow = CTabella1.AggiungiRiga(False)
                If IsNothing(Riga) Then Exit Sub
                Riga("tablename") = F.Valore("TABELLA")
                Riga("printname") = Trim(F.Valore("NOME"))
                ' The layout starts as an empty model: A4 upright, the record's own query, five
                ' empty blocks.
                Riga("printwindows") = JsonConvert.SerializeObject(CPaginaStampa.NuovoModello(Riga("tablename"), Riga("printname")))
                Riga("printmobile") = ""
                Riga("printtype") = 0
                ' A new print is visible to every category.
                Riga("displayable") = DB.PermessoTotale
                Riga("tdisplayable") = DB.GeneraStringaCategorieUtenti(NT.Sistema, DB.PermessoTotale)
                Riga("tedita") = NT.TR("EDIT1")
                ApriStampa(Riga)
            Case "ELIMINA"
                ' Pages of the selected rows are closed before EliminaRighe takes the rows, which
                ' Salva then finds in RigheEliminate.
                For Each R As DataRow In CTabella1.RigheSelezionate
                    Dim P As DevExpress.XtraTab.XtraTabPage = PaginaDi(R)
                    If Not IsNothing(P) Then ContenitoreTAB.TabPages.Remove(P)
                Next
                CTabella1.EliminaRighe()
        End Select
    End Sub

    Private Sub CTabella1_PremutoGuida(sender As Object) Handles CTabella1.PremutoGuida
        If Not NT.LinkRedirect("print", Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    ''' <summary>Writes the open pages into their rows, then the new, changed and removed prints.</summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IOpzioni.Salva
        errore.Reset()
        Try
            ' Pages are written first, since Scrivi puts their layout into the rows and sets NN,
            ' which the loop below relies on.
            For Each P As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                CType(P.Controls(0), CPaginaStampa).Scrivi()
            Next
            CTabella1.VistaGriglia.CloseEditor()
            CTabella1.VistaGriglia.PostEditor()
            For Each R As DataRow In CTabella1.TabellaDati.Rows
                If R.RowState = DataRowState.Deleted OrElse R("NN") <> True Then Continue For
                ' Only a changed list of categories is turned into bits (MascheraCategorieUtenti).
                R("displayable") = DB.MascheraCategorieUtenti(NT.Sistema, R("tdisplayable").ToString, R("displayable"))
                ' A gguid of 6 characters or fewer marks a print not yet in so_prints, which is
                ' inserted under a new guid; a full 36-character guid string is updated instead.
                If Len(R("gguid")) <= 6 Then
                    Dim Nuovo As String = Guid.NewGuid.ToString
                    If Not COpzioni.InserisciRiga("so_prints", New Dictionary(Of String, Object) From {{"gguid", Nuovo}, {"tablename", R("tablename")}, {"printname", R("printname")},
                        {"printwindows", R("printwindows")}, {"printmobile", R("printmobile")}, {"printtype", R("printtype")}, {"displayable", R("displayable")}}, errore, "270") Then Return False
                    ' The row keeps the new guid so the next save updates it rather than inserting
                    ' it again.
                    R("gguid") = Nuovo
                Else
                    ' The update writes name, layout and categories with tid and ut set to NT.NTID
                    ' and the user's name; tablename, printmobile and printtype stay as inserted.
                    If Not COpzioni.EseguiSQL("UPDATE so_prints SET tid=@p0,ut=@p1,printname=@p2,printwindows=@p3,displayable=@p4 WHERE gguid=@p5",
                        {NT.NTID, NT.Sistema.NomeUtente, R("printname"), R("printwindows"), R("displayable"), R("gguid")}, errore, "271") Then Return False
                End If
                R("NN") = False
            Next
            For Each R As DataRow In CTabella1.RigheEliminate
                If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_prints", R("gguid"), errore) Then Return False
            Next
            ' The list is emptied once all deletions succeeded, so the next save does not repeat
            ' them.
            CTabella1.RigheEliminate.Clear()
            CTabella1.MODATT = False
        Catch ex As Exception
            errore.CodiceErrore = "E193"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function AggiornaCategorieUtenti(ByRef errore As CPocketSell.CErrore) As Boolean
        Return COpzioni.AggiornaCategorie(CTabella1, {"tdisplayable"}, {"displayable"}, errore)
    End Function

    ''' <summary>
    ''' A print's page: the title, the page turned or not, and the five blocks written as text, where
    ''' [[field]] is a field of the print's table and [[table.field]] one of its additional tables. As
    ''' CStampa prints the detail block once per row of a row query, the field menu offers there the
    ''' fields of the additional tables (their rows of the record), and in the other blocks the record's.
    ''' </summary>
    Friend Class CPaginaStampa
        Inherits UserControl

        ''' <summary>
        ''' Set by every edit handler of the page and cleared by Scrivi.
        ''' </summary>
        Public Modificata As Boolean = False
        Private ReadOnly Riga As DataRow
        ''' <summary>
        ''' The parsed printwindows, changed in place by Scrivi, so the keys the page does not show
        ''' (page size, margins, queries) keep their values.
        ''' </summary>
        Private ReadOnly Modello As JObject
        Private ReadOnly Titolo As New TextBox With {.Width = 300}
        Private ReadOnly Orizzontale As New CheckBox With {.AutoSize = True}
        Private ReadOnly Continuo As New CheckBox With {.AutoSize = True}
        Private ReadOnly Blocchi As New TabControl With {.Dock = DockStyle.Fill}
        ''' <summary>
        ''' Index-aligned with the tabs of Blocchi and with Modello's blocchi.
        ''' </summary>
        Private ReadOnly Testi As New List(Of TextBox)
        ''' <summary>
        ''' One item per table; its Tag is True for additional tables.
        ''' </summary>
        Private ReadOnly Campi As New ContextMenuStrip
        ''' <summary>
        ''' Group 1 is the optional table and group 2 the field: "[[orders.total]]" gives "orders"
        ''' and "total", "[[total]]" only "total"; names with characters outside \w are not markers
        ''' and stay plain text.
        ''' </summary>
        Private Shared ReadOnly Marcatore As New System.Text.RegularExpressions.Regex("\[\[(?:(\w+)\.)?(\w+)\]\]")

        ''' <summary>An empty print of a table: A4 upright, 10 mm margins, the record's own query.</summary>
        Public Shared Function NuovoModello(NomeTabella As String, NomePrint As String) As JObject
            ' One empty TX document, saved once, fills all five blocks.
            Dim Vuoto As Byte() = Nothing
            Using T As New TXTextControl.TextControl
                T.Save(Vuoto, TXTextControl.BinaryStreamType.XMLFormat)
            End Using
            ' Sizes and margins are in millimetres: 210 by 297 is A4 and each margin 10; query "0"
            ' is the record's own, and IdQuery adds one per other table.
            Dim M As New JObject From {{"titolo", NomePrint}, {"larghezzapagina", 210}, {"altezzapagina", 297}, {"marginesuperiore", 10}, {"margineinferiore", 10},
                {"marginesinistro", 10}, {"marginedestro", 10}, {"inorizzontale", False},
                {"stringhesql", New JArray(New JObject From {{"id", "0"}, {"tablename", NomeTabella}, {"stringasql", "SELECT * FROM " & NomeTabella & " WHERE gguid='[gguid]'"}, {"copy", 1}})}}
            Dim B As New JArray
            For i As Integer = 1 To 5
                B.Add(New JObject From {{"corpo", Convert.ToBase64String(Vuoto)}})
            Next
            M("blocchi") = B
            Return M
        End Function

        Public Sub New(Riga As DataRow)
            Me.Riga = Riga
            Modello = JsonConvert.DeserializeObject(Of JObject)(Riga("printwindows").ToString)
            ' When printwindows yields no object, a fresh model is used.
            If IsNothing(Modello) Then Modello = NuovoModello(Riga("tablename"), Riga("printname"))
            Titolo.Text = Modello("titolo").ToString
            Orizzontale.Text = NT.TR("LANDSCAPE")
            Orizzontale.Checked = CBool(Modello("inorizzontale"))
            Continuo.Text = NT.TR("CONTINUOUS")
            ' mcontinuo may be absent, as NuovoModello does not write it; then the box starts
            ' unchecked.
            Continuo.Checked = CBool(If(Modello("mcontinuo"), False))
            Dim Nomi As String() = {"REPORTSTART", "PAGESTART", "DETAIL", "PAGEEND", "REPORTEND"}
            For i As Integer = 0 To 4
                Dim TB As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Font("Courier New", 10)}
                TB.Text = InTesto(Modello("blocchi")(i)("corpo").ToString)
                ' The change handlers are added after the texts and boxes are filled, so loading a
                ' print does not mark it changed.
                AddHandler TB.TextChanged, Sub() Modificata = True
                Testi.Add(TB)
                Dim P As New TabPage(NT.TR(Nomi(i)))
                P.Controls.Add(TB)
                Blocchi.TabPages.Add(P)
            Next
            AddHandler Titolo.TextChanged, Sub() Modificata = True
            AddHandler Orizzontale.CheckedChanged, Sub() Modificata = True
            AddHandler Continuo.CheckedChanged, Sub() Modificata = True

            ' The fields offered: the table's own and those of its additional tables.
            Dim TabellaDB As CDati.CTabellaDB = DB.CreaCTabellaDB(NT.Sistema, Riga("tablename"))
            AggiungiCampi(TabellaDB, "")
            ' Each additional table's fields get its name and a dot as prefix, e.g. "orders."
            ' before "total".
            If TabellaDB.Parametri.ContainsKey("additionals_tables") Then
                For Each Aggiuntiva As JToken In CType(TabellaDB.Parametri("additionals_tables"), JArray)
                    AggiungiCampi(DB.CreaCTabellaDB(NT.Sistema, Aggiuntiva.ToString), Aggiuntiva.ToString & ".")
                Next
            End If
            Dim Inserisci As New Button With {.Text = NT.TR("INSERTFIELD"), .AutoSize = True}
            AddHandler Inserisci.Click, Sub()
                                            For Each Voce As ToolStripItem In Campi.Items
                                                ' On the DETAIL tab (index 2) only the additional
                                                ' tables' items are available, on the other tabs
                                                ' only the items of the print's own table.
                                                Voce.Available = CBool(Voce.Tag) = (Blocchi.SelectedIndex = 2)
                                            Next
                                            Campi.Show(Inserisci, New Point(0, Inserisci.Height))
                                        End Sub
            Dim Chiudi As New Button With {.Text = "X", .AutoSize = True}
            AddHandler Chiudi.Click, Sub()
                                         ' The page is written into its row before its tab page is
                                         ' removed from the tab control, its parent's parent.
                                         Scrivi()
                                         CType(Parent.Parent, DevExpress.XtraTab.XtraTabControl).TabPages.Remove(CType(Parent, DevExpress.XtraTab.XtraTabPage))
                                     End Sub
            Dim Barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
            Barra.Controls.AddRange({New Label With {.Text = NT.TR("TITLE"), .AutoSize = True, .Margin = New Padding(3, 7, 3, 3)}, Titolo, Orizzontale, Continuo, Inserisci, Chiudi})
            Controls.Add(Blocchi)
            Controls.Add(Barra)
        End Sub

        Private Sub AggiungiCampi(TabellaDB As CDati.CTabellaDB, Prefisso As String)
            Dim Voce As New ToolStripMenuItem(TabellaDB.NomeTabella) With {.Tag = Prefisso <> ""}
            For Each Nome As String In TabellaDB.Campi.Keys.OrderBy(Function(N) N)
                ' Computed per field, so each menu item's handler inserts its own marker.
                Dim Testo As String = "[[" & Prefisso & Nome & "]]"
                Voce.DropDownItems.Add(Nome, Nothing, Sub()
                                                         ' The marker replaces the selection, or goes at the
                                                         ' caret, in the block of the selected tab.
                                                         Dim TB As TextBox = Testi(Blocchi.SelectedIndex)
                                                         TB.SelectedText = Testo
                                                         TB.Focus()
                                                     End Sub)
            Next
            Campi.Items.Add(Voce)
        End Sub

        ''' <summary>A block's TX text as the page shows it: each text field becomes its [[marker]].</summary>
        Private Function InTesto(Corpo As String) As String
            Using T As New TXTextControl.TextControl
                T.Load(Convert.FromBase64String(Corpo), TXTextControl.BinaryStreamType.XMLFormat)
                Dim Testo As String = T.Text, Risultato As New System.Text.StringBuilder, Pos As Integer = 0
                ' Fields are taken in text order; the code treats Start as 1-based, hence the -1.
                For Each C As TXTextControl.TextField In T.TextFields.Cast(Of TXTextControl.TextField).OrderBy(Function(F) F.Start)
                    ' The plain text from Pos up to the field is copied; e.g. in "Total: X" with a
                    ' field at Start 8 of length 1, "Total: " is copied, then the marker, and Pos
                    ' becomes 8.
                    Risultato.Append(Testo, Pos, C.Start - 1 - Pos)
                    Dim A As JObject = JsonConvert.DeserializeObject(Of JObject)(C.Name)
                    ' The field's Name holds JSON; ID "0" means the record's own query, written
                    ' without a table prefix, any other ID with NT and a dot.
                    Risultato.Append("[[" & If(A("ID").ToString = "0", "", A("NT").ToString & ".") & A("NC").ToString & "]]")
                    Pos = C.Start - 1 + C.Length
                Next
                Risultato.Append(Testo.Substring(Pos))
                ' TX text uses LF and the page's text box CRLF; InCorpo turns them back.
                Return Risultato.ToString.Replace(vbLf, vbCrLf)
            End Using
        End Function

        ''' <summary>A block's text as TX text: the plain text first, then each marker's text field in
        ''' its place, from the last back (each query of another table is added to stringhesql).</summary>
        Private Function InCorpo(Testo As String, Query As JArray) As String
            ' Positions are counted on LF text, as TX text holds it.
            Testo = Testo.Replace(vbCrLf, vbLf)
            Dim Marcatori As New List(Of System.Text.RegularExpressions.Match), Posizioni As New List(Of Integer)
            Dim Semplice As New System.Text.StringBuilder, Pos As Integer = 0
            ' Markers are cut out of the text and their places in the plain text kept; e.g. "Hi
            ' [[name]]!" becomes "Hi !" with a field at 3.
            For Each M As System.Text.RegularExpressions.Match In Marcatore.Matches(Testo)
                Semplice.Append(Testo, Pos, M.Index - Pos)
                Posizioni.Add(Semplice.Length)
                Marcatori.Add(M)
                Pos = M.Index + M.Length
            Next
            Semplice.Append(Testo.Substring(Pos))
            Using T As New TXTextControl.TextControl
                T.Text = Semplice.ToString
                ' Fields go in from the last to the first, so inserting one does not shift the
                ' places of those still to come.
                For k As Integer = Marcatori.Count - 1 To 0 Step -1
                    Dim NomeCampo As String = Marcatori(k).Groups(2).Value
                    ' A marker without a table names a field of the print's own table.
                    Dim NomeTabella As String = If(Marcatori(k).Groups(1).Value = "", Riga("tablename").ToString, Marcatori(k).Groups(1).Value)
                    Dim Campo As CDati.CCampo = DB.CreaCCampo(NT.Sistema, NomeTabella, NomeCampo)
                    ' ID, NT and NC are the keys InTesto reads back; a field the database does not
                    ' know is typed as text.
                    Dim Attributi As New JObject From {{"ID", IdQuery(Query, NomeTabella)}, {"NC", NomeCampo}, {"NT", NomeTabella}, {"IR", -1},
                        {"TC", CInt(If(IsNothing(Campo), CDati.TipoCampo.Testo, Campo.TipoCampo))}, {"MS", ""}, {"QV", False}}
                    T.Selection.Start = Posizioni(k)
                    ' The field shows the field name in brackets as its text.
                    T.TextFields.Add(New TXTextControl.TextField("[" & NomeCampo & "]") With {.Name = Attributi.ToString(Formatting.None)})
                Next
                Dim Dati As Byte() = Nothing
                T.Save(Dati, TXTextControl.BinaryStreamType.XMLFormat)
                Return Convert.ToBase64String(Dati)
            End Using
        End Function

        ''' <summary>The query of a table; another table's rows are those of the printed record.</summary>
        Private Function IdQuery(Query As JArray, NomeTabella As String) As String
            For Each Q As JObject In Query
                ' Table names match case-insensitively, so an existing query is reused.
                If LCase(Q("tablename").ToString) = LCase(NomeTabella) Then Return Q("id").ToString
            Next
            ' A new query takes the count as id, e.g. "2" after two queries, and reads the
            ' record's rows of that table in ind order.
            Dim Id As String = Query.Count.ToString
            Query.Add(New JObject From {{"id", Id}, {"tablename", NomeTabella}, {"stringasql", "SELECT * FROM " & NomeTabella & " WHERE gguidp='[gguid]' ORDER BY ind"}, {"copy", 1}})
            Return Id
        End Function

        ''' <summary>Puts the page into the row's printwindows, when changed.</summary>
        Public Sub Scrivi()
            ' An untouched page leaves the row, and its NN flag, as they are.
            If Not Modificata Then Exit Sub
            Modello("titolo") = Titolo.Text
            Modello("inorizzontale") = Orizzontale.Checked
            Modello("mcontinuo") = Continuo.Checked
            ' The same array Modello holds, so queries IdQuery adds are saved with the layout.
            Dim Query As JArray = CType(Modello("stringhesql"), JArray)
            For i As Integer = 0 To 4
                CType(Modello("blocchi")(i), JObject)("corpo") = InCorpo(Testi(i).Text, Query)
            Next
            Riga("printwindows") = Modello.ToString(Formatting.None)
            ' NN makes Salva write the row.
            Riga("NN") = True
            Modificata = False
        End Sub
    End Class

End Class
