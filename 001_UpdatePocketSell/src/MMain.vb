' Runs at startup ahead of an application: it finds the application's exe beside itself, installs
' staged library files from the tempupdate folder, shows a splash when the update manifest lists a
' version, and then launches the application unless an update installer is waiting. Main fills the
' module-level fields (paths, exe name, version, description) in order, and SmontaPercorso splits
' every path it scans. TR reads the translation table that Main loads first, so it returns keys
' unchanged until Main has run. Exceptions inside the two Try blocks of Main are swallowed, so a
' broken update does not stop the launch step.
Imports System.IO
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Collections.Generic

Module MMain

    Public PercorsoProgramma As String

    Public PercorsoTEMP As String
    Public PercorsoTEMPUPDATE As String
    Public PercorsoVecchieVer As String

    Public EseguibileAttuale As String = ""
    Public Versione As String = ""
    Public Descrizione As String = ""


    Public NomeProgramma As String = "Upgrade "
    Public NomeEXE As String = ""


    ''' <summary>
    ''' Private to the module and empty until Main replaces it with the table for the detected
    ''' language.
    ''' </summary>
    Dim Traduzioni As New Dictionary(Of String, String)
    Public lingua As String = "it"
    ''' <summary>
    ''' Falls back to the key itself, so a missing entry shows the key text instead of failing.
    ''' </summary>
    Public Function TR(Chiave As String) As String
        If Traduzioni.ContainsKey(Chiave) Then
            TR = Traduzioni(Chiave)
        Else
            TR = Chiave
        End If
    End Function

    Public Structure DatPercorsoFile
        Public PercorsoCompleto As String
        Public PercorsoFile As String
        Public NomeFile As String
        ''' <summary>
        ''' Rebuilt from the name and extension, not taken from the input.
        ''' </summary>
        Public NomeFileCompleto As String
        Public EstensioneFile As String

    End Structure

    ''' <summary>
    ''' Splits on the last "\" (or "/", as Mono writes the paths it lists) and then the last ".", e.g. "C:\App\a.b.exe" gives path "C:\App\",
    ''' name "a.b", extension "exe". With no "\", the path is empty.
    ''' </summary>
    Public Function SmontaPercorso(NomeFile As String) As DatPercorsoFile
        Dim QuoteComma(4) As String
        Dim X As Integer
        X = Len(NomeFile)
        ' Scanning backwards finds the last separator; X ends at 0 when there is none, so Mid
        ' takes the whole string as the file name.
        Do While X >= 1
            If Mid(NomeFile, X, 1) = "\" Or Mid(NomeFile, X, 1) = "/" Then
                Exit Do
            End If
            X -= 1
        Loop
        QuoteComma(1) = Mid(NomeFile, X + 1)
        QuoteComma(2) = Left(NomeFile, X)

        X = Len(QuoteComma(1))
        Do While X >= 1
            If Mid(QuoteComma(1), X, 1) = "." Then Exit Do
            X -= 1
        Loop
        QuoteComma(3) = Mid(QuoteComma(1), X + 1)
        ' X > 0 means a dot was found; Left with X - 1 drops the dot itself.
        If X > 0 Then
            QuoteComma(4) = Left(QuoteComma(1), X - 1)
        Else
            QuoteComma(4) = QuoteComma(1)
        End If
        Dim Dato As New DatPercorsoFile
        Dato.PercorsoCompleto = NomeFile
        Dato.EstensioneFile = QuoteComma(3)
        Dato.NomeFile = QuoteComma(4)
        Dato.PercorsoFile = QuoteComma(2)
        Dato.NomeFileCompleto = Dato.NomeFile & "." & Dato.EstensioneFile

        Return Dato

    End Function

    ''' <summary>
    ''' Read once when the module is initialised; true only while a debugger is attached.
    ''' </summary>
    Public DebugMode As Boolean = System.Diagnostics.Debugger.IsAttached

    <STAThread()>
    Sub Main()
        Try
            lingua = System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            lingua = lingua.ToLower

            ' Any language other than Italian, Spanish or French falls back to English, and lingua
            ' is rewritten to match.
            If LCase(lingua) = "it" Then
                Traduzioni = JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, String))(My.Resources.IT)
            ElseIf LCase(lingua) = "es" Then
                Traduzioni = JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, String))(My.Resources.ES)
            ElseIf LCase(lingua) = "fr" Then
                Traduzioni = JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, String))(My.Resources.FR)
            Else
                lingua = "en"
                Traduzioni = JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, String))(My.Resources.EN)
            End If

            Dim FI As New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly().Location)

            ' Every later path is built by appending to this, so it carries a trailing backslash.
            PercorsoProgramma = FI.DirectoryName & "\"
            PercorsoTEMP = PercorsoProgramma & "temp\"

            PercorsoTEMPUPDATE = PercorsoProgramma & "tempupdate"
            ' Created up front so the GetFiles calls on it below do not throw on a first run.
            If Not System.IO.Directory.Exists(PercorsoTEMPUPDATE) Then System.IO.Directory.CreateDirectory(PercorsoTEMPUPDATE)
            PercorsoTEMPUPDATE = PercorsoTEMPUPDATE & "\"


            For Each filepath As String In Directory.GetFiles(PercorsoProgramma, "*.exe")
                Dim DATO As DatPercorsoFile = SmontaPercorso(filepath)

                ' An exe named UPOK is never taken as the application, even if the folder name
                ' matches.
                If UCase(DATO.NomeFile) = "UPOK" Then Continue For

                ' Picks the exe whose name matches a folder in the program path, e.g. "zenrerex.exe"
                ' inside "...\zenrerex\".
                If UCase(PercorsoProgramma).Contains(UCase(DATO.NomeFile) & "\") Then
                    ' The first match in GetFiles order wins; with no match NomeEXE stays empty
                    ' and the manifest and launch steps are skipped.
                    NomeEXE = DATO.NomeFile
                    Exit For
                End If


            Next

            If DebugMode Then
                NomeEXE = "zenrerex"
            End If

            NomeProgramma &= NomeEXE

            For Each filepath As String In Directory.GetFiles(PercorsoTEMPUPDATE, "*.ol2")
                Dim DATO As DatPercorsoFile = SmontaPercorso(filepath)


                ' A staged file such as tempupdate\core.ol2 becomes core.dll in the program
                ' folder.
                Dim PercorsoFINALE As String = PercorsoProgramma & DATO.NomeFile & ".dll"

                Try
                    ' Copying to a .tmp first, with overwrite, leaves the current dll untouched
                    ' until the new bytes are fully written.
                    File.Copy(PercorsoTEMPUPDATE & DATO.NomeFile & ".ol2", PercorsoFINALE & ".tmp", True)
                    ' File.Move throws if the target exists, so the old dll is
                    ' deleted first.
                    If File.Exists(PercorsoFINALE) Then
                        File.Delete(PercorsoFINALE)
                    End If

                    File.Move(PercorsoFINALE & ".tmp", PercorsoFINALE)
                    File.Delete(PercorsoTEMPUPDATE & DATO.NomeFile & ".ol2")
                Catch ex As Exception
                    ' The staged file is removed even on failure, so a package that cannot be
                    ' installed is not retried on every start; if this Delete throws, the outer
                    ' Catch ends the whole first phase.
                    File.Delete(PercorsoTEMPUPDATE & DATO.NomeFile & ".ol2")
                End Try
            Next

            If NomeEXE <> "" Then
                ' Both the exe's .ol1 file and manifest.txt must be present before the manifest is
                ' read.
                If System.IO.File.Exists(PercorsoTEMPUPDATE & NomeEXE & ".ol1") And System.IO.File.Exists(PercorsoTEMPUPDATE & "manifest.txt") Then

                    If File.Exists(PercorsoProgramma & "DESCUPDATE.txt") Then File.Delete(PercorsoProgramma & "DESCUPDATE.txt")

                    ' The manifest is JSON with a PACK array of objects carrying NF, V and D; a
                    ' missing PACK or NF throws and is swallowed by the outer Catch.
                    Dim DATI As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(System.IO.File.ReadAllText(PercorsoTEMPUPDATE & "manifest.txt"))
                    For Each DETTAGLIO As Newtonsoft.Json.Linq.JObject In DATI("PACK")
                        ' Compared case-insensitively with the exe name plus .EXE; when several
                        ' entries match, the last one wins.
                        If UCase(DETTAGLIO("NF").ToString) = UCase(NomeEXE) & ".EXE" Then
                            Versione = DETTAGLIO("V").ToString
                            Descrizione = DETTAGLIO("D").ToString
                        End If
                    Next
                    If Versione <> "" Then
                        Dim F As New FSplash
                        F.Label1.Text = UCase(NomeEXE)
                        F.Label2.Text = Versione
                        ' ShowDialog blocks until the splash closes, and only then does Main go
                        ' on.
                        F.ShowDialog()

                    End If

                End If
            End If


        Catch ex As Exception

        End Try
        Try
            ' An exe in tempupdate whose name contains _update replaces the normal launch.
            Dim FileUpdate As String = PresenzaFileUpdate()
            If FileUpdate <> "" Then
                Dim DATI As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(System.IO.File.ReadAllText(PercorsoTEMPUPDATE & "manifest.txt"))
                ' No name filter here: the last PACK entry supplies the version, and if PACK is
                ' empty Versione keeps whatever the first phase set.
                For Each DETTAGLIO As Newtonsoft.Json.Linq.JObject In DATI("PACK")
                    Versione = DETTAGLIO("V").ToString
                    Descrizione = DETTAGLIO("D").ToString
                Next
                If Versione <> "" Then
                    Dim F As New FSplash
                    F.Label1.Text = UCase(NomeEXE)
                    F.Label2.Text = Versione
                    F.FileUpdate = FileUpdate
                    F.ShowDialog()
                    ' Returning from Main skips the launch step, so the splash with FileUpdate set
                    ' is the last thing shown.
                    Return
                End If

            End If
        Catch ex As Exception

        End Try

        If NomeEXE <> "" Then
            If File.Exists(PercorsoProgramma & NomeEXE & ".exe") Then
                ' Does not wait for the program to exit. The path has the system's separators, so that
                ' the program finds its dlls beside it under Mono.
                Shell(Replace(PercorsoProgramma & NomeEXE & ".exe", "\", IO.Path.DirectorySeparatorChar), vbNormalFocus, False, -1)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the full path of the first exe in tempupdate whose name contains _update in any
    ''' letter case, or an empty string when there is none, which Main treats as no installer.
    ''' </summary>
    Function PresenzaFileUpdate() As String
        For Each filepath As String In Directory.GetFiles(PercorsoTEMPUPDATE, "*.exe")
            Dim DATO As DatPercorsoFile = SmontaPercorso(filepath)

            If InStr(LCase(DATO.NomeFile), "_update") > 0 And LCase(DATO.EstensioneFile) = "exe" Then
                Return DATO.PercorsoCompleto
            End If
        Next
        Return ""
    End Function

    Public Function NTID() As Double
        Dim NOW1 As DateTime = ORA()
        ' A DateTime compared with Nothing is compared with DateTime.MinValue, so local time is
        ' used only if ORA yields that value.
        If NOW1 = Nothing Then
            NOW1 = Now()
        End If

        Dim A1, A2, A3, A4, A5, A6 As String
        A1 = Format(Year(NOW1), "0000")
        A2 = Format(Month(NOW1), "00")
        A3 = Format(NOW1, "dd")
        A4 = Format(Hour(NOW1), "00")
        A5 = Format(Minute(NOW1), "00")
        A6 = Format(Second(NOW1), "00")
        ' The concatenated digits form a 14-digit number in year, month, day, hour, minute, second
        ' order, so later times give larger values at one-second resolution, and a Double holds
        ' them exactly.
        NTID = CDbl(A1 & A2 & A3 & A4 & A5 & A6)
    End Function


    Public Function ORA() As DateTime
        ' Converts the local clock to UTC through the current time zone's rules.
        Return CType(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), DateTime)
    End Function

End Module
