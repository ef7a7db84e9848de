Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraVerticalGrid
Imports Newtonsoft.Json.Linq

' The record card: opened from the main window, filled through its own controls, saved,
' reopened, changed and deleted through the program's own save and delete paths.
Public Class SchedaTests

    ''' <summary>The table "clienti" (nome required, eta, doppio, nascita, a list stato, an image foto) with the sub-table "note".</summary>
    Friend Shared Sub CreaClienti()
        Dim S As CSistema = NT.Sistema
        Assert.True(DB.CreaTabella("clienti", S, Errore, False) AndAlso DB.CreaTabella("note", S, Errore, False), Errore.MessaggioErrore)
        Dim Lista As String = DB.CreaLista(S, "stati", Errore)
        For Each C In {New CDati.CCampo(CDati.TipoCampo.Testo, "clienti", "nome", "Nome") With {.Obbligatorio = True},
                       New CDati.CCampo(CDati.TipoCampo.NumeroIntero, "clienti", "eta", "Eta"),
                       New CDati.CCampo(CDati.TipoCampo.NumeroVirgola, "clienti", "doppio", "Doppio"),
                       New CDati.CCampo(CDati.TipoCampo.Data, "clienti", "nascita", "Nascita"),
                       New CDati.CCampo(CDati.TipoCampo.Elenco, "clienti", "stato", "Stato"),
                       New CDati.CCampo(CDati.TipoCampo.Immagine, "clienti", "foto", "Foto"),
                       New CDati.CCampo(CDati.TipoCampo.Testo, "note", "testo", "Testo")}
            C.Editabile = DB.PermessoTotale : C.Visualizzabile = DB.PermessoTotale : C.VisualizzaColonna = True
            If C.NomeCampo = "stato" Then C.Parametri("glist") = Lista
            Assert.True(DB.SalvaCampo(C, S, Errore), Errore.MessaggioErrore)
        Next
        Assert.True(DB.SalvaParametriTabella("clienti", New Dictionary(Of String, Object) From {{"additionals_tables", New JArray("note")}}, S, Errore), Errore.MessaggioErrore)
        Assert.True(DB.CaricaTabelleBase(S, Errore), Errore.MessaggioErrore)
    End Sub

    ''' <summary>A card of clienti as the main window opens it (FMain.AggiungiDettaglio): new for "", else the record.</summary>
    Friend Shared Function Apri(GGUID As String) As CDettaglioMobile
        Dim D = FM.AggiungiDettaglio(Nothing, GGUID, New CDati.CModulo With {.NomeTabella = "clienti"}, Nothing, Nothing, Errore)
        Assert.True(TypeOf D Is CDettaglioMobile, Errore.MessaggioErrore)
        Return D
    End Function

    Friend Shared Function Riga(D As IDettaglio, Campo As String) As CRigaVerticale
        Return CType(D.ElencoCampi(Campo).Controllo, CRigaVerticale)
    End Function

    ''' <summary>Types a value into a field's row of the card's grid, as its editor posts it.</summary>
    Friend Shared Sub Scrivi(D As IDettaglio, Campo As String, Valore As Object)
        Dim R = Riga(D, Campo).Riga
        R.Grid.SetCellValue(R, 0, Valore)
    End Sub

    ''' <summary>Presses a button of the editor a row of a vertical grid opens.</summary>
    Friend Shared Sub Premi(R As Rows.BaseRow, Tipo As ButtonPredefines)
        Dim Griglia As VGridControl = R.Grid
        Griglia.FocusedRow = R
        Griglia.ShowEditor()
        Dim Ed As ButtonEdit = Griglia.ActiveEditor
        Dim i As Integer = Ed.Properties.Buttons.Cast(Of EditorButton).Where(Function(B) B.Visible).ToList.FindIndex(Function(B) B.Kind = Tipo)
        CType(Ed.Controls.OfType(Of FlowLayoutPanel).First.Controls(i), Button).PerformClick()
    End Sub

    Private Shared Iterator Function Controlli(C As Control) As IEnumerable(Of Control)
        For Each X As Control In C.Controls
            Yield X
            For Each Y In Controlli(X)
                Yield Y
            Next
        Next
    End Function

    <Fact>
    Public Sub ARecordIsFilledSavedReopenedChangedAndDeleted()
        Azzera()
        Dim Foto As String = Path.Combine(Path.GetTempPath, "zenrerex_foto.png")
        Using B As New Bitmap(40, 30)
            Graphics.FromImage(B).Clear(Color.Red)
            B.Save(Foto, Imaging.ImageFormat.Png)
        End Using
        Dim Passi = AvvioTests.PrimaInstallazione(
            Sub(fm)
                CreaClienti()
                ' A tree field in note, of the tree Reparti.
                Dim Radice As String = Guid.NewGuid.ToString
                Dim Reparto As New CDati.CCampo(CDati.TipoCampo.Albero, "note", "reparto", "Reparto") With {.Editabile = DB.PermessoTotale, .Visualizzabile = DB.PermessoTotale, .VisualizzaColonna = True}
                Reparto.Parametri("TREE") = Radice
                Assert.True(COpzioni.InserisciRiga("so_trees", New Dictionary(Of String, Object) From {{"gguid", Radice}, {"nodename", "Reparti"}, {"root", 1}}, Errore, "T5") AndAlso
                            DB.SalvaCampo(Reparto, NT.Sistema, Errore) AndAlso DB.CaricaTabelleBase(NT.Sistema, Errore), Errore.MessaggioErrore)
                Dim D = Apri("")
                ' A required field left empty: the save is refused with the code's own message.
                D.BottoneSalva.PerformClick()
                Assert.Equal(NT.TR("FIELDOBBLIGATORYNO") & "(Nome)", D.LabelStato.Text)
                Assert.Equal("", D.GGUID)
                Scrivi(D, "nome", "Mario")
                Scrivi(D, "eta", 21D)
                Scrivi(D, "nascita", New Date(2000, 1, 2))
                ' A new value of the list: its + button asks for it (FInputBox), adds it to the list and picks it.
                Premi(Riga(D, "stato").Riga, ButtonPredefines.Plus)
                Dim Note As CTabella = D.TabelleAggiuntive("note")
                Note.BottoneAggiungi.PerformClick()
                Note.VistaGriglia.SetRowCellValue(Note.VistaGriglia.FocusedRowHandle, "testo", "prima riga")
                Note.VistaGriglia.GetDataRow(Note.VistaGriglia.FocusedRowHandle)("gguid_reparto") = Radice
                Dim Immagine As CImmagine = D.ElencoCampi("foto").Controllo
                CType(Controlli(Immagine.TextEdit1).OfType(Of Button).First(Function(B) B.Tag Is Immagine.TextEdit1.Properties.ContextButtons(0)), Button).PerformClick()
                Assert.True(D.MODATT)
                ' Two assigned users (ids separated by "|"): the note row is stamped with both.
                D.ElencoCampi("uta").ValoreCampo = "1|2"
                D.BottoneSalva.PerformClick()
                Assert.Equal(NT.TR("SAVECOMPLETE"), D.LabelStato.Text)
                Assert.Equal("1|2", NT.Sistema.Tabella("SELECT uta FROM note").Rows(0)(0))
                Dim G As String = D.GGUID
                D.BottoneChiudi.PerformClick()
                Assert.Empty(FormAttivi)

                ' Reopened: the same values.
                D = Apri(G)
                Assert.Equal("Mario", Riga(D, "nome")(True))
                Assert.Equal(21, CInt(D.ElencoCampi("eta").ValoreCampo))
                Assert.Equal(New Date(2000, 1, 2), CDate(D.ElencoCampi("nascita").ValoreCampo))
                Assert.Equal("chiuso", Riga(D, "stato")(True))
                Assert.Equal({"prima riga"}, D.TabelleAggiuntive("note").TabellaDati.Rows.Cast(Of DataRow).Select(Function(R) R("testo")))
                Assert.Equal(New Size(40, 30), CType(D.ElencoCampi("foto").Controllo, CImmagine).TextEdit1.Image.Size)

                ' Duplicated as the card's DUPLICA action does (offered with a Pro licence only): the copy has the note row.
                Dim Copia = NT.DuplicaDettaglio(D, "clienti", "", Errore)
                Assert.True(Copia IsNot Nothing, Errore.MessaggioErrore)
                Assert.Equal({"prima riga"}, Copia.TabelleAggiuntive("note").TabellaDati.Rows.Cast(Of DataRow).Select(Function(R) R("testo")))

                ' The note row copied and pasted from its right-click menu: the new row keeps its tree node.
                Note = D.TabelleAggiuntive("note")
                For Each Verbo In {"COPIARIGHETABELLA", "INCOLLARIGHETABELLA"}
                    NT.ClickDestroRigaDettaglioTabella(Note, Note.TabellaDati.Rows(0), Nothing)
                    Dim V = fm.BM.Items.Cast(Of DevExpress.XtraBars.BarItem).Last(Function(I) TypeOf I.Tag Is Object() AndAlso Verbo.Equals(CType(I.Tag, Object())(1)))
                    NT.PremoBottonePOPDettaglio(V, New DevExpress.XtraBars.ItemClickEventArgs(V, Nothing))
                Next
                Assert.Equal({Radice, Radice}, Note.TabellaDati.Rows.Cast(Of DataRow).Select(Function(R) R("gguid_reparto").ToString))

                ' Changed, and its window closed: it asks whether to save (yes).
                Scrivi(D, "nome", "Luigi")
                D.FORMD.Close()
                Assert.Empty(FormAttivi)
                Assert.Equal("Luigi", NT.Sistema.Tabella("SELECT nome FROM clienti WHERE gguid='" & G & "'").Rows(0)(0))
                D = Apri(G)

                ' Deleted through the card's actions (delete for good, confirmed).
                D.BottoneAzioni.PerformClick()
                Dim Voce = fm.BM.Items.Cast(Of DevExpress.XtraBars.BarItem).First(Function(V) TypeOf V.Tag Is Object() AndAlso CType(V.Tag, Object()).Length > 1 AndAlso Equals(CType(V.Tag, Object())(1), "ELIMINADEFINITIVAMENTE"))
                NT.PremoBottonePOPDettaglio(fm.BM, New DevExpress.XtraBars.ItemClickEventArgs(Voce, Nothing))
                Assert.Empty(FormAttivi)
                Assert.Equal(0, NT.Sistema.Tabella("SELECT gguid FROM clienti").Rows.Count)
                Assert.Equal(0, NT.Sistema.Tabella("SELECT gguid FROM note").Rows.Count)
                Assert.Equal(0, NT.Sistema.Tabella("SELECT gguidrif FROM lo_file").Rows.Count)
            End Sub)
        Passi.Add(GetType(FInputBox), Sub(f)
                                          CType(f, FInputBox).TextEdit1.Text = "chiuso"
                                          CType(f, FInputBox).SimpleButton1.PerformClick()
                                      End Sub)
        Passi.Add(GetType(FMessaggio), Sub(f)
                                           Dim M = CType(f, FMessaggio)
                                           If M.LabelControl1.Text = NT.TR("SAVE?") Then M.SimpleButton1.PerformClick() Else M.Close()
                                       End Sub)
        Passi.Add(FinestraFile, Sub(f) ScegliFile(f, Foto))
        Esegui(Passi)
    End Sub

    <Fact>
    Public Sub ANewCardOfATableWithAPictureIsListedAtOnceWhenSaved()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                ModuloDiProva.Crea(CDati.TipoModulo.Anagrafica, ModuloDiProva.Campo(CDati.TipoCampo.Testo, "nome"), ModuloDiProva.Campo(CDati.TipoCampo.Immagine, "foto"))
                Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
                Dim Pagina = CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CAnagrafica)
                Pagina.BottoneNuovo.PerformClick()
                Dim D = CType(MMain.FormAttivi.Single().Controls(0), CDettaglioMobile)
                Scrivi(D, "nome", "Rossi")
                D.BottoneSalva.PerformClick()
                Assert.Equal(NT.TR("SAVECOMPLETE"), D.LabelStato.Text)
                Assert.Equal({"Rossi"}, Pagina.Tabella.TabellaDati.Rows.Cast(Of DataRow).Select(Function(R) R("nome").ToString))
                D.FORMD.Close()
            End Sub))
    End Sub

End Class
