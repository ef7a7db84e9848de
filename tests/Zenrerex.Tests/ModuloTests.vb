' A module's page (CAnagrafica), opened through FMain's menu on a module the test makes.
Public Class ModuloTests

    <Fact>
    Public Sub MenuOpensTheModulePageWithItsRowsAndARecord()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                ModuloDiProva.Crea(CDati.TipoModulo.Anagrafica, ModuloDiProva.Campo(CDati.TipoCampo.Testo, "nome"))
                Dim Viva = ModuloDiProva.Riga(New Dictionary(Of String, Object) From {{"nome", "Rossi"}})
                ModuloDiProva.Riga(New Dictionary(Of String, Object) From {{"nome", "Verdi"}, {"arc", 1}})
                ModuloDiProva.Riga(New Dictionary(Of String, Object) From {{"nome", "Bianchi"}, {"eli", 1}})
                Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
                Dim Voce = fm.VociMenu.Single(Function(V) V.Modulo.NomeTabella = "attivita" AndAlso IsNothing(V.Padre))
                fm.SelezioneVoceMenu(Voce)
                Dim Pagina = CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CAnagrafica)
                Assert.Same(Voce, Pagina.VoceMenu)
                Assert.Equal(1, fm.ContenitoreTAB.TabPages.Count)
                ' An administrator of the free version sees the archived rows in the list, not the deleted.
                Assert.Equal({"Rossi", "Verdi"}, Pagina.Tabella.TabellaDati.Rows.Cast(Of DataRow).Select(Function(R) R("nome").ToString).OrderByDescending(Function(N) N = "Rossi"))
                ' The archives and the bin need the standard licence (or a super user): no entries for them.
                Assert.False(Voce.VisualizzaArchivi)
                Assert.False(Pagina.BottoneArchivi.Visible)
                ' The record opens in its card's window.
                Pagina.Tabella.VistaGriglia.FocusedRowHandle = 0
                Pagina.BottoneApri.PerformClick()
                Dim Finestra = MMain.FormAttivi.Single()
                Assert.Equal(Viva, CType(Finestra.Controls(0), CDettaglioMobile).GGUID)
                Finestra.Close()
            End Sub))
    End Sub

    <Fact>
    Public Sub AModuleMadeInTheOptionsIsRefusedWithoutATableThenOpensFromTheMenu()
        OpzioniTests.Inizio()
        Esegui(OpzioniTests.Passi(
            Sub(fm)
                fm.ApriOpzioni()
                Dim P = fm.PaginaOpzioni, CT = P.CEditorModuli1.CTabella1
                ' A table made after the options opened is offered when the modules' page is shown.
                Assert.True(DB.CreaTabella("attivita", NT.Sistema, Errore, False), Errore.MessaggioErrore)
                Assert.True(DB.SalvaCampo(ModuloDiProva.Campo(CDati.TipoCampo.Testo, "nome"), NT.Sistema, Errore), Errore.MessaggioErrore)
                P.XtraTabControl1.SelectedTabPage = P.XtraTabPage11
                Assert.True(CType(CT.VistaGriglia.Columns("tablename").ColumnEdit, DevExpress.XtraEditors.Repository.RepositoryItemComboBox).Items.Contains("attivita"))
                CT.BottoneAggiungi.PerformClick()
                CT.VistaGriglia.SetRowCellValue(0, "formlabel", "Attività")
                OpzioniTests.Si()
                Assert.False(fm.SalvaPagineSpeciali(Errore))
                Assert.Equal(NT.TR("SELECTTABLE") & " (Attività)", fm.NavButton2.Caption)
                CT.VistaGriglia.SetRowCellValue(0, "tablename", "attivita")
                OpzioniTests.Si()
                Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                Dim Voce = fm.VociMenu.Single(Function(V) V.Modulo.NomeTabella = "attivita" AndAlso IsNothing(V.Padre))
                fm.SelezioneVoceMenu(Voce)
                Assert.Same(Voce, CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CAnagrafica).VoceMenu)
            End Sub))
    End Sub

End Class

''' <summary>
''' A module made in the open database as the options make one: its table and fields through
''' DB.CreaTabella and DB.SalvaCampo, its so_forms row, its records.
''' </summary>
Friend Module ModuloDiProva

    Friend Function Campo(Tipo As CDati.TipoCampo, Nome As String, Optional Etichetta As String = "") As CDati.CCampo
        Return New CDati.CCampo(Nome, "attivita", Tipo) With {.EtichettaCampo = If(Etichetta = "", Nome, Etichetta), .VisualizzaColonna = True}
    End Function

    Friend Sub Crea(Tipo As CDati.TipoModulo, ParamArray Campi() As CDati.CCampo)
        Assert.True(DB.CreaTabella("attivita", NT.Sistema, Errore, False), Errore.MessaggioErrore)
        For Each C In Campi
            Assert.True(DB.SalvaCampo(C, NT.Sistema, Errore), Errore.MessaggioErrore)
        Next
        Assert.True(COpzioni.InserisciRiga("so_forms", New Dictionary(Of String, Object) From {
            {"formtype", CInt(Tipo)}, {"tablename", "attivita"}, {"displayable", DB.PermessoTotale}, {"clienttype", 1},
            {"formgroup", ""}, {"formlabel", "Attività"}, {"formicon", 0}, {"param", "{}"}, {"barbutton", 0}}, Errore, "T1"), Errore.MessaggioErrore)
        Assert.True(DB.CaricaTabelleBase(NT.Sistema, Errore), Errore.MessaggioErrore)
    End Sub

    ''' <summary>A record of the module's table; its gguid.</summary>
    Friend Function Riga(Valori As Dictionary(Of String, Object)) As String
        Dim G As String = Guid.NewGuid.ToString
        Valori("gguid") = G
        Assert.True(COpzioni.InserisciRiga("attivita", Valori, Errore, "T2"), Errore.MessaggioErrore)
        Return G
    End Function

End Module
