' Entry module: it holds the program's global state and runs startup from Main. The globals are
' the shared service objects, branding and link settings, layout constants, working paths and
' first-start flags. Main reads the command line, turns on skins, builds working folders from the
' executable's location and overrides the defaults from an embedded JSON resource. It then hands
' off to the updater if update files are waiting, opens the databases and loads accounts, running
' the first-setup form when none exist. Last, it starts an update-check thread, shows the splash
' and opens FMain only if NT.Sistema was set. ScriviErrorLog and CaricaFrammentiLUA are helpers
' that depend on NT.PercorsoProgramma, which Main sets.
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports Newtonsoft.Json
Imports doneres
Imports System.Xml
Imports System.Drawing.Printing
Imports System.Threading
Imports DevExpress.UserSkins
Imports DevExpress.LookAndFeel
Imports DevExpress.Skins

Module MMain
    ''' <summary>
    ''' DB and FM stay Nothing until Main assigns them (DB after any pending update is installed, FM
    ''' after the splash), so code that runs earlier must not touch them.
    ''' </summary>
    Public DB As CDati
    Public N4 As New CZenrerex
    Public CE As New CEspressioni
    Public NT As New CPocketSell
    Public FM As FMain
    Public LUA As New CLUA


    Public NomeProgramma As String = "ZENREREX"
    ''' <summary>
    ''' Stays empty both when SEMI is missing and when it is "*"; otherwise it holds the
    ''' upper-cased, comma-split entries.
    ''' </summary>
    Public SemiCompatibili As New List(Of String)
    Public SaltaControlloGratis As Boolean = False
    Public SiglaAggiornamento As String = "ZENREREX"
    ''' <summary>
    ''' The defaults below are fallbacks: Main overwrites most of them from the settings resource,
    ''' and the Link fields get NT.IndirizzoServer as a prefix there.
    ''' </summary>
    Public EstensioneAggiornamento As String = "PKNIOS4"
    Public LinkLicenza As String = ""
    Public LinkResetPW As String = ""
    Public LinkSupporto As String = ""
    Public LinkSupportoOnLine As String = ""
    Public LinkCanaleYOUTUBE As String = ""
    Public LinkSito As String = ""
    Public DescrizioneLinkSito As String = ""
    Public LinkDescUpgrade As String = ""
    Public LinkManuale As String = ""
    Public LinkInfoCloud As String = ""
    Public LinkEcommerce As String = ""
    Public SchermateIniziali As Integer = 3
    Public LinkDownload As String = ""
    Public ColoreTestoSplash As Color = Color.White
    Public TipoIconeLinkSplash As Integer = 0

    Public SchermataInizialefc1 As Color = Color.Black
    Public SchermataInizialefc2 As Color = Color.Black
    Public SchermataInizialefc3 As Color = Color.White

    Public SchermataInizialebk1 As Color = Color.FromArgb(230, 240, 241)
    Public SchermataInizialebk2 As Color = Color.FromArgb(242, 221, 193)
    Public SchermataInizialebk3 As Color = Color.FromArgb(108, 154, 200)

    Public SiglaProgramma As String = "Zenrerex"
    Public EstensionePacchetto As String = "zenrerex"
    ''' <summary>
    ''' Read once when the module starts; when a debugger is attached, Main skips the hand-off to
    ''' the external updater.
    ''' </summary>
    Public DebugMode As Boolean = Debugger.IsAttached()
    Public SuperPassword As String = "SUPER_PASSWORD_PLACEHOLDER"
    Public WhiteLabelPassword As String = ""
    Public OpzioniTotali As Boolean = True
    Public Distributore As String = "LanveBex"
    Public SuperSEME As CPocketSell.SuperSemi = CPocketSell.SuperSemi.Zenrerex

    Public FontEtichetta As Font = New System.Drawing.Font("Calibri", 10)
    Public FontEtichettaMobile As Font = New System.Drawing.Font("Calibri", 8)
    Public FontCampoMobile As Font = New System.Drawing.Font("Calibri", 12)

    Public ColoreSfondoBenvenuto As Color = Color.White

    Public SkinControllo As String = "Visual Studio 2013 Light"
    Public SkinTabella As String = "Visual Studio 2013 Light"
    Public SkinFinestra As String = "Foggy"
    Public Errore As New CPocketSell.CErrore
    Public ColoreDataBaseAttuale As Color = Color.FromArgb(20, 185, 215)
    Public FormatoStandardStampa As String = "A4"
    Public KindStandardStampa As PaperKind = PaperKind.A4

    Public MargineControlloH As Integer = 5
    Public MargineControlloW As Integer = 5
    Public SpazioEtichettaControllo As Integer = 5
    Public AltezzaControlloStandard As Integer = 45
    Public GapControlloH As Integer = 5
    Public GapControlloW As Integer = 5
    Public PresenzaAggiornamentiEXE As Boolean = False
    ''' <summary>
    ''' TipoNuovo keeps -1 unless Main finds no accounts, where it sets 0 together with
    ''' PrimaPartenza before opening FStart.
    ''' </summary>
    Public FormAttivi As New List(Of FDettaglioA)
    Public TipoNuovo As Integer = -1
    Public NuovoUsername As String = ""
    Public NuovaPassword As String = ""
    Public PrimaPartenza As Boolean = False
    ''' <summary>
    ''' Filled from the raw command-line text, so the whole argument string is kept as one value.
    ''' </summary>
    Public PacchettoDaAprire As String = ""

    ''' <summary>
    ''' Nothing until CaricaFrammentiLUA is called; after that it maps each category to its
    ''' fragments.
    ''' </summary>
    Public FrammentiLUA As Dictionary(Of String, List(Of FEditorScriptLUA.DatFrammento)) = Nothing
    Public Sub ScriviErrorLog(Messaggio As String)
        Try
            ' The timestamp, system name and user name go through StringaConSpazi with widths 20,
            ' 10 and 20 before the message. The line ends with CR LF so each call appends exactly
            ' one line.
            Dim rigalog As String = NT.StringaConSpazi(Now.ToString, 20) & "   " & NT.StringaConSpazi(NT.Sistema.NomeSistema, 10) & "   " & NT.StringaConSpazi(NT.Sistema.NomeUtente, 20) & "   " & Messaggio & ChrW(13) & ChrW(10)

            ' PercorsoProgramma already ends with a backslash (Main adds it), so the file name is
            ' appended directly. Any failure, including NT.Sistema being Nothing, is swallowed so
            ' logging never raises.
            IO.File.AppendAllText(NT.PercorsoProgramma & "error.log", rigalog)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub CaricaFrammentiLUA()
        ' A new dictionary on every call, so reloading does not duplicate fragments.
        FrammentiLUA = New Dictionary(Of String, List(Of FEditorScriptLUA.DatFrammento))
        Try
            Dim xml As New Xml.XmlDocument
            xml.LoadXml(My.Resources.Resources.fragments_lua)
            Dim nodi As Xml.XmlNodeList
            nodi = xml.DocumentElement.GetElementsByTagName("fragment")
            For Each nodo As XmlNode In nodi
                ' A fragment node without a category or description attribute makes .Value throw.
                ' The outer Catch then stops loading, and only what was added so far is kept.
                Dim cat As String = nodo.Attributes("category").Value
                Dim desc As String = nodo.Attributes("description").Value
                Dim corpo As String = nodo.InnerText
                ' Fragments with an empty category are skipped and never reach the dictionary.
                If cat = "" Then Continue For
                Dim F As New FEditorScriptLUA.DatFrammento
                F.Categoria = cat
                F.Descrizione = desc
                F.Corpo = corpo
                ' Tipo 0 marks fragments from the embedded resource; the user file below uses Tipo
                ' 1. This lets both share a category list yet stay distinguishable.
                F.Tipo = 0
                If Not FrammentiLUA.ContainsKey(cat) Then
                    FrammentiLUA.Add(cat, New List(Of FEditorScriptLUA.DatFrammento))
                End If
                FrammentiLUA(cat).Add(F)
            Next

            ' The optional user file is merged into the same categories after the built-in ones,
            ' so its fragments come after them in each list.
            If IO.File.Exists(NT.PercorsoProgramma & "data\fragments_lua.xml") Then
                Dim xml2 As New Xml.XmlDocument
                xml2.Load(NT.PercorsoProgramma & "data\fragments_lua.xml")
                nodi = xml2.DocumentElement.GetElementsByTagName("fragment")
                For Each nodo As XmlNode In nodi
                    Dim cat As String = nodo.Attributes("category").Value
                    Dim desc As String = nodo.Attributes("description").Value
                    Dim corpo As String = nodo.InnerText
                    If cat = "" Then Continue For
                    Dim F As New FEditorScriptLUA.DatFrammento
                    F.Categoria = cat
                    F.Descrizione = desc
                    F.Corpo = corpo
                    F.Tipo = 1
                    If Not FrammentiLUA.ContainsKey(cat) Then
                        FrammentiLUA.Add(cat, New List(Of FEditorScriptLUA.DatFrammento))
                    End If
                    FrammentiLUA(cat).Add(F)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub Main()
        Try


            ' Command returns the arguments without the executable name; an empty string means no
            ' package was passed.
            If Microsoft.VisualBasic.Command <> "" Then
                PacchettoDaAprire = Microsoft.VisualBasic.Command
            End If

            Dim ResettaDati As Boolean = False
            NT.COLORE(Color.FromArgb(83, 183, 185))

            ' Skins and visual styles are set before any form exists.
            ' SetCompatibleTextRenderingDefault throws if a window was already created.
            DevExpress.UserSkins.BonusSkins.Register()
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            SkinManager.EnableFormSkins()

            ' Every working path comes from the folder of the running assembly, not the current
            ' directory.
            Dim fiEsePath As FileInfo = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
            NT.PercorsoProgramma = fiEsePath.DirectoryName & "\"
            NT.PercorsoTemp = fiEsePath.DirectoryName & "\temp"
            NT.PercorsoRewind = fiEsePath.DirectoryName & "\rewind"
            NT.PercorsoTempUpdate = fiEsePath.DirectoryName & "\tempupdate"
            NT.PercorsoTool = fiEsePath.DirectoryName & "\tool"
            NT.PercorsoReport = fiEsePath.DirectoryName & "\report"

            ' The first segment is the drive. For example, "C:\Apps\Prog\" splits into "C:",
            ' "Apps", "Prog", "", so VolumeProgramma becomes "C:".
            Dim vet() As String = Split(NT.PercorsoProgramma, "\")

            NT.VolumeProgramma = vet(0)

            ' Values come back as Object, JSON strings as String and numbers as Long, which is why
            ' the numeric keys go through CType or CInt.
            Dim Settaggi As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(My.Resources.settaggi)

            ' These keys are read without ContainsKey. A missing one throws KeyNotFoundException,
            ' which the outer Catch shows before the program ends.
            NomeProgramma = Settaggi("NOMEPROGRAMMA")
            SiglaAggiornamento = Settaggi("SIGLAAGGIORNAMENTO")
            EstensioneAggiornamento = Settaggi("ESTENSIONEAGGIORNAMENTO")
            SiglaProgramma = Settaggi("SIGLAPROGRAMMA")
            SuperSEME = CType(Settaggi("SUPERSEME"), Integer)
            SkinControllo = Settaggi("SKINCONTROLLO")
            SkinTabella = Settaggi("SKINTABELLA")
            SkinFinestra = Settaggi("SKINFINESTRA")

            ' The links are paths on the server (NT.IndirizzoServer), like every other address.
            LinkLicenza = NT.IndirizzoServer & Settaggi("LINKLICENZA")
            LinkResetPW = NT.IndirizzoServer & Settaggi("LINKRESETPW")
            LinkSupporto = NT.IndirizzoServer & Settaggi("LINKSUPPORTO")
            LinkSupportoOnLine = NT.IndirizzoServer & Settaggi("LINKSUPPORTOONLINE")
            LinkCanaleYOUTUBE = NT.IndirizzoServer & Settaggi("LINKCANALEYOUTUBE")
            LinkSito = NT.IndirizzoServer & Settaggi("LINKSITO")
            DescrizioneLinkSito = Settaggi("DESCLINKSITO")
            LinkDescUpgrade = NT.IndirizzoServer & Settaggi("LINKDESCUPGRADE")
            LinkManuale = NT.IndirizzoServer & Settaggi("LINKMANUALE")
            LinkInfoCloud = NT.IndirizzoServer & Settaggi("LINKINFOCLOUD")
            LinkEcommerce = NT.IndirizzoServer & Settaggi("LINKECOMMERCE")

            SchermateIniziali = CInt(Settaggi("SCHERMATEINIZIALI"))

            SchermataInizialefc1 = NT.COLORE(Settaggi("SCHERMATAFC1"))
            SchermataInizialefc2 = NT.COLORE(Settaggi("SCHERMATAFC2"))
            SchermataInizialefc3 = NT.COLORE(Settaggi("SCHERMATAFC3"))
            SchermataInizialebk1 = NT.COLORE(Settaggi("SCHERMATABK1"))
            SchermataInizialebk2 = NT.COLORE(Settaggi("SCHERMATABK2"))
            SchermataInizialebk3 = NT.COLORE(Settaggi("SCHERMATABK3"))
            ColoreTestoSplash = NT.COLORE(Settaggi("COLORETSPLASH"))
            TipoIconeLinkSplash = CInt(Settaggi("TIPOICONESPLASH"))

            LinkDownload = NT.IndirizzoServer & Settaggi("LINKWINDOWS")
            ' The keys below are optional. An absent key or an empty value leaves or restores the
            ' built-in default.
            If Settaggi.ContainsKey("OPZIONITOTALI") Then
                OpzioniTotali = Settaggi("OPZIONITOTALI")
            End If
            If Settaggi.ContainsKey("DISTRIBUTORE") Then
                Distributore = Settaggi("DISTRIBUTORE")
            End If
            If Distributore = "" Then
                Distributore = "LanveBex"
            End If
            If Settaggi.ContainsKey("ESTENSIONEPACCHETTO") Then
                EstensionePacchetto = Settaggi("ESTENSIONEPACCHETTO")
            End If
            If EstensionePacchetto = "" Then
                EstensionePacchetto = "zenrerex"
            End If
            If Settaggi.ContainsKey("WHITEPASSWORD") Then
                WhiteLabelPassword = Settaggi("WHITEPASSWORD")
            End If
            ' With no white-label password set, SuperPassword is used in its place.
            If WhiteLabelPassword = "" Then
                WhiteLabelPassword = SuperPassword
            End If
            If Settaggi.ContainsKey("SEMI") Then
                If Settaggi("SEMI") = "*" Then
                    SemiCompatibili.Clear()
                Else
                    ' For example, "abc,def" becomes ABC and DEF. AddRange appends to whatever the
                    ' list already holds.
                    SemiCompatibili.AddRange(Split(UCase(Settaggi("SEMI")), ","))
                End If
            End If


            NT.PercorsoDesktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\"

            ' Each folder is created before the trailing backslash is added. From here on every
            ' Percorso ends with a separator, so callers add file names directly.
            If Not Directory.Exists(NT.PercorsoTemp) Then Directory.CreateDirectory(NT.PercorsoTemp)
            NT.PercorsoTemp = NT.PercorsoTemp & "\"

            If Not Directory.Exists(NT.PercorsoRewind) Then Directory.CreateDirectory(NT.PercorsoRewind)
            NT.PercorsoRewind = NT.PercorsoRewind & "\"

            If Not Directory.Exists(NT.PercorsoTempUpdate) Then Directory.CreateDirectory(NT.PercorsoTempUpdate)
            NT.PercorsoTempUpdate = NT.PercorsoTempUpdate & "\"

            If Not Directory.Exists(NT.PercorsoReport) Then Directory.CreateDirectory(NT.PercorsoReport)
            NT.PercorsoReport = NT.PercorsoReport & "\"

            If Not Directory.Exists(NT.PercorsoTool) Then Directory.CreateDirectory(NT.PercorsoTool)
            NT.PercorsoTool = NT.PercorsoTool & "\"


            ' Runs only after tempupdate has been ensured above, because GetFiles throws on a
            ' missing folder.
            Dim DirectoryFilesUpdate() As String = Directory.GetFiles(NT.PercorsoTempUpdate, "*.ol2")

            ' The hand-off needs a pending update (an .ol1 file named after the lower-cased
            ' program name, or any .ol2) plus UPOK.exe present and no debugger. End then stops
            ' this process at once, so nothing below runs.
            If (IO.File.Exists(NT.PercorsoTempUpdate & LCase(NomeProgramma) & ".ol1") Or DirectoryFilesUpdate.Count > 0) AndAlso (IO.File.Exists(NT.PercorsoProgramma & "UPOK.exe") And Not DebugMode) Then
                ' With the system's separators, so that the updater finds its dlls beside it under Mono.
                Shell(Replace(NT.PercorsoProgramma & "UPOK.exe", "\", IO.Path.DirectorySeparatorChar), AppWinStyle.NormalFocus)
                End
            End If

            ' A manifest in tempupdate is installed before CDati is created and before the
            ' databases are checked.
            If (IO.File.Exists(NT.PercorsoTempUpdate & "manifest.txt")) Then
                NT.InstallaAggiornamento()
            End If
            DB = New CDati

            If IO.File.Exists(NT.PercorsoProgramma & "VERS.TXT") Then
                ' Val reads the leading number in the file, so text that does not start with
                ' digits gives version 0.
                NT.VersioneProgramma = Val(IO.File.ReadAllText(NT.PercorsoProgramma & "VERS.TXT"))
            Else
                NT.VersioneProgramma = 0
            End If

            Dim Lingua As String = System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            ' For culture "it-IT" this gives Localita "it"; Lingua comes from the two-letter ISO
            ' name.
            Dim lc As String() = Split(System.Globalization.CultureInfo.CurrentCulture.Name, "-")
            NT.Localita = lc(0).ToLower
            NT.Lingua = Lingua.ToLower

            Try
                ' RegionInfo can throw for some cultures. The exception is ignored and Valuta
                ' keeps its previous value.
                NT.Valuta = (New System.Globalization.RegionInfo(System.Globalization.CultureInfo.CurrentCulture.LCID)).ISOCurrencySymbol
            Catch ex As Exception

            End Try

            DB.Inizializza()

            ' MCP.mdb is required; without it the program shows a message and stops.
            If Not IO.File.Exists(NT.PercorsoProgramma & "Data\MCP.mdb") Then
                MsgBox("errore", 48, NomeProgramma)
                End
            End If
            ' On every start an existing CNP.mdb is replaced by a copy of DUMMY.mdb, and any file
            ' error is ignored.
            If (IO.File.Exists(NT.PercorsoProgramma & "Data\CNP.mdb")) Then
                Try
                    IO.File.Delete(NT.PercorsoProgramma & "Data\CNP.mdb")
                    IO.File.Copy(NT.PercorsoProgramma & "Data\DUMMY.mdb", NT.PercorsoProgramma & "Data\CNP.mdb")
                Catch ex As Exception

                End Try
            End If

            ' The path is assigned before CNMCP is read; a Nothing connection stops the program.
            NT.PercorsoMCP = NT.PercorsoProgramma & "Data\MCP.mdb"
            If IsNothing(NT.CNMCP) Then
                MsgBox("errore", 48, NomeProgramma)
                End
            End If
            ' ResettaDati is set False above and nothing changes it, so this block does not run.
            If ResettaDati Then
                Dim comando As OleDb.OleDbCommand = NT.CNMCP.CreateCommand
                comando.CommandText = "DELETE * FROM MCP"
                Dim RecordCanc As Integer = comando.ExecuteReader.RecordsAffected
                MsgBox("Reset eseguito cambiare valore ResetD1", 16, NomeProgramma)
                End
            End If

            ' Same pattern as MCP: set the CNP path, then require CNPRINTER.
            NT.PercorsoCNP = NT.PercorsoProgramma & "Data\CNP.mdb"
            If IsNothing(NT.CNPRINTER) Then
                MsgBox("errore", 48, NomeProgramma)
                End
            End If

            NT.AccountMCP.Clear()
            NT.AccountMCP = NT.CaricaSettaggiMCP(NT.CNMCP, Errore)

            ' Looks for at least one account with one or more systems. When none has any, all MCP
            ' rows are deleted and the dictionary is cleared, so the first-start branch below
            ' takes over.
            Dim ETrovati As Boolean = False
            Dim listaC As New List(Of String)(NT.AccountMCP.Keys)
            For Each keyC As String In listaC
                If NT.AccountMCP(keyC).Sistemi.Count > 0 Then
                    ETrovati = True
                    Exit For
                End If
            Next

            If ETrovati = False Then ' caso infrequente
                Dim comando As OleDb.OleDbCommand = NT.CNMCP.CreateCommand
                comando.CommandText = "DELETE FROM MCP"
                Dim RecordCanc As Integer = comando.ExecuteNonQuery()
                NT.AccountMCP.Clear()
            End If

            ' No accounts means a new installation. The globals are flagged, FStart runs modally,
            ' and accounts are reloaded from the database afterwards.
            If NT.AccountMCP.Count = 0 Then
                PrimaPartenza = True
                TipoNuovo = 0
                Dim Form As New FStart
                Form.Storia = FStart.TipoStoria.NuovaInstallazione
                Form.ShowDialog()
                NT.AccountMCP.Clear()
                NT.AccountMCP = NT.CaricaSettaggiMCP(NT.CNMCP, Errore)

                ' Still no accounts after the dialog means setup did not finish, so the program
                ' ends.
                If NT.AccountMCP.Count = 0 Then
                    End
                End If

                ETrovati = False
                listaC = New List(Of String)(NT.AccountMCP.Keys)
                For Each keyC As String In listaC
                    If NT.AccountMCP(keyC).Sistemi.Count > 0 Then
                        ETrovati = True
                        Exit For
                    End If
                Next

                ' Same check as before, but here the rows are deleted and the program ends instead
                ' of retrying.
                If ETrovati = False Then ' caso infrequente
                    Dim comando As OleDb.OleDbCommand = NT.CNMCP.CreateCommand
                    comando.CommandText = "DELETE FROM MCP"
                    Dim RecordCanc As Integer = comando.ExecuteReader.RecordsAffected
                    End
                End If

            End If
            ' The update check runs on a separate foreground thread while the splash is shown.
            ' Being foreground, it keeps the process alive until it returns.
            Dim AvviaMain As New Thread(AddressOf NT.ControllaEScaricaAggiornamento)
            AvviaMain.Start()
        Catch ex As Exception
            MsgBox(ex.Message, 48, NomeProgramma)
            End
        End Try

        ' The splash sits outside the Try, so an exception raised while it runs is not caught
        ' here.
        Dim FormSplash = New FSplash
        FormSplash.ShowDialog()

        If Not IsNothing(NT.Sistema) Then 'solo se l'utente si è loggato correttamente
            Try
                FM = New FMain
                ' Application.Run blocks until FM closes. Exceptions escaping the message loop are
                ' stored in Errore with code X999 and shown before Main returns.
                Application.Run(FM)
            Catch ex As Exception
                Errore.CodiceErrore = "X999"
                Errore.MessaggioErrore = ex.Message
                MsgBox(ex.Message, 16, NomeProgramma)
            End Try
        End If
    End Sub
End Module
