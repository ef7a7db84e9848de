Imports System.IO

Public Class FSplash

    ' The installer found in tempupdate; when set, it is started in place of the exe swap.
    Public FileUpdate As String = ""

    Private Sub FSplash_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Text = NomeProgramma
        Label3.Text = TR("UPDATEINPROGRESS")
        Refresh()
        Try
            If FileUpdate <> "" Then
                Label3.Text = TR("STARTINSTALLER")
                Refresh()
                Shell(FileUpdate, AppWinStyle.NormalFocus, False, -1)
            Else
                InstallaEseguibile()
                Label3.Text = TR("UPDATECOMPLETED")
                Refresh()
            End If
        Catch ex As Exception
            MsgBox(TR("UPDATEERROR") & vbCrLf & ex.Message, MsgBoxStyle.Critical, NomeProgramma)
        End Try
        Close()
    End Sub

    ''' <summary>
    ''' Puts tempupdate\NomeEXE.ol1 in place of NomeEXE.exe, keeps the old exe in a folder named
    ''' with NTID(), writes the update's description and deletes the .ol1, so that the main
    ''' program does not hand over again at its next start.
    ''' </summary>
    Private Sub InstallaEseguibile()
        Dim FileNuovo As String = PercorsoTEMPUPDATE & NomeEXE & ".ol1"
        EseguibileAttuale = PercorsoProgramma & NomeEXE & ".exe"
        PercorsoVecchieVer = PercorsoProgramma & "oldversions\" & NTID().ToString & "\"

        File.Copy(FileNuovo, EseguibileAttuale & ".tmp", True)
        ' The main program ends right after starting the updater and may still hold its exe.
        For Tentativo As Integer = 1 To 20
            Try
                If File.Exists(EseguibileAttuale) Then
                    Directory.CreateDirectory(PercorsoVecchieVer)
                    File.Move(EseguibileAttuale, PercorsoVecchieVer & NomeEXE & ".exe")
                End If
                Exit For
            Catch ex As IOException When Tentativo < 20
                Threading.Thread.Sleep(500)
            End Try
        Next

        File.Move(EseguibileAttuale & ".tmp", EseguibileAttuale)
        File.Delete(FileNuovo)
        File.WriteAllText(PercorsoProgramma & "DESCUPDATE.txt", Descrizione)
    End Sub

End Class
