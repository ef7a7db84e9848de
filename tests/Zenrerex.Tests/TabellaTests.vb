Imports DevExpress.XtraEditors

' The program's grid (CTabella): the option panels' rows, and the rules of an editable list.
Public Class TabellaTests

    ''' <summary>
    ''' Reads a column as strings from the rows the grid still shows, skipping rows marked deleted,
    ''' whose current values cannot be read from a DataRow.
    ''' </summary>
    Private Shared Function Colonna(T As CTabella, Nome As String) As List(Of String)
        Return T.TabellaDati.Rows.Cast(Of DataRow).Where(Function(R) R.RowState <> DataRowState.Deleted).Select(Function(R) R(Nome).ToString).ToList
    End Function

    ''' <summary>
    ''' Finds the toolbar item whose Tag equals the verb. Items without a tag never match, and
    ''' Single fails the test if the bar has none or more than one such item.
    ''' </summary>
    Private Shared Function Bottone(T As CTabella, Verbo As String) As ToolStripItem
        Return T.BarraBottoni.Items.Cast(Of ToolStripItem).Single(Function(B) Verbo.Equals(B.Tag))
    End Function

    <Fact>
    Public Sub OptionPanelsShowTheirRowsAndEditThemThroughTheGrid()
        Azzera()
        ' The callback drives the main form. Dialogs it opens are answered by the steps added to
        ' Passi below, which are all registered before Esegui runs them.
        Dim Passi = AvvioTests.PrimaInstallazione(
            Sub(fm)
                ' A database with no module leads its administrator to the options.
                CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CDBVuoto).PulsanteOpzioni.PerformClick()
                Dim O As COpzioni = fm.PaginaOpzioni
                ' The first installation is expected to leave one account "negozio", a database
                ' list that includes "Vendite", and one user "mario".
                Assert.Equal({"negozio"}, Colonna(O.CEditorDataBase1.CTabella4, "nomeaccount"))
                Assert.Contains("Vendite", Colonna(O.CEditorDataBase1.CTabella5, "database"))
                Assert.Equal({"mario"}, Colonna(O.CEditorUtenti1.CTabella1, "username"))

                ' Trees: the bar's buttons add one (named in the input box) and delete it (confirmed).
                Dim Alberi = O.CEditorAlberi1.CTabella1
                ' Adding a tree opens an FInputBox, which the step at the end answers with
                ' "Reparti". The row reaches so_trees without any explicit save.
                Alberi.BottoneAggiungi.PerformClick()
                Assert.Equal({"Reparti"}, Colonna(Alberi, "nodename"))
                Assert.Equal(1, NT.Sistema.Tabella("SELECT * FROM so_trees WHERE nodename='Reparti' AND eli=0").Rows.Count)
                ' Focus row 0 so that Elimina acts on the tree just added.
                Alberi.VistaGriglia.FocusedRowHandle = 0
                Alberi.BottoneElimina.PerformClick()
                Assert.Empty(Colonna(Alberi, "nodename"))
                ' The query filters on eli=0, so a row that is kept but marked deleted still
                ' counts as gone.
                Assert.Equal(0, NT.Sistema.Tabella("SELECT * FROM so_trees WHERE nodename='Reparti' AND eli=0").Rows.Count)

                ' LUA scripts: two added from the bar's menu, then the first moved down and renamed in its cell.
                Dim Script = O.CEditorScriptLUA1
                ' PremoBottonePOP is called directly with a menu item whose Tag is {verb, script
                ' type}. One call per type gives the two rows counted below.
                For Each Tipo In {CEditorScript.TipoScript.AperturaDataBase, CEditorScript.TipoScript.AperturaProgramma}
                    Script.PremoBottonePOP(Nothing, New DevExpress.XtraBars.ItemClickEventArgs(New DevExpress.XtraBars.BarButtonItem With {.Tag = New Object() {"SCRIPTPROGRAMMA", Tipo}}, Nothing))
                Next
                Dim Nomi = Colonna(Script.CTabella1, "scriptname")
                Assert.Equal(2, Nomi.Count)
                ' Saving before the move stores the starting order, so the second save has to
                ' record a change of position.
                Assert.True(Script.Salva(Errore), Errore.MessaggioErrore)
                Script.CTabella1.VistaGriglia.FocusedRowHandle = 0
                Script.CTabella1.BottoneGiu.PerformClick()
                ' The moved row keeps the focus, now at handle 1.
                Assert.Equal(1, Script.CTabella1.VistaGriglia.FocusedRowHandle)
                ' Handle 1 now holds the script that was added first.
                Script.CTabella1.VistaGriglia.SetRowCellValue(1, "scriptname", "Avvio")
                Assert.True(Script.Salva(Errore), Errore.MessaggioErrore)
                Dim Salvati = NT.Sistema.Tabella("SELECT scriptname FROM so_scriptslua WHERE eli=0 ORDER BY ind").Rows.Cast(Of DataRow).Select(Function(R) R(0).ToString)
                ' Ordered by ind, the second script Nomi(1) comes first, then the first one under
                ' its new name. This proves that both the move and the rename were saved.
                Assert.Equal({Nomi(1), "Avvio"}, Salvati)
            End Sub)
        Passi.Add(GetType(FInputBox), Sub(f)
                                          CType(f, FInputBox).TextEdit1.Text = "Reparti"
                                          CType(f, FInputBox).SimpleButton1.PerformClick()
                                      End Sub)
        ' Only the tree-deletion question is confirmed, by matching its translated opening text.
        ' Any other message is simply closed.
        Passi.Add(GetType(FMessaggio), Sub(f)
                                           Dim M = CType(f, FMessaggio)
                                           If M.LabelControl1.Text.StartsWith(NT.TR("CONFIRMDELETETREE")) Then M.SimpleButton1.PerformClick() Else M.Close()
                                       End Sub)
        Esegui(Passi)
    End Sub

    <Fact>
    Public Sub EditableListChecksRequiredFieldsFillsCountersAndRecalculatesExpressions()
        Azzera()
        ' A real file on disk for the upload step. The dialog step at the end picks it.
        Dim Allegato As String = Path.Combine(Path.GetTempPath, "zenrerex_allegato.txt")
        File.WriteAllText(Allegato, "testo")
        Dim P = AvvioTests.PrimaInstallazione(
            Sub(fm)
                Dim Contatore As String = Guid.NewGuid.ToString
                ' The counter starts at 41. The first saved row should take 42 and write 42 back
                ' to so_counters.
                Assert.True(COpzioni.InserisciRiga("so_counters", New Dictionary(Of String, Object) From {
                    {"gguid", Contatore}, {"countervalue", 41}, {"countermask", ""}, {"counterlabel", "Attività"}}, Errore, "T3"), Errore.MessaggioErrore)
                Dim Numero = ModuloDiProva.Campo(CDati.TipoCampo.ContatoreGlobale, "numero")
                ' The global-counter field is bound to the counter row through its gguid.
                Numero.Parametri("gcounter") = Contatore
                Dim Nome = ModuloDiProva.Campo(CDati.TipoCampo.Testo, "nome", "Nome")
                Nome.Obbligatorio = True
                ModuloDiProva.Crea(CDati.TipoModulo.Tabella, Nome, Numero, ModuloDiProva.Campo(CDati.TipoCampo.NumeroVirgola, "quantita"),
                                   ModuloDiProva.Campo(CDati.TipoCampo.NumeroVirgola, "prezzo"), ModuloDiProva.Campo(CDati.TipoCampo.NumeroVirgola, "totale"),
                                   ModuloDiProva.Campo(CDati.TipoCampo.File, "allegato"))
                ' Sets the expression totale = quantita*prezzo for the table, so 3 × 2.5 gives 7.5
                ' in the grid and in the saved row.
                Assert.True(COpzioni.EseguiSQL("UPDATE so_tables SET expressions=@p0 WHERE tablename='attivita'", {"[{""key"":""[totale]"",""exp"":""[quantita]*[prezzo]""}]"}, Errore, "T4"), Errore.MessaggioErrore)
                ' The base tables are reloaded and the menu regenerated so that the new module and
                ' its expression are used. The selected tab is then expected to hold the module's
                ' CAnagrafica.
                Assert.True(DB.CaricaTabelleBase(NT.Sistema, Errore), Errore.MessaggioErrore)
                Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
                Dim Pagina = CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CAnagrafica)
                Dim T = Pagina.Tabella

                T.BottoneAggiungi.PerformClick()
                Dim H = T.VistaGriglia.FocusedRowHandle
                T.VistaGriglia.SetRowCellValue(H, "quantita", 3)
                T.VistaGriglia.SetRowCellValue(H, "prezzo", 2.5)
                Assert.Equal(7.5, CDbl(T.VistaGriglia.GetRowCellValue(H, "totale")))

                ' The required field is empty: nothing is saved and the message names it.
                Bottone(T, "SALVA").PerformClick()
                ' The status caption shows the translated message followed by the missing field's
                ' label in parentheses, and no row is written.
                Assert.Equal(NT.TR("FIELDOBBLIGATORYNO") & "(Nome)", fm.NavButton2.Caption)
                Assert.Equal(0, NT.Sistema.Tabella("SELECT * FROM attivita").Rows.Count)

                T.VistaGriglia.SetRowCellValue(H, "nome", "Prova")
                Bottone(T, "SALVA").PerformClick()
                Dim Salvata = NT.Sistema.Tabella("SELECT * FROM attivita").Rows.Cast(Of DataRow).Single
                ' The number comes from the counter: 41 + 1.
                Assert.Equal("42", Salvata("numero").ToString)
                Assert.Equal(7.5, CDbl(Salvata("totale")))
                Assert.Equal(42, CInt(NT.Sistema.Tabella("SELECT countervalue FROM so_counters WHERE gguid=@p0", Contatore).Rows(0)(0)))
                ' The list is read again: the saved row keeps its number.
                Assert.Equal({"42"}, Colonna(T, "numero"))
                ' On the saved row, a file loaded and deleted before a save leaves the row without a file.
                T.VistaGriglia.FocusedRowHandle = 0
                ' In the grid, the file field "allegato" appears as the column "file_allegato".
                T.VistaGriglia.FocusedColumn = T.VistaGriglia.Columns("file_allegato")
                ' Loading a file, which opens the file dialog, and deleting it before any save
                ' must leave neither a value nor a lo_file record.
                For Each Verbo In {"CARICAFILE", "CANCELLAFILE"}
                    DB.PremoBottonePOPDaGriglia(Nothing, New DevExpress.XtraBars.ItemClickEventArgs(New DevExpress.XtraBars.BarButtonItem With {.Tag = New Object() {Verbo, T.VistaGriglia}}, Nothing))
                Next
                Bottone(T, "SALVA").PerformClick()
                Assert.Equal("", NT.Sistema.Tabella("SELECT allegato FROM attivita").Rows(0)(0).ToString)
                Assert.Equal(0, NT.Sistema.Tabella("SELECT gguidrif FROM lo_file").Rows.Count)
                ' A row deleted from the list goes to the bin when saved.
                T.VistaGriglia.FocusedRowHandle = 0
                ' Deletion is a soft delete: after the save the list is empty, but the row stays
                ' in attivita with eli set to 1.
                T.BottoneElimina.PerformClick()
                Bottone(T, "SALVA").PerformClick()
                Assert.Empty(Colonna(T, "numero"))
                Assert.Equal(1, CInt(NT.Sistema.Tabella("SELECT eli FROM attivita").Rows(0)(0)))
            End Sub)
        ' The file dialog opened by CARICAFILE is answered with the temporary file.
        P.Add(FinestraFile, Sub(f) ScegliFile(f, Allegato))
        Esegui(P)
    End Sub

End Class
