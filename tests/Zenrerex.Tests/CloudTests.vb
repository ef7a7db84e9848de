Imports Newtonsoft.Json.Linq

' Cloud databases, through the server stand-in (stubs/Server) run as a child process on a
' free port of this machine. Two installations of the program: the harness has one program folder, so
' each installation's Data\ (its accounts in MCP.mdb and its copy of the databases) is set aside and
' put back in turn; each runs the program through MMain.Main with its own account and files.
Public Class CloudTests

    Private Shared Server As Process
    Private Shared Indirizzo, DatiServer As String
    ''' <summary>What the next sign-in window and value dialog are answered with.</summary>
    Private Shared Mail, Password As String
    Private Shared ReadOnly Risposte As New Dictionary(Of String, Object)
    ''' <summary>The limits that the program showed (FSpaziofinito).</summary>
    Private Shared ReadOnly Limiti As New List(Of FSpaziofinito.TipoFinito)

    Private Shared Sub AvviaServer()
        Dim L As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        L.Start()
        Dim Porta As Integer = CType(L.LocalEndpoint, Net.IPEndPoint).Port
        L.Stop()
        DatiServer = Path.Combine(Path.GetTempPath, "zenrerex_server_" & Guid.NewGuid.ToString("N"))
        Dim Exe As String = Path.GetFullPath(Path.Combine(Cartella, "..", "..", "..", "..", "..", "stubs", "Server", "bin", "Debug", "net48", "Server.exe"))
        Dim Pronto As New Threading.ManualResetEventSlim
        Server = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & Exe & """ --port " & Porta & " --data """ & DatiServer & """ --account titolare@example.test:chiave") With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler Server.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing AndAlso e.Data.StartsWith("READY") Then Pronto.Set()
        Server.Start()
        Server.BeginOutputReadLine()
        Assert.True(Pronto.Wait(30000), "the server stand-in did not start")
        Indirizzo = "http://127.0.0.1:" & Porta
    End Sub

    Private Shared Sub FermaServer()
        Try
            Using W As New Net.WebClient
                W.DownloadString(Indirizzo & "/_master/?action=admin_stop")
            End Using
        Catch
        End Try
        If Not Server.WaitForExit(10000) Then Server.Kill()
        Directory.Delete(DatiServer, True)
    End Sub

    ''' <summary>The program folder as the installation Nome left it (a new one when it has none yet), with the server's address.</summary>
    Private Shared Sub Installazione(Nome As String, Optional Riponi As String = "")
        Dim Dati = Path.Combine(Cartella, "Data")
        If Riponi <> "" Then
            Directory.CreateDirectory(Path.Combine(DatiServer, "pc_" & Riponi))
            For Each F In Directory.GetFiles(Dati, "*.mdb")
                File.Copy(F, Path.Combine(DatiServer, "pc_" & Riponi, Path.GetFileName(F)), True)
            Next
        End If
        Azzera()
        If Directory.Exists(Path.Combine(DatiServer, "pc_" & Nome)) Then
            For Each F In Directory.GetFiles(Path.Combine(DatiServer, "pc_" & Nome))
                File.Copy(F, Path.Combine(Dati, Path.GetFileName(F)), True)
            Next
        End If
        Environment.SetEnvironmentVariable("ZENREREX_SERVER", Indirizzo)
    End Sub

    ''' <summary>The sign-in window and the value dialogs answered, every message with Yes/OK.</summary>
    Private Shared Function Risposta(Passi As Dictionary(Of Type, Action(Of Form))) As Dictionary(Of Type, Action(Of Form))
        Passi.Add(GetType(FLoginServer), Sub(f)
                                             Dim L = CType(f, FLoginServer)
                                             L.TextEdit1.Text = Mail
                                             L.TextEdit2.Text = Password
                                             L.SimpleButton1.PerformClick()
                                         End Sub)
        Passi.Add(GetType(FSceltaSuVGriglia), Sub(f)
                                                  Dim S = CType(f, FSceltaSuVGriglia)
                                                  For Each R In Risposte
                                                      S.Valore(R.Key) = R.Value
                                                  Next
                                                  S.SimpleButton1.PerformClick()
                                              End Sub)
        Passi.Add(GetType(FMessaggio), Sub(f) CType(f, FMessaggio).SimpleButton1.PerformClick())
        Passi.Add(GetType(FSpaziofinito), Sub(f)
                                              Limiti.Add(CType(f, FSpaziofinito).Tipo)
                                              f.Close()
                                          End Sub)
        Return Passi
    End Function

    Private Shared Function GGUIDMerce(Nome As String) As String
        Return NT.Sistema.Tabella("SELECT gguid FROM merci WHERE nome=@p0", Nome).Rows(0)(0).ToString
    End Function

    ''' <summary>The login opens the cloud database Cantina (downloaded the first time) for the user.</summary>
    Private Shared Sub Entra(f As Form, Utente As String, Chiave As String)
        Dim S = CType(f, FSplash)
        MMain.PacchettoDaAprire = ""
        S.ComboBoxEdit2.EditValue = "Cantina"
        S.TextEdit1.Text = Utente
        S.TextEdit2.Text = Chiave
        Assert.True(S.Accedi(), S.LabelControl6.Text)
    End Sub

    ''' <summary>The sync menu's Synchronize, whose result the status shows.</summary>
    Private Shared Sub Sincronizza(fm As FMain)
        fm.PremoBottonePOP(Nothing, PacchettiTests.Voce("SINCRONIZZA"))
        Assert.StartsWith(NT.TR("LASTSYNC"), fm.NavButton2.Caption)
    End Sub

    <Fact>
    Public Sub TwoInstallationsSyncANewCloudDatabaseOfTheAccountWithAGuestAndItTurnsLocal()
        AvviaServer()
        Try
            Dim Base As String = Nothing, Allegato As Byte() = {1, 2, 3, 4}
            ' Installation A, the owner's: a new cloud database made by the service, opened at once with its
            ' system tables; its module merci, a guest (over the plan's users another is refused) and an attachment.
            Installazione("A")
            Mail = "titolare@example.test"
            Password = "chiave"
            Risposte("NOME") = "mario"
            Risposte("PASSWORD") = "segreta"
            Dim Passi = Risposta(AvvioTests.PrimaInstallazione(
                Sub(fm)
                    fm.PremoBottonePOP(Nothing, PacchettiTests.Voce("NUOVODATABASECLOUD"))
                    Assert.True(NT.Sistema.Cloud AndAlso NT.Sistema.Etichetta = "Cantina", NT.Sistema.Etichetta)
                    Assert.True(DB.EsisteTabella("so_notifications", NT.Sistema))
                    Base = NT.Sistema.NomeSistema
                    PacchettiTests.CreaMerci()
                    fm.ApriOpzioni()
                    Risposte.Clear()
                    Risposte("NOME") = "ospite@example.test"
                    fm.PaginaOpzioni.CEditorUtenti1.PremoBottonePOP(Nothing, PacchettiTests.Voce("UTENTECLOUD"))
                    ' The guest given the admin options: so_users tells the cloud it is an admin.
                    Dim U = fm.PaginaOpzioni.CEditorUtenti1.CTabella1.VistaGriglia
                    U.SetRowCellValue(Enumerable.Range(0, U.RowCount).First(Function(h) U.GetDataRow(h)("username").ToString = "ospite@example.test"), "opzioni_admin", 1)
                    Assert.True(fm.PaginaOpzioni.CEditorUtenti1.Salva(Errore), Errore.MessaggioErrore)
                    Dim Ruoli = JObject.Parse(NT.Sistema.Tabella("SELECT [param] FROM so_users WHERE [username]='ospite@example.test'").Rows(0)(0).ToString)
                    Assert.Equal({1, 0}, {CInt(Ruoli("is_admin")), CInt(Ruoli("is_user"))})
                    Using W As New Net.WebClient
                        W.UploadString(Indirizzo & "/_master/?action=admin_cloud", New JObject From {{"db", Base}, {"users", 2}}.ToString)
                    End Using
                    Risposte("NOME") = "altro@example.test"
                    fm.PaginaOpzioni.CEditorUtenti1.PremoBottonePOP(Nothing, PacchettiTests.Voce("UTENTECLOUD"))
                    Assert.Equal(FSpaziofinito.TipoFinito.Utenti, Limiti.Single())
                    Assert.True(DB.InserisciFile(NT.Sistema, "merci", GGUIDMerce("viti"), "viti.bin", Allegato, CDati.CTEMPFile.TipoFile.File, Errore), Errore.MessaggioErrore)
                    Sincronizza(fm)
                End Sub))
            Passi.Add(GetType(FInputBox), Sub(f)
                                              CType(f, FInputBox).TextEdit1.Text = "Cantina"
                                              CType(f, FInputBox).SimpleButton1.PerformClick()
                                          End Sub)
            Esegui(Passi)
            ' The guest's password, as the cloud mailed it (to it alone).
            Dim Posta = JObject.Parse(File.ReadAllLines(Path.Combine(DatiServer, "cloud_mail.jsonl")).Single)
            Assert.Equal("ospite@example.test", Posta("to").ToString)
            ' Installation B, the guest's: signed in (My page), the options' Update lists the account's cloud database.
            Installazione("B", "A")
            Mail = Posta("to").ToString
            Password = Posta("password").ToString
            Esegui(Risposta(AvvioTests.PrimaInstallazione(
                Sub(fm)
                    fm.ApriMyIxrirex()
                    fm.ApriOpzioni()
                    fm.PaginaOpzioni.CEditorDataBase1.CTabella5.BarraBottoni.Items.Cast(Of ToolStripItem).Single(Function(B) "AGGIORNA".Equals(B.Tag)).PerformClick()
                End Sub)))
            ' Started again, its login offers the database and downloads it: A's records and attachment.
            Azzera_Globali()
            Esegui(Risposta(New Dictionary(Of Type, Action(Of Form)) From {
                {GetType(FSplash), Sub(f) Entra(f, Mail, Password)},
                {GetType(FMain), Sub(f)
                                     Assert.Equal({Base, Mail}, {NT.Sistema.NomeSistema, NT.Sistema.NomeUtente})
                                     Assert.Equal({"bulloni", "viti"}, PacchettiTests.Merci())
                                     Assert.Null(DB.RecuperaFile(NT.Sistema, "merci", GGUIDMerce("viti")))
                                     Assert.Equal(Allegato, New CSincro().ScaricaFile(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, "merci", GGUIDMerce("viti"), False, Errore))
                                     ' A record deleted and one saved here.
                                     Assert.True(DB.EliminaDefinitivamente(NT.Sistema, "merci", GGUIDMerce("bulloni"), Errore), Errore.MessaggioErrore)
                                     Assert.True(COpzioni.InserisciRiga("merci", New Dictionary(Of String, Object) From {{"nome", "dadi"}}, Errore, "C1"), Errore.MessaggioErrore)
                                     Sincronizza(CType(f, FMain))
                                     f.Close()
                                 End Sub}}))
            ' Installation A again: after a sync it sees both, and turns the database local.
            Installazione("A", "B")
            Esegui(Risposta(New Dictionary(Of Type, Action(Of Form)) From {
                {GetType(FSplash), Sub(f) Entra(f, "mario", "segreta")},
                {GetType(FMain), Sub(f)
                                     Dim fm = CType(f, FMain)
                                     Sincronizza(fm)
                                     Assert.Equal({"dadi", "viti"}, PacchettiTests.Merci())
                                     Assert.True(fm.TrasformaInLocale(Errore), Errore.MessaggioErrore)
                                     Assert.False(NT.Sistema.Cloud)
                                     Assert.False(File.Exists(Path.Combine(DatiServer, "cloud", Base & ".json")))
                                     Assert.Equal({"dadi", "viti"}, PacchettiTests.Merci())
                                     f.Close()
                                 End Sub}}))
        Finally
            FermaServer()
        End Try
    End Sub

End Class
