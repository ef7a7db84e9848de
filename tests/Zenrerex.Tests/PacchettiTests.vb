Imports DevExpress.XtraBars

' Packages: a database's structure and data exported from the main window or the database
' list, installed into a new empty database through the Help menu or the command line, and undone.
Public Class PacchettiTests

    Private Shared ReadOnly Pacchetto As String = Path.Combine(Path.GetTempPath, "zenrerex_merci.zenrerex")

    ''' <summary>The module "merci" (field nome) with the records "bulloni" and "viti", in the open database.</summary>
    Friend Shared Sub CreaMerci()
        Assert.True(DB.CreaTabella("merci", NT.Sistema, Errore, False), Errore.MessaggioErrore)
        Assert.True(DB.SalvaCampo(New CDati.CCampo(CDati.TipoCampo.Testo, "merci", "nome", "Nome") With {.VisualizzaColonna = True}, NT.Sistema, Errore), Errore.MessaggioErrore)
        Assert.True(COpzioni.InserisciRiga("so_forms", New Dictionary(Of String, Object) From {
            {"formtype", CInt(CDati.TipoModulo.Anagrafica)}, {"tablename", "merci"}, {"displayable", DB.PermessoTotale}, {"clienttype", 1},
            {"formgroup", ""}, {"formlabel", "Merci"}, {"formicon", 0}, {"param", "{}"}, {"barbutton", 0}}, Errore, "P1"), Errore.MessaggioErrore)
        For Each N In {"viti", "bulloni"}
            Assert.True(COpzioni.InserisciRiga("merci", New Dictionary(Of String, Object) From {{"nome", N}}, Errore, "P2"), Errore.MessaggioErrore)
        Next
        Assert.True(DB.CaricaTabelleBase(NT.Sistema, Errore), Errore.MessaggioErrore)
    End Sub

    ''' <summary>The names in merci, or Nothing when the database has no such table.</summary>
    Friend Shared Function Merci() As String()
        If Not DB.EsisteTabella("merci", NT.Sistema) Then Return Nothing
        Return NT.Sistema.Tabella("SELECT nome FROM merci ORDER BY nome").Rows.Cast(Of DataRow).Select(Function(R) R("nome").ToString).ToArray
    End Function

    ''' <summary>A verb of a popup menu, pressed.</summary>
    Friend Shared Function Voce(Verbo As String) As ItemClickEventArgs
        Return New ItemClickEventArgs(New BarButtonItem With {.Tag = New Object() {Verbo}}, Nothing)
    End Function

    ''' <summary>The first-run steps, with Mono's file dialogs answered with the package, and every message with Yes.</summary>
    Private Shared Function Passi(Verifica As Action(Of FMain)) As Dictionary(Of Type, Action(Of Form))
        Dim P = AvvioTests.PrimaInstallazione(Verifica)
        P.Add(FinestraFile, Sub(f) ScegliFile(f, Pacchetto))
        P.Add(GetType(FMessaggio), Sub(f) CType(f, FMessaggio).SimpleButton1.PerformClick())
        Return P
    End Function

    <Fact>
    Public Sub ExportFromTheMainWindowInstallsThroughTheHelpMenuAndTheRewindTakesItBack()
        If File.Exists(Pacchetto) Then File.Delete(Pacchetto)
        Azzera()
        Esegui(Passi(Sub(fm)
                         CreaMerci()
                         fm.PremoBottonePOP(Nothing, Voce("ESPORTASTRUTTURAEDATI"))
                     End Sub))
        Assert.True(File.Exists(Pacchetto))
        ' A new program folder: its first database is empty.
        Azzera()
        Esegui(Passi(Sub(fm)
                         Assert.Null(Merci())
                         fm.PremoBottonePOP(Nothing, Voce("INSTALLAPACCHETTO"))
                         Assert.Equal({"bulloni", "viti"}, Merci())
                         Assert.Contains(fm.Moduli, Function(M) M.NomeTabella = "merci")
                         ' The rewind: the reverse package that the install left, installed.
                         Dim Registro = Newtonsoft.Json.Linq.JArray.Parse(File.ReadAllText(NT.PercorsoRewind & NT.Sistema.NomeSistema & "\register.json"))
                         Assert.True(NT.InstallaFilePacchetto(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, Registro.Last()("NF").ToString, Errore), Errore.MessaggioErrore)
                         Assert.Null(Merci())
                         Assert.DoesNotContain(fm.Moduli, Function(M) M.NomeTabella = "merci")
                     End Sub))
    End Sub

    <Fact>
    Public Sub ExportFromTheDatabaseListInstallsFromTheCommandLineButNotTheLimits()
        If File.Exists(Pacchetto) Then File.Delete(Pacchetto)
        Azzera()
        Esegui(Passi(Sub(fm)
                         CreaMerci()
                         ' Settings travel; the free version's data limits stay the database's own.
                         NT.Sistema.LinkGuida = "guida.test"
                         NT.Sistema.LimitiDati("merci") = 1000000
                         Assert.True(NT.Sistema.SalvaSettaggiSO(Errore), Errore.MessaggioErrore)
                         fm.ApriOpzioni()
                         fm.PaginaOpzioni.CEditorDataBase1.PremoBottonePOP(Nothing, Voce("ESPORTASTRUTTURAEDATI"))
                     End Sub))
        Assert.True(File.Exists(Pacchetto))
        Azzera()
        Esegui(Passi(Nothing))
        ' The program started with the package on its command line (MMain keeps it in PacchettoDaAprire).
        Azzera_Globali()
        Dim Installato As String() = Nothing, Moduli As Boolean
        Esegui(New Dictionary(Of Type, Action(Of Form)) From {
            {GetType(FSplash), Sub(f)
                                   MMain.PacchettoDaAprire = """" & Pacchetto & """"
                                   Accedi(f)
                               End Sub},
            {GetType(FMessaggio), Sub(f) CType(f, FMessaggio).SimpleButton1.PerformClick()},
            {GetType(FMain), Sub(f)
                                 Installato = Merci()
                                 Moduli = CType(f, FMain).Moduli.Any(Function(M) M.NomeTabella = "merci")
                                 Assert.Equal("guida.test", NT.Sistema.LinkGuida)
                                 Assert.False(NT.Sistema.LimitiDati.ContainsKey("merci"))
                                 f.Close()
                             End Sub}})
        Assert.Equal({"bulloni", "viti"}, Installato)
        Assert.True(Moduli)
    End Sub

End Class
