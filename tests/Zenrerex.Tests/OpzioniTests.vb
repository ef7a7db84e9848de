Imports System.Reflection

' The options page (FMain.ApriOpzioni, COpzioni) and the jobs of its panels, as an administrator.
Public Class OpzioniTests

    ''' <summary>The answers to the dialogs that the steps open, by window type, each taken once in its order; a dialog left without one is closed.</summary>
    Friend Shared ReadOnly Risposte As Dictionary(Of Type, Queue(Of Action(Of Form))) =
        {GetType(FInputBox), GetType(FMessaggio), GetType(FSceltaSuVGriglia), GetType(FSceltaSuTabella), GetType(FTabella)}.ToDictionary(Function(T) T, Function(T) New Queue(Of Action(Of Form)))

    ''' <summary>Azzera, and no answer left from an earlier test.</summary>
    Friend Shared Sub Inizio()
        Azzera()
        ' Risposte is shared by every test, so an answer a previous test queued but whose dialog
        ' never opened would otherwise be taken by this test's first dialog of that type.
        For Each Coda In Risposte.Values
            Coda.Clear()
        Next
    End Sub

    ''' <summary>The first-run steps (or the login of Utente) with the answers of Risposte for the program's dialogs.</summary>
    Friend Shared Function Passi(Verifica As Action(Of FMain), Optional Utente As String = Nothing, Optional Password As String = Nothing) As Dictionary(Of Type, Action(Of Form))
        ' Every answer given has been taken by its dialog when the main window's step ends.
        Dim P = AvvioTests.PrimaInstallazione(Sub(fm)
                                                  Verifica(fm)
                                                  ' Runs after Verifica, so a test fails here when it
                                                  ' queued an answer for a dialog that never opened,
                                                  ' or that opened fewer times than answers were
                                                  ' queued.
                                                  Assert.All(Risposte.Values, Sub(Coda) Assert.Empty(Coda))
                                              End Sub)
        ' With a user given, the FStart step that PrimaInstallazione returns is removed and the
        ' splash window's login is filled in instead. Accedi must return True; otherwise the
        ' splash label's text becomes the assertion message.
        If Utente IsNot Nothing Then
            P.Remove(GetType(FStart))
            ' Add, unlike the indexer below, throws if FSplash already has a step in P.
            P.Add(GetType(FSplash), Sub(f)
                                        Dim S = CType(f, FSplash)
                                        S.TextEdit1.Text = Utente
                                        S.TextEdit2.Text = Password
                                        Assert.True(S.Accedi(), S.LabelControl6.Text)
                                    End Sub)
        End If
        ' The indexer replaces any step PrimaInstallazione had for these five window types. Each
        ' opening of such a window takes one answer in FIFO order. For example, two Si() calls
        ' followed by three messages: the first two are clicked OK and the third is closed.
        For Each T In Risposte.Keys
            ' Coda is declared inside the loop, so each lambda keeps the queue of its own window
            ' type rather than the last one iterated.
            Dim Coda = Risposte(T)
            P(T) = Sub(f)
                       If Coda.Count > 0 Then Coda.Dequeue()(f) Else f.Close()
                   End Sub
        Next
        Return P
    End Function

    ''' <summary>
    ''' Answers must be queued in the order their dialogs will open, and before the click that opens
    ''' them. A type not among the five keys of Risposte throws KeyNotFoundException.
    ''' </summary>
    Friend Shared Sub Rispondi(T As Type, Risposta As Action(Of Form))
        Risposte(T).Enqueue(Risposta)
    End Sub

    ''' <summary>The next input box takes this text and OK.</summary>
    Friend Shared Sub Scrivi(Testo As String)
        Rispondi(GetType(FInputBox), Sub(f)
                                         CType(f, FInputBox).TextEdit1.Text = Testo
                                         CType(f, FInputBox).SimpleButton1.PerformClick()
                                     End Sub)
    End Sub

    ''' <summary>The next message is answered Yes (OK).</summary>
    Friend Shared Sub Si()
        Rispondi(GetType(FMessaggio), Sub(f) CType(f, FMessaggio).SimpleButton1.PerformClick())
    End Sub

    ''' <summary>The next dialog of rows takes these values (key, value, ...) and OK.</summary>
    Friend Shared Sub Compila(ParamArray Valori As Object())
        ' Valori is read in pairs: Compila("NOME", "prezzo", "TIPO", x) sets Valore("NOME") =
        ' "prezzo" and Valore("TIPO") = x, then presses OK. An odd count throws
        ' IndexOutOfRangeException when the answer runs, not when it is queued.
        Rispondi(GetType(FSceltaSuVGriglia), Sub(f)
                                                 Dim G = CType(f, FSceltaSuVGriglia)
                                                 For i As Integer = 0 To Valori.Length - 1 Step 2
                                                     G.Valore(Valori(i)) = Valori(i + 1)
                                                 Next
                                                 G.SimpleButton1.PerformClick()
                                             End Sub)
    End Sub

    ''' <summary>A user's click on a cell of a grid: the cell's editor opens and takes the click.</summary>
    Friend Shared Sub ClickCella(CT As CTabella, Riga As DataRow, Campo As String)
        Dim V = CT.VistaGriglia
        ' The row's index in TabellaDati is a data-source index. GetRowHandle maps it to the
        ' view's row handle, which can differ from it when the view is sorted or grouped.
        V.FocusedRowHandle = V.GetRowHandle(CT.TabellaDati.Rows.IndexOf(Riga))
        V.FocusedColumn = V.Columns(Campo)
        V.ShowEditor()
        ' OnClick is protected on Control, so it is found by reflection on Control and invoked on
        ' the editor that ShowEditor opened. If no editor opened, ActiveEditor is Nothing, and
        ' invoking an instance method on Nothing throws TargetException.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(V.ActiveEditor, {EventArgs.Empty})
    End Sub

    ''' <summary>A user's click on an entry of a bar or of a menu the program built.</summary>
    Friend Shared Sub Clicca(Voce As DevExpress.XtraBars.BarItem)
        ' PerformClick is looked up as a non-public instance method of BarItem and invoked with no
        ' arguments, so the item's click handlers run as for a user's click.
        GetType(DevExpress.XtraBars.BarItem).GetMethod("PerformClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Voce, Nothing)
    End Sub

    ''' <summary>A click on the last entry of the main window's menus whose verb array starts with Tag.</summary>
    Friend Shared Sub ClickVoce(fm As FMain, ParamArray Tag As Object())
        ' Only items whose Tag is an Object array are considered, and only their first Tag.Length
        ' elements are compared, element by element with Equals. An enum argument therefore
        ' matches only the same enum value, not its Integer. When several items match, the last in
        ' BM.Items is clicked; when none does, Last throws InvalidOperationException.
        Clicca(fm.BM.Items.Last(Function(i) TypeOf i.Tag Is Object() AndAlso CType(i.Tag, Object()).Take(Tag.Length).SequenceEqual(Tag)))
    End Sub

    Friend Shared Function Riga(CT As CTabella, Filtro As String) As DataRow
        ' DataTable.Select takes a filter expression, not SQL. With no match, FirstOrDefault gives
        ' Nothing, which callers such as the Assert.Null checks rely on.
        Return CT.TabellaDati.Select(Filtro).FirstOrDefault
    End Function

    ''' <summary>The LUA scripts panel's + and its menu entry (Voce, Tipo), then the new script's editor: Corpo typed and saved.</summary>
    Friend Shared Sub NuovoScriptLUA(fm As FMain, Voce As String, Tipo As CEditorScript.TipoScript, Corpo As String)
        Dim E = fm.PaginaOpzioni.CEditorScriptLUA1
        ' The scripts tab is selected before the + click, as a user would select it.
        fm.PaginaOpzioni.XtraTabControl1.SelectedTabPage = fm.PaginaOpzioni.XtraTabPage8
        E.CTabella1.BottoneAggiungi.PerformClick()
        ClickVoce(fm, Voce, Tipo)
        ' The new row is found by its type column alone, so the helper expects the grid to hold no
        ' earlier script of the same type. Clicking its tedita cell opens the script editor.
        ClickCella(E.CTabella1, Riga(E.CTabella1, "scripttype=" & CInt(Tipo)), "tedita")
        ' Single throws unless exactly one LUA script editor is open, so the previous one must
        ' have been closed.
        Dim Ed = Application.OpenForms.OfType(Of FEditorScriptLUA).Single
        Ed.RC.Text = Corpo
        ' SimpleButton2 saves the typed body. The editor is closed afterwards so that a later
        ' Single finds only the next editor.
        Ed.SimpleButton2.PerformClick()
        Ed.Close()
    End Sub

    ''' <summary>Focuses the row of a grid (the first that fits Filtro) as a user's click on it does.</summary>
    Friend Shared Function Fuoco(CT As CTabella, Filtro As String) As DataRow
        Dim R = Riga(CT, Filtro)
        ' Unlike ClickCella, only the focused row changes and no editor opens. The row is returned
        ' so that callers can read its fields or pass it on.
        CT.VistaGriglia.FocusedRowHandle = CT.VistaGriglia.GetRowHandle(CT.TabellaDati.Rows.IndexOf(R))
        Return R
    End Function

    <Fact>
    Public Sub ATableWithFieldsAndParametersIsCreatedAndReadBackAfterARestart()
        ' The test runs the program twice: the first run builds the table as an administrator, and
        ' the second logs in again and reads what was saved.
        Inizio()
        Esegui(Passi(Sub(fm)
                         fm.ApriOpzioni()
                         Dim P = fm.PaginaOpzioni
                         ' ApriOpzioni is expected to bring the options page to the front of the
                         ' main tab container.
                         Assert.Same(P.PaginaTAB, fm.ContenitoreTAB.SelectedTabPage)
                         P.XtraTabControl1.SelectedTabPage = P.XtraTabPage2
                         Dim E = P.CEditorTabelle1
                         ' The input box's answer is queued before the + click that opens it. The
                         ' name is typed with a capital letter and then looked up as 'articoli'.
                         Scrivi("Articoli")
                         E.CTabella1.BottoneAggiungi.PerformClick()
                         Dim T = Riga(E.CTabella1, "tablename='articoli'")
                         Assert.NotNull(T)
                         ' The field's name and type dialog opens on the + of the second grid,
                         ' which lists the fields of the table focused in the first grid.
                         Compila("NOME", "prezzo", "TIPO", NT.TR("CURRENCY"))
                         E.CTabella2.BottoneAggiungi.PerformClick()
                         ' The parameters window's answer sets the help text in row19 and confirms
                         ' with SimpleButton4. It is queued before the tparametri cell click that
                         ' opens the window.
                         Rispondi(GetType(FTabella), Sub(f)
                                                         Dim F1 = CType(f, FTabella)
                                                         F1.row19.Properties.Value = "Aiuto articoli"
                                                         F1.SimpleButton4.PerformClick()
                                                     End Sub)
                         ClickCella(E.CTabella1, T, "tparametri")
                         Dim C = Riga(E.CTabella2, "fieldname='prezzo'")
                         E.CTabella2.VistaGriglia.SetRowCellValue(E.CTabella2.VistaGriglia.GetRowHandle(E.CTabella2.TabellaDati.Rows.IndexOf(C)), "fieldlabel", "Prezzo di vendita")
                         ' The message that the save opens is answered Yes. Errore carries the
                         ' save's failure text as the assertion message, and MODATT must be False
                         ' once the save has succeeded.
                         Si()
                         Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                         Assert.False(E.MODATT)
                         ' A list page of articoli, then the first category: the full rights show its name; the one then set
                         ' to it holds its mask, the table's other rights and the page's keep the full mask.
                         Dim M = P.CEditorModuli1.CTabella1
                         P.XtraTabControl1.SelectedTabPage = P.XtraTabPage11
                         M.BottoneAggiungi.PerformClick()
                         ' Row handle 0 is the first row of the modules grid, which the single +
                         ' has just added.
                         M.VistaGriglia.SetRowCellValue(0, "formlabel", "Articoli")
                         M.VistaGriglia.SetRowCellValue(0, "tablename", "articoli")
                         P.XtraTabControl1.SelectedTabPage = P.XtraTabPage4
                         Scrivi("staff")
                         P.CEditorCategorie1.CTabella1.BottoneAggiungi.PerformClick()
                         Si()
                         Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                         ' The rights that hold the full mask show the category name;
                         ' tscaricabile_sel, not at the full mask, is empty. The module's
                         ' tdisplayable also shows the category.
                         Assert.Equal({"staff", "staff", "", "staff"}, {T("tvisualizzabile"), T("teliminabile"), T("tscaricabile_sel"), M.TabellaDati.Rows(0)("tdisplayable")})
                         ' Setting tscaricabile_sel to the category stores just that category's
                         ' bit, which the database check below reads back as 1.
                         E.CTabella1.VistaGriglia.SetRowCellValue(E.CTabella1.VistaGriglia.GetRowHandle(E.CTabella1.TabellaDati.Rows.IndexOf(T)), "tscaricabile_sel", "staff")
                         ' The first user (stored with bit 1, loaded before the category) shows it; her e-mail edited, both are saved.
                         Dim U = P.CEditorUtenti1.CTabella1
                         ' The first user is stored with bit 1 and loaded before the category
                         ' existed, yet the grid shows the category's name.
                         Assert.Equal("staff", Riga(U, "username='mario'")("tcategorie"))
                         U.VistaGriglia.SetRowCellValue(U.VistaGriglia.GetRowHandle(U.TabellaDati.Rows.IndexOf(Riga(U, "username='mario'"))), "email_utente", "mario@depot.test")
                         Si()
                         Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                         ' Pieno is a Double because every column below is converted with CDbl.
                         ' The four rights left at the full mask read back as Pieno, while syncsel
                         ' holds only the category's bit, 1.
                         Dim Pieno As Double = DB.PermessoTotale
                         Assert.Equal({Pieno, Pieno, Pieno, Pieno, 1}, NT.Sistema.Tabella("SELECT displayable,editable,eliminable,syncyes,syncsel FROM so_tables WHERE tablename='articoli'").Rows(0).ItemArray.Select(Function(X) CDbl(X)))
                         ' The user's categories column stores the bit as text, "1", beside the
                         ' e-mail edited in the grid.
                         Assert.Equal({"1", "mario@depot.test"}, NT.Sistema.Tabella("SELECT categories,usermail FROM so_localusers WHERE username='mario'").Rows(0).ItemArray.Select(Function(X) X.ToString))
                         Assert.Equal(Pieno, CDbl(NT.Sistema.Tabella("SELECT displayable FROM so_forms WHERE tablename='articoli'").Rows(0)(0)))
                     End Sub))
        ' Globals are reset between the two runs, so the second run reads everything back from the
        ' saved database, as after a restart.
        Azzera_Globali()
        Dim Aiuto As Object = Nothing, Etichetta As Object = Nothing, Diritti As Object() = Nothing
        ' This answer is queued outside Passi and is not cleared, because Inizio is not called
        ' again. The parameters window of the second run therefore copies the help text into Aiuto
        ' and closes without saving.
        Rispondi(GetType(FTabella), Sub(f)
                                        Aiuto = CType(f, FTabella).row19.Properties.Value
                                        f.Close()
                                    End Sub)
        Esegui(Passi(Sub(fm)
                         fm.ApriOpzioni()
                         Dim E = fm.PaginaOpzioni.CEditorTabelle1
                         fm.PaginaOpzioni.XtraTabControl1.SelectedTabPage = fm.PaginaOpzioni.XtraTabPage2
                         ' Focusing the table's row loads its fields into the second grid, which
                         ' the next line reads.
                         Dim T = Fuoco(E.CTabella1, "tablename='articoli'")
                         Etichetta = Riga(E.CTabella2, "fieldname='prezzo'")("fieldlabel")
                         ' Five rights of the table are captured here; the final assertion expects
                         ' all five to show the category name at this point.
                         Diritti = {T("tvisualizzabile"), T("teditabile"), T("teliminabile"), T("tscaricabile_si"), T("tscaricabile_sel")}
                         ClickCella(E.CTabella1, T, "tparametri")
                         ' staff deleted: its bit leaves the rights, the page and the user; the next category, which takes that bit, has none of them.
                         Dim K = fm.PaginaOpzioni.CEditorCategorie1.CTabella1
                         Fuoco(K, "categoryname='staff'")
                         K.BottoneElimina.PerformClick()
                         ' Si is queued after the delete click, so it answers the message of the
                         ' following save.
                         Si()
                         Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                         ' The new category is expected to take the bit that the deleted one
                         ' freed.
                         Scrivi("auditors")
                         K.BottoneAggiungi.PerformClick()
                         Si()
                         Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                         ' With the deleted category's bit 1 gone from the full mask, the full
                         ' rights read PermessoTotale - 1. syncsel and the user's categories,
                         ' which held only that bit, read 0, so the new category holding bit 1
                         ' appears in none of them.
                         Dim Pieno As Double = DB.PermessoTotale - 1
                         Assert.Equal({Pieno, Pieno, Pieno, Pieno, 0, Pieno, 0}, NT.Sistema.Tabella("SELECT t.displayable,editable,eliminable,syncyes,syncsel,f.displayable,categories FROM so_tables t,so_forms f,so_localusers u WHERE t.tablename='articoli' AND f.tablename='articoli' AND u.username='mario'").Rows(0).ItemArray.Select(Function(X) CDbl(X)))
                         ' The list page's tdisplayable is not at the full mask, so it shows no
                         ' category name, and the new category holding bit 1 appears nowhere in
                         ' it.
                         Assert.Equal("", fm.PaginaOpzioni.CEditorModuli1.CTabella1.TabellaDati.Rows(0)("tdisplayable"))
                     End Sub, "mario", "segreta"))
        ' These values were captured inside the second run and are checked only after Esegui has
        ' returned.
        Assert.Equal("Aiuto articoli", Aiuto)
        Assert.Equal("Prezzo di vendita", Etichetta)
        Assert.Equal(Enumerable.Repeat(Of Object)("staff", 5), Diritti)
    End Sub

    <Fact>
    Public Sub ForbiddenTableNamesAreRefusedAndAFieldAndATableAreDeleted()
        Inizio()
        Esegui(Passi(Sub(fm)
                         fm.ApriOpzioni()
                         Dim E = fm.PaginaOpzioni.CEditorTabelle1
                         fm.PaginaOpzioni.XtraTabControl1.SelectedTabPage = fm.PaginaOpzioni.XtraTabPage2
                         ' The names are a leading digit, the so_ prefix and a capital letter,
                         ' each entered with its own input-box answer. The LIKE pattern matches
                         ' all three spellings, yet only 'clienti' must be stored. Passi's final
                         ' check also requires that every + opened its input box.
                         For Each Nome In {"1clienti", "so_clienti", "Clienti"}
                             Scrivi(Nome)
                             E.CTabella1.BottoneAggiungi.PerformClick()
                         Next
                         Assert.Equal({"clienti"}, NT.Sistema.Tabella("SELECT tablename FROM so_tables WHERE tablename LIKE '%clienti'").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
                         For Each Nome In {"citta", "nome"}
                             Compila("NOME", Nome, "TIPO", NT.TR("TEXT"))
                             E.CTabella2.BottoneAggiungi.PerformClick()
                         Next
                         ' Here Si is queued before the delete click, because the deletion itself
                         ' asks for confirmation.
                         Fuoco(E.CTabella2, "fieldname='citta'")
                         Si()
                         E.CTabella2.BottoneElimina.PerformClick()
                         ' SELECT * returns the table's physical columns, so the check shows that
                         ' the column was dropped from the database as well as from the grid.
                         Dim Colonne = NT.Sistema.Tabella("SELECT * FROM clienti").Columns
                         Assert.True(Colonne.Contains("nome") And Not Colonne.Contains("citta"))
                         Assert.Null(Riga(E.CTabella2, "fieldname='citta'"))
                         Fuoco(E.CTabella1, "tablename='clienti'")
                         Si()
                         E.CTabella1.BottoneElimina.PerformClick()
                         ' The table must be gone both from the database and from so_tables.
                         Assert.False(DB.EsisteTabella("clienti", NT.Sistema))
                         Assert.Equal(0, NT.Sistema.Tabella("SELECT gguid FROM so_tables WHERE tablename='clienti'").Rows.Count)
                     End Sub))
    End Sub

    <Fact>
    Public Sub TreeSubtableListAndCounterFieldsGetWhatTheyReadAndARecordUsesThem()
        Inizio()
        Esegui(Passi(Sub(fm)
                         ' New GUIDs are used as keys so that the saved record's links can be
                         ' compared with the exact node and client.
                         Dim Radice As String = Guid.NewGuid.ToString, Nodo As String = Guid.NewGuid.ToString, Cliente As String = Guid.NewGuid.ToString
                         ' AndAlso stops at the first step that fails, and Errore then holds that
                         ' step's message. The tree has a root with one child node, and clienti
                         ' holds a single record.
                         Assert.True(DB.CreaTabella("attivita", NT.Sistema, Errore, False) AndAlso DB.CreaTabella("clienti", NT.Sistema, Errore, False) AndAlso
                                     COpzioni.InserisciRiga("so_trees", New Dictionary(Of String, Object) From {{"gguid", Radice}, {"nodename", "Reparti"}, {"root", 1}}, Errore, "T5") AndAlso
                                     COpzioni.InserisciRiga("so_trees", New Dictionary(Of String, Object) From {{"gguid", Nodo}, {"gguidp", Radice}, {"nodename", "Frutta"}}, Errore, "T5") AndAlso
                                     COpzioni.InserisciRiga("clienti", New Dictionary(Of String, Object) From {{"gguid", Cliente}}, Errore, "T5"), Errore.MessaggioErrore)
                         fm.ApriOpzioni()
                         Dim E = fm.PaginaOpzioni.CEditorTabelle1
                         Fuoco(E.CTabella1, "tablename='attivita'")
                         ' The tree (and the table) is asked after the type: OK with none is refused with a message.
                         Compila("NOME", "reparto", "TIPO", NT.TR("TREE"))
                         Rispondi(GetType(FSceltaSuVGriglia), Sub(f)
                                                                  Dim G = CType(f, FSceltaSuVGriglia)
                                                                  ' OK with no origin must leave the dialog open
                                                                  ' (ChiusoConX) and show SELECTTREE in the status
                                                                  ' bar. Only after that is the origin set and OK
                                                                  ' pressed again.
                                                                  G.SimpleButton1.PerformClick()
                                                                  Assert.True(G.ChiusoConX)
                                                                  Assert.Equal(NT.TR("SELECTTREE"), fm.NavButton2.Caption)
                                                                  G.Valore("ORIGINE") = "Reparti"
                                                                  G.SimpleButton1.PerformClick()
                                                              End Sub)
                         E.CTabella2.BottoneAggiungi.PerformClick()
                         For Each C In {"cliente SUBTABLE", "stato LIST", "numero GLOBALCOUNTER"}.Select(Function(X) X.Split(" "c))
                             Compila("NOME", C(0), "TIPO", NT.TR(C(1)))
                             ' Only the subtable field opens a second dialog for its origin table;
                             ' the list and counter fields take just the name and type.
                             If C(0) = "cliente" Then Compila("ORIGINE", "clienti")
                             E.CTabella2.BottoneAggiungi.PerformClick()
                         Next
                         ' A record's card: a node of the tree, a record of clienti, a new value of the list (its +), the counter's first number.
                         Dim D As CDettaglioMobile = FM.AggiungiDettaglio(Nothing, "", New CDati.CModulo With {.NomeTabella = "attivita"}, Nothing, Nothing, Errore)
                         SchedaTests.Premi(SchedaTests.Riga(D, "reparto").Riga, DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph)
                         Dim Albero = DB.BoxAlbero(SchedaTests.Riga(D, "reparto").Chiave)
                         ' Nodes(0).Nodes(0) is the first child of the root, the node whose GUID
                         ' the record must store.
                         Albero.TreeView1.SelectedNode = Albero.TreeView1.Nodes(0).Nodes(0)
                         Albero.SimpleButton1.PerformClick()
                         SchedaTests.Premi(SchedaTests.Riga(D, "cliente").Riga, DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph)
                         ' OnKeyDown is protected, so Enter is sent by reflection to the subtable
                         ' picker's text box. The record expects it to choose clienti's only
                         ' record.
                         GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(DB.SottoTabelle(SchedaTests.Riga(D, "cliente").Chiave).TextEdit1, {New KeyEventArgs(Keys.Enter)})
                         Scrivi("aperta")
                         ' The + of the list field opens the input box, whose queued answer
                         ' becomes the field's new list value.
                         SchedaTests.Premi(SchedaTests.Riga(D, "stato").Riga, DevExpress.XtraEditors.Controls.ButtonPredefines.Plus)
                         D.BottoneSalva.PerformClick()
                         Assert.Equal(NT.TR("SAVECOMPLETE"), D.LabelStato.Text)
                         D.BottoneChiudi.PerformClick()
                         Dim R As DataRow = NT.Sistema.Tabella("SELECT * FROM attivita").Rows.Cast(Of DataRow).Single
                         ' The tree and subtable fields are stored in gguid_ columns. The
                         ' counter's first number is 1.
                         Assert.Equal({Nodo, Cliente, "aperta", "1"}, {"gguid_reparto", "gguid_cliente", "stato", "numero"}.Select(Function(C) R(C).ToString))
                     End Sub))
    End Sub

    <Fact>
    Public Sub AUserIsAddedGetsANewPasswordAndLogsInWithIt()
        Inizio()
        Esegui(Passi(Sub(fm)
                         fm.ApriOpzioni()
                         Dim E = fm.PaginaOpzioni.CEditorUtenti1
                         Rispondi(GetType(FSceltaSuVGriglia), Sub(f)
                                                                  Dim G = CType(f, FSceltaSuVGriglia)
                                                                  ' No name, a name already taken and unequal passwords are refused: the dialog stays.
                                                                  G.Valore("P1") = "chiave7" : G.Valore("P2") = "chiave7"
                                                                  G.SimpleButton1.PerformClick()
                                                                  Assert.True(G.ChiusoConX)
                                                                  Assert.Equal(NT.TR("INSERTNAMENEWUSER"), fm.NavButton2.Caption)
                                                                  G.Valore("NOME") = "Mario"
                                                                  G.SimpleButton1.PerformClick()
                                                                  Assert.True(G.ChiusoConX)
                                                                  G.Valore("NOME") = "luca" : G.Valore("P2") = "chiave8"
                                                                  G.SimpleButton1.PerformClick()
                                                                  Assert.True(G.ChiusoConX)
                                                                  G.Valore("P2") = "chiave7"
                                                                  G.SimpleButton1.PerformClick()
                                                              End Sub)
                         E.CTabella1.BottoneAggiungi.PerformClick()
                         Si()
                         Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                         ' The administrator's own password confirms the change.
                         Fuoco(E.CTabella1, "username='luca'")
                         ' P3 holds the administrator's own login password, and P1 and P2 hold the
                         ' new password twice. The answer is queued before the button that opens
                         ' the dialog.
                         Compila("P3", "segreta", "P1", "nuova9", "P2", "nuova9")
                         ' The password button is found by its Tag; First throws if the bar has no
                         ' such button.
                         E.CTabella1.BarraBottoni.Items.Cast(Of ToolStripItem).First(Function(b) "PASSWORD".Equals(b.Tag)).PerformClick()
                     End Sub))
        Azzera_Globali()
        Dim Utente As String = Nothing
        ' A second run logs in as the new user with the new password, so reaching NomeUtente
        ' proves the changed password is accepted.
        Esegui(Passi(Sub(fm) Utente = NT.Sistema.NomeUtente, "luca", "nuova9"))
        Assert.Equal("luca", Utente)
    End Sub

    <Fact>
    Public Sub ListCheckListAndListOfStatesFieldsGetTheirListsWhoseValuesACardAddsPicksAndSaves()
        Inizio()
        Esegui(Passi(Sub(fm)
                         Assert.True(DB.CreaTabella("prodotti", NT.Sistema, Errore, False), Errore.MessaggioErrore)
                         fm.ApriOpzioni()
                         Dim E = fm.PaginaOpzioni.CEditorTabelle1
                         Fuoco(E.CTabella1, "tablename='prodotti'")
                         For Each C In {"colore LIST", "etichette LISTCHECK", "stato LISTSTATES"}.Select(Function(X) X.Split(" "c))
                             Compila("NOME", C(0), "TIPO", NT.TR(C(1)))
                             E.CTabella2.BottoneAggiungi.PerformClick()
                         Next
                         ' Each field's + adds a value to its list; the list and the list of states pick it, the check list's two are ticked in its drop-down.
                         Dim Voci = Function(Scheda As CDettaglioMobile, Campo As String) CType(CType(SchedaTests.Riga(Scheda, Campo).Riga.Properties.RowEdit, Object).Items, IEnumerable).Cast(Of Object).Select(Function(X) X.ToString)
                         Dim D As CDettaglioMobile = FM.AggiungiDettaglio(Nothing, "", New CDati.CModulo With {.NomeTabella = "prodotti"}, Nothing, Nothing, Errore)
                         ' The Scrivi and + steps alternate, so each input box takes the value
                         ' listed for its field, in order: the check list gets two values and the
                         ' others one each.
                         For Each V In {"colore Rosso", "etichette Fragile", "etichette Regalo", "stato Aperto"}.Select(Function(X) X.Split(" "c))
                             Scrivi(V(1))
                             SchedaTests.Premi(SchedaTests.Riga(D, V(0)).Riga, DevExpress.XtraEditors.Controls.ButtonPredefines.Plus)
                         Next
                         Dim Etichette = SchedaTests.Riga(D, "etichette").Riga
                         ' The drop-down is opened once per item: the first pass ticks item 0 and
                         ' the second ticks item 1. Its non-public Popup field is read by
                         ' reflection as a ContextMenuStrip.
                         For i As Integer = 0 To 1
                             SchedaTests.Premi(Etichette, DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)
                             Dim Tendina = CType(GetType(DevExpress.XtraEditors.PopupBaseEdit).GetField("Popup", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Etichette.Grid.ActiveEditor), ContextMenuStrip)
                             Tendina.Items(i).PerformClick()
                         Next
                         Assert.Equal({"Aperto"}, Voci(D, "stato"))
                         D.BottoneSalva.PerformClick()
                         Assert.Equal(NT.TR("SAVECOMPLETE"), D.LabelStato.Text)
                         D.BottoneChiudi.PerformClick()
                         Dim R As DataRow = NT.Sistema.Tabella("SELECT * FROM prodotti").Rows.Cast(Of DataRow).Single
                         ' The check list's ticked values are saved in one column, joined by a
                         ' comma and a space.
                         Assert.Equal({"Rosso", "Fragile, Regalo", "Aperto"}, {"colore", "etichette", "stato"}.Select(Function(C) R(C).ToString))
                         ' The next card offers the values added.
                         D = FM.AggiungiDettaglio(Nothing, "", New CDati.CModulo With {.NomeTabella = "prodotti"}, Nothing, Nothing, Errore)
                         ' Each field's offered values are joined here with single spaces, so the
                         ' check list's two values read "Fragile Regalo".
                         Assert.Equal({"Rosso", "Fragile Regalo", "Aperto"}, {"colore", "etichette", "stato"}.Select(Function(C) String.Join(" ", Voci(D, C))))
                     End Sub))
    End Sub

    <Fact>
    Public Sub ATreeIsMadeItsNodesOrderedAndDeleted()
        Inizio()
        Dim Nodi As New List(Of String)
        Esegui(Passi(Sub(fm)
                         fm.ApriOpzioni()
                         Dim E = fm.PaginaOpzioni.CEditorAlberi1
                         Dim A = E.CsAlbero1.Albero
                         fm.PaginaOpzioni.XtraTabControl1.SelectedTabPage = fm.PaginaOpzioni.XtraTabPage6
                         Scrivi("Reparti")
                         E.CTabella1.BottoneAggiungi.PerformClick()
                         ' R is the root's row, whose gguid later reloads the tree from the
                         ' database.
                         Dim R = Fuoco(E.CTabella1, "nodename='Reparti'")
                         ' A node goes under the focused one.
                         For Each Nome In {"Frutta", "Mele", "Verdura"}
                             ' Frutta goes under the root, and Mele under Frutta, which is then
                             ' focused. Refocusing the root puts Verdura beside Frutta as its
                             ' second child.
                             If Nome = "Verdura" Then A.FocusedNode = A.Nodes(0)
                             Scrivi(Nome)
                             E.CsAlbero1.BottoneAggiungi.PerformClick()
                         Next
                         ' Moving Verdura up gives the order Verdura, Frutta, so Nodes(0).Nodes(1)
                         ' is Frutta. Deleting it also removes Mele, leaving the root with a
                         ' single child.
                         E.CsAlbero1.BottoneSu.PerformClick()
                         A.FocusedNode = A.Nodes(0).Nodes(1)
                         Si()
                         E.CsAlbero1.BottoneElimina.PerformClick()
                         ' Loaded again from so_trees.
                         Assert.True(E.CsAlbero1.CaricaAlbero(R("gguid"), Errore), Errore.MessaggioErrore)
                         Nodi.AddRange({A.Nodes(0).GetValue(0), A.Nodes(0).Nodes(0).GetValue(0)})
                         Assert.Equal(1, A.Nodes(0).Nodes.Count)
                         ' Only the root and Verdura keep eli=0 in so_trees: 2 rows.
                         Assert.Equal(2, NT.Sistema.Tabella("SELECT gguid FROM so_trees WHERE eli=0").Rows.Count)
                     End Sub))
        Assert.Equal({"Reparti", "Verdura"}, Nodi)
    End Sub

    <Fact>
    Public Sub AVBScriptIsSavedAndRunsOnItsEventInTheSameSession()
        ' A VB script is loaded at a later start only on a licensed database or for a super user
        ' (CSistema.CaricaElencoScript): the one saved here runs when this session's main window closes.
        Inizio()
        ' The main window is kept because its caption is read after the run has ended and the
        ' window has closed.
        Dim Principale As FMain = Nothing
        Esegui(Passi(Sub(fm)
                         Principale = fm
                         fm.ApriOpzioni()
                         Dim E = fm.PaginaOpzioni.CEditorScript1
                         fm.PaginaOpzioni.XtraTabControl1.SelectedTabPage = fm.PaginaOpzioni.XtraTabPage7
                         E.CTabella1.BottoneAggiungi.PerformClick()
                         ClickVoce(fm, "SCRIPTPROGRAMMA", CEditorScript.TipoScript.ChiusuraProgramma)
                         ' The new script's row is found by its stored type number, and its tedita
                         ' cell opens the editor.
                         ClickCella(E.CTabella1, Riga(E.CTabella1, "scripttype=28"), "tedita")
                         Dim Ed = Application.OpenForms.OfType(Of FEditorScript).Single
                         Dim Corpo As String = Ed.RC.Text
                         ' "Return True" is 11 characters long, so Substring(i + 11) keeps
                         ' everything after the first occurrence. If the template lacked it,
                         ' IndexOf would give -1 and Substring(0, -1) would throw.
                         Dim i As Integer = Corpo.IndexOf("Return True")
                         ' The new body sets the error message and returns False, and that message
                         ' then appears in the status caption asserted at the end.
                         Ed.RC.Text = Corpo.Substring(0, i) & "errore.MessaggioErrore = ""Chiuso da "" & NT.Sistema.NomeUtente : Return False" & Corpo.Substring(i + 11)
                         Ed.SimpleButton2.PerformClick()
                         Ed.Close()
                         ' The editor's save leaves the panel unmodified and writes exactly one
                         ' row of that type to so_scripts.
                         Assert.False(E.MODATT)
                         Assert.Equal(1, NT.Sistema.Tabella("SELECT gguid FROM so_scripts WHERE scripttype=28").Rows.Count)
                     End Sub))
        Assert.Equal("Chiuso da mario", Principale.NavButton2.Caption)
    End Sub

    <Fact>
    Public Sub ALUAScriptIsSavedAndRunsOnTheProgramsOpening()
        Inizio()
        Esegui(Passi(Sub(fm)
                         fm.ApriOpzioni()
                         ' The program-opening script calls stringtrim, which turns '  da LUA '
                         ' into 'da LUA', so the confirmation reads "Buongiorno da LUA".
                         NuovoScriptLUA(fm, "SCRIPTPROGRAMMA", CEditorScript.TipoScript.AperturaProgramma, "program.showconfirm('Buongiorno ' .. utility.stringtrim('  da LUA '))")
                     End Sub))
        Azzera_Globali()
        Dim Messaggio As String = Nothing
        ' The script runs as the program opens, so the second run only has to log in and read the
        ' status caption.
        Esegui(Passi(Sub(fm) Messaggio = fm.NavButton2.Caption, "mario", "segreta"))
        Assert.Equal("Buongiorno da LUA", Messaggio)
    End Sub

    <Fact>
    Public Sub ALUAScriptOnANewCardSetsAFieldOfTheCardOpenedFromItsListPage()
        Inizio()
        Esegui(Passi(Sub(fm)
                         ModuloDiProva.Crea(CDati.TipoModulo.Anagrafica, ModuloDiProva.Campo(CDati.TipoCampo.Testo, "nome"))
                         fm.ApriOpzioni()
                         ' The new-card script asks for its table in a table picker, and this
                         ' answer chooses attivita and confirms.
                         Rispondi(GetType(FSceltaSuTabella), Sub(f)
                                                                 Fuoco(CType(f, FSceltaSuTabella).CTabella1, "tablename='attivita'")
                                                                 CType(f, FSceltaSuTabella).SimpleButton2.PerformClick()
                                                             End Sub)
                         NuovoScriptLUA(fm, "SCRIPTSCHEDA", CEditorScript.TipoScript.NuovaScheda, "dataview.setvalue('nome', 'Rossi')")
                         ' The menu is regenerated so that the new list page opens in the selected
                         ' tab.
                         Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
                         ' The caption is read before the card opens, so an error written by the
                         ' script would make it differ.
                         Dim Stato As String = fm.NavButton2.Caption
                         ' The script runs as the card opens and leaves no error in the status bar.
                         CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CAnagrafica).BottoneNuovo.PerformClick()
                         ' Single throws unless exactly one form is active, the new card's.
                         Dim D = CType(MMain.FormAttivi.Single().Controls(0), CDettaglioMobile)
                         Assert.Equal("Rossi", D.ElencoCampi("nome").ValoreCampo)
                         Assert.Equal(Stato, fm.NavButton2.Caption)
                         D.FORMD.Close()
                     End Sub))
    End Sub

    <Fact>
    Public Sub ASpreadsheetIsImportedIntoATable()
        Inizio()
        ' The first sheet is a CSV with two rows, separated by line feeds and with no header.
        Dim Foglio As String = Path.Combine(Cartella, "temp", "prodotti.csv")
        Directory.CreateDirectory(Path.GetDirectoryName(Foglio))
        File.WriteAllText(Foglio, "Mele,3" & vbLf & "Pere,4" & vbLf)
        Dim Dati As DataTable = Nothing
        Dim P = Passi(Sub(fm)
                          ' The table is created with a capital letter and looked up as 'prodotti'
                          ' in the picker. CaricaTabelleBase reloads the program's table list
                          ' after the two fields are added.
                          Assert.True(DB.CreaTabella("Prodotti", NT.Sistema, Errore, False), Errore.MessaggioErrore)
                          Assert.True(DB.SalvaCampo(New CDati.CCampo(CDati.TipoCampo.Testo, "prodotti", "nome", "nome"), NT.Sistema, Errore), Errore.MessaggioErrore)
                          Assert.True(DB.SalvaCampo(New CDati.CCampo(CDati.TipoCampo.NumeroIntero, "prodotti", "pezzi", "pezzi"), NT.Sistema, Errore), Errore.MessaggioErrore)
                          Assert.True(DB.CaricaTabelleBase(NT.Sistema, Errore), Errore.MessaggioErrore)
                          fm.ApriOpzioni()
                          Dim I = fm.PaginaOpzioni.CImportatoreDati1
                          fm.PaginaOpzioni.XtraTabControl1.SelectedTabPage = fm.PaginaOpzioni.XtraTabPage10
                          ' The second time the sheet is an .xlsx and the name is the key: a row whose name is in the table updates it.
                          For Each Chiave In {False, True}
                              Rispondi(GetType(FSceltaSuTabella), Sub(f)
                                                                      Fuoco(CType(f, FSceltaSuTabella).CTabella1, "tablename='prodotti'")
                                                                      CType(f, FSceltaSuTabella).SimpleButton2.PerformClick()
                                                                  End Sub)
                              ' BarButtonItem1 opens the table picker, whose answer is queued just
                              ' before, and the file window.
                              Clicca(I.BarButtonItem1)
                              ' The first sheet column is mapped to nome, and its chiave flag is
                              ' set for the pass; the second column is mapped to pezzi.
                              Dim Colonne As DataTable = I.VGridControl2.DataSource
                              Colonne.Rows(0)("nomecampo") = "nome"
                              Colonne.Rows(0)("chiave") = Chiave
                              Colonne.Rows(1)("nomecampo") = "pezzi"
                              Si()
                              Clicca(I.BarButtonItem2)
                              Foglio = Path.ChangeExtension(Foglio, "xlsx")
                              Dim Righe As New DataTable
                              Righe.Columns.Add("nome") : Righe.Columns.Add("pezzi", GetType(Integer))
                              Righe.Rows.Add("Mele", 5) : Righe.Rows.Add("Kiwi", 6)
                              MiniExcelLibs.MiniExcel.SaveAs(Foglio, Righe, printHeader:=False, overwriteFile:=True)
                          Next
                          Dati = NT.Sistema.Tabella("SELECT nome,pezzi FROM prodotti ORDER BY ind")
                      End Sub)
        ' The file window's step reads Foglio when it runs, so the second pass opens the .xlsx
        ' written at the end of the first.
        P.Add(FinestraFile, Sub(f) ScegliFile(f, Foglio))
        Esegui(P)
        Assert.Equal({"Mele=5", "Pere=4", "Kiwi=6"}, Dati.Rows.Cast(Of DataRow).Select(Function(r) r("nome") & "=" & r("pezzi")))
    End Sub

    <Fact>
    Public Sub TheBackupOnClosingSetInTheDatabasesPanelZipsTheDatabaseWhenTheProgramCloses()
        Inizio()
        ' A folder with a new GUID in its name keeps runs of the test from sharing backups.
        Dim Copie As String = Path.Combine(Path.GetTempPath, "zbk" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Copie)
        Dim Database As String = Nothing
        Dim P = Passi(Sub(fm)
                          fm.ApriOpzioni()
                          Dim CT = fm.PaginaOpzioni.CEditorDataBase1.CTabella5
                          Dim R = Riga(CT, "matricola='" & NT.Sistema.NomeSistema & "'")
                          ' Clicking the backup-folder cell opens the folder dialog that
                          ' FinestraFile's step answers. Tipobackup 1 is read back below as the
                          ' stored backup type.
                          ClickCella(CT, R, "cartellabackup")
                          CT.VistaGriglia.SetRowCellValue(CT.VistaGriglia.FocusedRowHandle, "tipobackup", 1)
                          Database = NT.Sistema.PercorsoDataBase
                      End Sub)
        ' Mono's folder dialog: the folder chosen and OK.
        P.Add(FinestraFile, Sub(f)
                                ' The dialog's non-public owner field gives the
                                ' FolderBrowserDialog, and its non-public okButton is clicked
                                ' after SelectedPath is set.
                                Dim D = CType(f.GetType.GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), FolderBrowserDialog)
                                D.SelectedPath = Copie
                                CType(GetType(FolderBrowserDialog).GetField("okButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(D), Button).PerformClick()
                            End Sub)
        Try
            Esegui(P)
            ' The folder and backup type must be saved in the settings of the single system under
            ' negozio.
            Dim Sistema = NT.CaricaSettaggiMCP(NT.CNMCP, Errore)("negozio").Sistemi.Single
            Assert.Equal({Copie, "1"}, {Sistema.CartellaBackup, Sistema.TipoBackup.ToString})
            ' The backup is expected at bk_ plus the system's name plus .zip. Its only entry with
            ' a non-zero size must carry the database file's name.
            Using Z = Ionic.Zip.ZipFile.Read(Path.Combine(Copie, "bk_" & Sistema.NomeSistema & ".zip"))
                Assert.Equal(Path.GetFileName(Database), Z.Single(Function(V) V.UncompressedSize > 0).FileName)
            End Using
        Finally
            ' The folder is removed in Finally, so it is deleted even when an assertion fails.
            Directory.Delete(Copie, True)
        End Try
    End Sub

End Class
