Imports System.IO
Imports Xunit

' Each test lays out a program folder named after its exe ("prog\prog.exe"), with UPOK.exe beside
' it, and runs UPOK.exe as the main program starts it. The exe files are small shell scripts that
' leave a mark when they run.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a fresh GUID, so
    ''' tests never see each other's files; Dispose removes the whole tree.
    ''' </summary>
    Private ReadOnly Radice As String = Path.Combine(Path.GetTempPath(), "upok" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The folder is named "prog" to match the exe "prog.exe" that the tests lay out in it.
    ''' </summary>
    Private ReadOnly Cartella As String = Path.Combine(Radice, "prog")
    Private ReadOnly TempUpdate As String = Path.Combine(Cartella, "tempupdate")

    Public Sub New()
        ' CreateDirectory also makes every missing parent, so this one call creates Radice,
        ' Cartella and tempupdate.
        Directory.CreateDirectory(TempUpdate)
        ' The built updater files are copied from the test output's "updater" folder into the
        ' program folder, so UPOK.exe runs beside prog.exe as it would in an installation.
        For Each f In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updater"))
            File.Copy(f, Path.Combine(Cartella, Path.GetFileName(f)))
        Next
        ' The current program is a script that leaves "old.mark", so a test can tell whether the
        ' old exe or a new one was started.
        Script(Path.Combine(Cartella, "prog.exe"), "old")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Radice, True)
    End Sub

    Private Sub Script(Percorso As String, Segno As String)
        ' For Segno "new" the script writes "new" into Cartella\new.mark; the LF line ending keeps
        ' the "#!/bin/sh" line readable by the shell.
        File.WriteAllText(Percorso, "#!/bin/sh" & vbLf & "echo " & Segno & " > """ & Path.Combine(Cartella, Segno & ".mark") & """" & vbLf)
        ' The script cannot run until it is executable; waiting for chmod makes sure the bit is
        ' set before UPOK is started.
        Process.Start("chmod", "+x """ & Percorso & """").WaitForExit()
    End Sub

    Private Sub Manifest()
        ' One pack entry for prog.exe, version 7, whose description "what is new" the Ol1 test
        ' expects to find in DESCUPDATE.txt.
        File.WriteAllText(Path.Combine(TempUpdate, "manifest.txt"), "{""PACK"":[{""NF"":""prog.exe"",""V"":""7"",""D"":""what is new""}]}")
    End Sub

    Private Sub AvviaUPOK()
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Cartella, "UPOK.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = Cartella}
        ' MONO_IOMAP=all makes Mono resolve file paths without regard to case.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            ' The test fails if UPOK has not exited within 60 seconds.
            Assert.True(p.WaitForExit(60000))
        End Using
    End Sub

    Private Function Segnato(Segno As String) As Boolean
        ' The mark is polled for up to 10 seconds, because the program UPOK starts can still be
        ' running after UPOK exits.
        Dim Limite = Now.AddSeconds(10)
        Do Until File.Exists(Path.Combine(Cartella, Segno & ".mark")) OrElse Now > Limite
            Threading.Thread.Sleep(100)
        Loop
        ' The file is checked once more after the loop, so a mark that appears at the deadline
        ' still counts; a False answer always costs the full 10 seconds.
        Return File.Exists(Path.Combine(Cartella, Segno & ".mark"))
    End Function

    <Fact>
    Public Sub Ol2ReplacesTheDllOfTheSameName()
        File.WriteAllText(Path.Combine(Cartella, "lib.dll"), "old dll")
        File.WriteAllText(Path.Combine(TempUpdate, "lib.ol2"), "new dll")
        AvviaUPOK()
        Assert.Equal("new dll", File.ReadAllText(Path.Combine(Cartella, "lib.dll")))
        Assert.False(File.Exists(Path.Combine(TempUpdate, "lib.ol2")))
    End Sub

    <Fact>
    Public Sub Ol1WithManifestReplacesTheExeAndStartsTheNewOne()
        Manifest()
        Script(Path.Combine(TempUpdate, "prog.ol1"), "new")
        AvviaUPOK()
        Assert.True(Segnato("new"))
        Assert.False(File.Exists(Path.Combine(Cartella, "old.mark")))
        Assert.False(File.Exists(Path.Combine(TempUpdate, "prog.ol1")))
        Assert.Equal("what is new", File.ReadAllText(Path.Combine(Cartella, "DESCUPDATE.txt")))
        ' The old exe is kept.
        Assert.Single(Directory.GetFiles(Path.Combine(Cartella, "oldversions"), "prog.exe", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub InstallerInTempUpdateIsStartedInPlaceOfTheProgram()
        Manifest()
        Script(Path.Combine(TempUpdate, "prog_update2.exe"), "installer")
        AvviaUPOK()
        Assert.True(Segnato("installer"))
        Assert.False(Segnato("old"))
    End Sub

    <Fact>
    Public Sub WithNothingPendingTheProgramIsStarted()
        AvviaUPOK()
        Assert.True(Segnato("old"))
    End Sub

End Class
