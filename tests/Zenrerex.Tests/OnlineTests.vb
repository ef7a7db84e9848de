Imports System.Net
Imports System.Net.Sockets
Imports DevExpress.XtraBars.Alerter
Imports Newtonsoft.Json.Linq

' The online services: each test starts the server stand-in (stubs/Server) on a free
' loopback port with a data folder of its own, and ZENREREX_SERVER points the program at it.
Public Class OnlineTests

    ''' <summary>The repository: the test output is tests/Zenrerex.Tests/bin/Debug/net48/.</summary>
    Private Shared ReadOnly Radice As String = Path.GetFullPath(Path.Combine(Cartella, "..", "..", "..", "..", ".."))

    ''' <summary>The server stand-in as built by the solution, run as a child process until admin_stop.</summary>
    Private Class CServer
        Implements IDisposable
        ''' <summary>
        ''' A new folder under the temp path for each server, named after a GUID so that runs cannot
        ''' share it; Dispose deletes it.
        ''' </summary>
        Public ReadOnly Dati As String = Path.Combine(Path.GetTempPath(), "zsrv" & Guid.NewGuid.ToString("N"))
        Public ReadOnly Indirizzo As String
        Private ReadOnly Processo As Process

        ''' <summary>
        ''' Picks a free port, starts the server under mono with that port and the data folder, and
        ''' waits for a line beginning with READY on the server's output. Only then does it point
        ''' the program at the server through ZENREREX_SERVER.
        ''' </summary>
        Public Sub New()
            ' Port 0 lets the system choose a free loopback port; the listener is stopped at once
            ' so the child process can bind that port.
            Dim Libera As New TcpListener(IPAddress.Loopback, 0)
            Libera.Start()
            Dim Porta As Integer = CType(Libera.LocalEndpoint, IPEndPoint).Port
            Libera.Stop()
            Indirizzo = "http://127.0.0.1:" & Porta
            ' The updates subfolder is made before the start, because the update test writes its
            ' packages there.
            Directory.CreateDirectory(Path.Combine(Dati, "updates"))
            Dim Exe As String = Path.Combine(Radice, "stubs", "Server", "bin", "Debug", "net48", "Server.exe")
            ' Both paths are quoted so they may contain spaces; output redirection, which the
            ' framework allows only with UseShellExecute False, is what lets the READY line be
            ' read.
            Processo = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & Exe & """ --port " & Porta & " --data """ & Dati & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}}
            Dim Pronto As New Threading.ManualResetEvent(False)
            AddHandler Processo.OutputDataReceived, Sub(s, e)
                                                        ' Data is Nothing when the output stream closes,
                                                        ' hence the check before StartsWith.
                                                        If e.Data IsNot Nothing AndAlso e.Data.StartsWith("READY") Then Pronto.Set()
                                                    End Sub
            Processo.Start()
            ' The handler runs once per line on another thread, so the event object carries the
            ' signal back to this thread.
            Processo.BeginOutputReadLine()
            ' Waits up to 30 seconds; on a timeout the child is killed so it does not outlive the
            ' test, and the exception names the path of the exe.
            If Not Pronto.WaitOne(30000) Then
                Processo.Kill()
                Throw New TimeoutException("The server stand-in did not start: " & Exe)
            End If
            ' The variable is set for the whole test process, so every later start of the program
            ' in this process uses the server until Dispose resets it.
            Environment.SetEnvironmentVariable("ZENREREX_SERVER", Indirizzo)
        End Sub

        ''' <summary>An action of the stand-in, POST of Corpo when given.</summary>
        Public Function Chiama(Azione As String, Optional Corpo As JObject = Nothing) As JObject
            ' With no body the request is a GET, and with one it is a POST of the JSON text; the
            ' reply must be JSON either way, or Parse throws.
            Using W As New WebClient
                Dim Url As String = Indirizzo & "/_master/?action=" & Azione
                Return JObject.Parse(If(Corpo Is Nothing, W.DownloadString(Url), W.UploadString(Url, Corpo.ToString)))
            End Using
        End Function

        ''' <summary>The lines of a record of the data folder, once there is one (within 10 s).</summary>
        Public Function Registro(Nome As String) As List(Of JObject)
            Dim Percorso As String = Path.Combine(Dati, Nome)
            ' The server writes the file on its own, so this waits up to 10 seconds for the file
            ' to exist with at least one line; the wait's result is ignored, and a file that is
            ' still missing yields an empty list.
            Attendi(Function() File.Exists(Percorso) AndAlso File.ReadAllLines(Percorso).Length > 0, 10)
            ' Each line is parsed as a separate JSON object.
            Return If(File.Exists(Percorso), File.ReadAllLines(Percorso).Select(Function(r) JObject.Parse(r)).ToList, New List(Of JObject))
        End Function

        ''' <summary>
        ''' Asks the server to stop through admin_stop and ignores a WebException from that call. It
        ''' gives the process 10 seconds to exit before killing it, then repoints the variable and
        ''' deletes the data folder.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Chiama("admin_stop")
            Catch ex As WebException
            End Try
            If Not Processo.WaitForExit(10000) Then Processo.Kill()
            ' Points the variable at port 9 on loopback rather than leaving the address of the
            ' stopped server.
            Environment.SetEnvironmentVariable("ZENREREX_SERVER", "http://127.0.0.1:9")
            Directory.Delete(Dati, True)
        End Sub
    End Class

    ''' <summary>
    ''' Polls Condizione every 200 ms until it holds or Secondi have passed, then evaluates it once
    ''' more for the result, so a condition that comes true right at the limit still counts; 10
    ''' seconds allows about 50 polls.
    ''' </summary>
    Private Shared Function Attendi(Condizione As Func(Of Boolean), Secondi As Integer) As Boolean
        Dim Limite = Now.AddSeconds(Secondi)
        Do Until Condizione() OrElse Now > Limite
            Threading.Thread.Sleep(200)
        Loop
        Return Condizione()
    End Function

    ''' <summary>
    ''' A click on an alert, as the user can give it: once FMain's Load is over (its Shown raised) and
    ''' no question is open, since FMain_Load may still hold one (the test host's command line taken as
    ''' a package to open, answered No), whose modal loop keeps the alert from the user.
    ''' </summary>
    Private Shared Sub Clic(f As Form)
        ' A Forms timer ticks on the UI thread every 100 ms, so the click arrives between turns of
        ' the message loop, as a real click would.
        Dim Attesa As New Timer With {.Interval = 100}
        AddHandler Attesa.Tick, Sub()
                                    ' shown_raised is a non-public field of Form, read through
                                    ' reflection on FM; while it is False, or while any FMessaggio
                                    ' is open, the tick returns and waits for the next one.
                                    If Not CBool(GetType(Form).GetField("shown_raised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(FM)) OrElse Application.OpenForms.OfType(Of FMessaggio).Any Then Exit Sub
                                    ' The timer is disposed before the click, so it cannot fire
                                    ' again while the click's handler runs.
                                    Attesa.Dispose()
                                    ' Invokes the protected OnClick directly, which raises the
                                    ' alert's Click event without a mouse.
                                    GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
                                End Sub
        Attesa.Start()
    End Sub

    ''' <summary>
    ''' Runs in two stages. An in-process run downloads version 6 from the server into tempupdate,
    ''' then a separate mono process, started in a copied program folder, hands over to UPOK and
    ''' installs the update.
    ''' </summary>
    <Fact>
    Public Sub UpdateIsDownloadedThenInstalledThroughUPOK()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione())
        Azzera_Globali()
        Dim Altrove As String = Path.Combine(Path.GetTempPath(), "zupd" & Guid.NewGuid.ToString("N"))
        Dim Programma As String = Path.Combine(Altrove, "zenrerex")
        Dim TempUpdate As String = Path.Combine(Cartella, "tempupdate")
        Try
            Using S As New CServer
                ' Version 6 for every language (the new exe is a copy of this one), and 9 for another language only.
                Using Zip As New Ionic.Zip.ZipFile
                    Zip.AddEntry("zenrerex.ol1", File.ReadAllBytes(Path.Combine(Cartella, "zenrerex.exe")))
                    ' The manifest names the file to replace, its version V and a description D;
                    ' the install writes D to DESCUPDATE.txt and the version to VERS.TXT, both
                    ' checked at the end.
                    Zip.AddEntry("manifest.txt", "{""PACK"":[{""NF"":""zenrerex.exe"",""V"":""6"",""D"":""nuova versione""}]}")
                    Zip.Save(Path.Combine(S.Dati, "updates", "ZENREREX_XX_6.PKNIOS4"))
                End Using
                ' Empty TXT files sit beside the package for version 6 under XX and version 9
                ' under QQ; the files found in tempupdate below show that only version 6 is taken.
                File.WriteAllText(Path.Combine(S.Dati, "updates", "ZENREREX_XX_6.TXT"), "")
                File.WriteAllText(Path.Combine(S.Dati, "updates", "ZENREREX_QQ_9.TXT"), "")
                Dim Avviso As String = Nothing
                ' The second run: the splash waits for the download and then logs in, the alert's
                ' text is kept and the alert clicked, and the main window closes.
                Esegui(New Dictionary(Of Type, Action(Of Form)) From {
                    {GetType(FSplash), Sub(f)
                                           ' Main starts the update check before the splash.
                                           Assert.True(Attendi(Function() PresenzaAggiornamentiEXE, 60), "no update downloaded")
                                           Accedi(f)
                                       End Sub},
                    {GetType(AlertForm), Sub(f)
                                             ' The alert offers to close the program.
                                             Avviso = f.Text
                                             Clic(f)
                                         End Sub},
                    {GetType(FMain), Sub(f) f.Close()}})
                Assert.Equal(NT.TR("UPDATEPROGRAM"), Avviso)
                ' Ordinal order puts uppercase before lowercase, so VERS_6.TXT comes first; the
                ' package was unpacked alongside a marker for its version.
                Assert.Equal({"VERS_6.TXT", "manifest.txt", "zenrerex.ol1"}, Directory.GetFiles(TempUpdate).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) x, StringComparer.Ordinal))

                ' The next start, in a program folder of its own: zenrerex hands over to UPOK, which puts
                ' the new exe in place and starts it; that one installs the update.
                Copia(Path.Combine(Radice, "002_Zenrerex", "src", "bin", "zenrerex"), Programma)
                Copia(TempUpdate, Path.Combine(Programma, "tempupdate"))
                Dim Vers As String = Path.Combine(Programma, "VERS.TXT")
                ' Started as a separate process whose working directory is the copy, so it finds
                ' the copied tempupdate; disposing the Process object leaves that process running.
                Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Programma, "zenrerex.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = Programma}).Dispose()
                ' Allows up to 120 seconds for the handover and the install; VERS.TXT holding '6'
                ' marks the install as done.
                Assert.True(Attendi(Function() File.Exists(Vers) AndAlso File.ReadAllText(Vers) = "6", 120), "VERS.TXT does not hold 6")
                Assert.Equal("nuova versione", File.ReadAllText(Path.Combine(Programma, "DESCUPDATE.txt")))
                ' The replaced exe is kept exactly once somewhere under oldversions.
                Assert.Single(Directory.GetFiles(Path.Combine(Programma, "oldversions"), "zenrerex.exe", SearchOption.AllDirectories))
                ' tempupdate is emptied once the update is installed.
                Assert.Empty(Directory.GetFiles(Path.Combine(Programma, "tempupdate")))
            End Using
        Finally
            ' The program started from the copy waits at its first-run window.
            For Each Id As String In Directory.GetDirectories("/proc").Select(Function(d) Path.GetFileName(d)).Where(Function(d) IsNumeric(d))
                Try
                    ' Every process whose command line contains the copied folder is killed; a
                    ' process may exit during the scan, so any error for one of them is skipped.
                    If File.ReadAllText("/proc/" & Id & "/cmdline").Contains(Programma) Then Process.GetProcessById(CInt(Id)).Kill()
                Catch ex As Exception
                End Try
            Next
            ' Left here, the update would hand the next start in this folder over to UPOK.
            If Directory.Exists(TempUpdate) Then Directory.Delete(TempUpdate, True)
            ' The flag is reset so that a later test's start does not see a download.
            PresenzaAggiornamentiEXE = False
            If Directory.Exists(Altrove) Then Directory.Delete(Altrove, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the files, then each subfolder recursively; File.Copy without overwrite throws if a
    ''' target file exists, so the target must be new.
    ''' </summary>
    Private Shared Sub Copia(Da As String, A As String)
        Directory.CreateDirectory(A)
        For Each f In Directory.GetFiles(Da)
            File.Copy(f, Path.Combine(A, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(Da)
            Copia(d, Path.Combine(A, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>
    ''' One run with a server up: the start is logged as statistics, and a real error raised during
    ''' the run is reported when the program closes.
    ''' </summary>
    <Fact>
    Public Sub StartStatisticsAndClosingErrorReportReachTheServer()
        Azzera()
        Using S As New CServer
            Esegui(AvvioTests.PrimaInstallazione(Sub(fm)
                                                     Assert.True(DB.CreaTabella("clienti", NT.Sistema, Errore, False), Errore.MessaggioErrore)
                                                     ' A real error (the table is there): queued for the report sent on closing.
                                                     Assert.False(DB.CreaTabella("clienti", NT.Sistema, Errore, False))
                                                 End Sub))
            ' Single requires exactly one logged event for the one start.
            Dim Avvio = S.Registro("stats.log").Single
            Assert.Equal("open", Avvio.Value(Of String)("event"))
            Assert.Equal("zenrerex", Avvio.Value(Of String)("system"))
            Assert.Equal(NT.Sistema.Seme, Avvio.Value(Of String)("seed"))
            Assert.Equal(NT.IDAnonimo, Avvio.Value(Of String)("ida"))
            Dim Rapporto = S.Registro("errors.log").Single
            ' E017A is the code CreaTabella gives for a table that already exists; the message
            ' ends with that code, the translated text and the table's name.
            Assert.Equal("E017A", Rapporto.Value(Of String)("error_code"))
            Assert.Equal(NT.IDAnonimo, Rapporto.Value(Of String)("ida"))
            Assert.EndsWith("E017A - " & NT.TR("TABLEALREADYEXIST") & " clienti", Rapporto.Value(Of String)("error_message"))
        End Using
    End Sub

    ''' <summary>
    ''' A first run adds five records; a second run must show the free-version alert, open the
    ''' purchase window from it, and close with no licence set.
    ''' </summary>
    <Fact>
    Public Sub FreeVersionAlertOpensThePurchaseWindowAndTheProgramStaysFree()
        Azzera()
        Using S As New CServer
            ' Five records of the ten of the free version: the next start warns.
            Esegui(AvvioTests.PrimaInstallazione(Sub(fm)
                                                     Assert.True(DB.CreaTabella("clienti", NT.Sistema, Errore, False), Errore.MessaggioErrore)
                                                     For i As Integer = 1 To 5
                                                         ' Records are inserted with plain SQL, so only the
                                                         ' row count matters.
                                                         Assert.True(NT.Sistema.EseguiSQL("INSERT INTO clienti (gguid) VALUES ('c" & i & "')", Errore, "T"), Errore.MessaggioErrore)
                                                     Next
                                                 End Sub))
            Azzera_Globali()
            Dim Avviso As String = Nothing, Offerte As Boolean = False, Titolo As String = Nothing
            Esegui(New Dictionary(Of Type, Action(Of Form)) From {
                {GetType(FSplash), AddressOf Accedi},
                {GetType(AlertForm), Sub(f)
                                         Avviso = f.Text
                                         Clic(f)
                                     End Sub},
                {GetType(FVendita), Sub(f)
                                        Dim V = CType(f, FVendita)
                                        ' Both purchase offers must be visible.
                                        Offerte = V.SimpleButton1.Visible And V.SimpleButton2.Visible
                                        ' An order goes to the browser; nothing is paid here.
                                        V.SimpleButton2.PerformClick()
                                        V.SimpleButton6.PerformClick()
                                    End Sub},
                {GetType(FMain), Sub(f)
                                     Titolo = f.Text
                                     f.Close()
                                 End Sub}})
            Assert.Equal(NT.TR("FREEVERSION"), Avviso)
            Assert.True(Offerte)
            ' Neither licence flag is set, and the window title still carries the free marker.
            Assert.False(NT.VersioneStandard Or NT.VersionePro)
            Assert.Contains("[FREE]", Titolo)
        End Using
    End Sub

    ''' <summary>
    ''' Creates an account on the server, then logs in from the account page: first with a wrong
    ''' password, then with the right one. It checks what the accounts file and the page hold
    ''' afterwards.
    ''' </summary>
    <Fact>
    Public Sub AccountLoginOpensTheAccountPageWithWhatTheServerHolds()
        Azzera()
        Using S As New CServer
            ' admin_account creates the account with 30 assistance minutes and one item and
            ' returns the user's token, which is compared later with the one the accounts file
            ' stores.
            Dim Token As String = S.Chiama("admin_account", JObject.Parse("{""user_mail"":""mario@negozio.test"",""password"":""online"",""assistenza_minuti"":30,""items"":[{""type"":0,""name"":""Vendite"",""description"":""copia"",""date"":""2024-05-01""}]}"))("user").Value(Of String)("token")
            Dim Rifiuto As String = Nothing, Righe As DataTable = Nothing, Intestazione As String = Nothing
            Dim Passi = AvvioTests.PrimaInstallazione(Sub(fm)
                                                          fm.ApriMyIxrirex()
                                                          Righe = fm.PaginaMyIxrirex.CTabella1.TabellaDati
                                                          Intestazione = fm.PaginaMyIxrirex.LabelControl1.Text
                                                      End Sub)
            ' Added to the steps so that the login window, opened by ApriMyIxrirex, is driven when
            ' it appears; the refusal text and the unconfirmed state are captured before the right
            ' password is typed.
            Passi.Add(GetType(FLoginServer), Sub(f)
                                                 Dim L = CType(f, FLoginServer)
                                                 L.TextEdit1.Text = "mario@negozio.test"
                                                 L.TextEdit2.Text = "sbagliata"
                                                 L.SimpleButton1.PerformClick()
                                                 Rifiuto = L.LabelControl3.Text
                                                 Assert.False(L.UtenteConfermato)
                                                 L.TextEdit2.Text = "online"
                                                 L.SimpleButton1.PerformClick()
                                             End Sub)
            Esegui(Passi)
            Assert.Equal(NT.TR("WRONGUSERPASSWORD"), Rifiuto)
            ' Read from the accounts file after the run, so the token and mail from the login must
            ' have been saved there.
            Dim Conto = NT.CaricaSettaggiMCP(NT.CNMCP, Errore)("negozio")
            Assert.True(Conto.UtenteRegistrato)
            Assert.Equal(Token, Conto.TokenAccount)
            Assert.Equal("mario@negozio.test", Conto.MailAccount)
            ' The header shows the assistance minutes set on the server.
            Assert.Contains("30", Intestazione)
            ' The first column is the item's type mapped through TipiMyIxrirex, type 0 here; name,
            ' description and date follow as the server sent them.
            Assert.Equal({DB.TipiMyIxrirex(0), "Vendite", "copia", "2024-05-01"}, Righe.Rows.Cast(Of DataRow).Single.ItemArray.Take(4))
        End Using
    End Sub

    <Fact>
    Public Sub StorePageListsTheServersAddOnsAfterAFailedLoad()
        Azzera()
        Using S As New CServer
            ' A store.json that can't be read: the server answers an error (500) once.
            Dim Negozio As String = Path.Combine(S.Dati, "store.json")
            File.WriteAllText(Negozio, "{")
            Dim Righe As DataTable = Nothing, Messaggio As String = Nothing
            Esegui(AvvioTests.PrimaInstallazione(Sub(fm)
                                                     ' The item is found in TileNavPane2's Items at the
                                                     ' index NavButton15 has among its Buttons.
                                                     Dim Pulsante As ToolStripItem = fm.TileNavPane2.Items(fm.TileNavPane2.Buttons.IndexOf(fm.NavButton15))
                                                     Pulsante.PerformClick()
                                                     ' After the failed load NavButton2's caption carries
                                                     ' the error, which must include the status 500.
                                                     Messaggio = fm.NavButton2.Caption
                                                     ' The file is replaced with a valid one between the
                                                     ' two clicks, so the second click must load the
                                                     ' store again rather than keep the failed page.
                                                     File.WriteAllText(Negozio, "{""items"":[{""type"":1,""name"":""Magazzino"",""description"":""scorte"",""price"":""49 EUR""}]}")
                                                     Pulsante.PerformClick()
                                                     Righe = CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CPaginaStore).CTabella1.TabellaDati
                                                 End Sub))
            Assert.Contains("500", Messaggio)
            ' The row maps type 1 through TipiMyIxrirex, followed by the name, description and
            ' price from the file.
            Assert.Equal({DB.TipiMyIxrirex(1), "Magazzino", "scorte", "49 EUR"}, Righe.Rows.Cast(Of DataRow).Single.ItemArray.Take(4))
        End Using
    End Sub

End Class
