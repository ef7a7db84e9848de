Imports Newtonsoft.Json

''' <summary>
''' A file field (TipoCampo.File): the value is "" or {gguidfile, nomefile, tid}, the name shown is
''' the companion file_. Loading and deleting wait in Dettaglio.ElencoTEMPFile until the save
''' (CDatiMng) writes them; the buttons are load (0), delete (1) and open (2), as CImmagine's.
''' </summary>
Friend Class CFile

    Public Sub New()
        InitializeComponent()
        ' Clearing the designer buttons first makes Count start at 0, so the three buttons added
        ' below get the tags 0, 1 and 2 in the order of the array, and ButtonClick switches on
        ' those tags.
        TextEdit1.Properties.Buttons.Clear()
        For Each Icona In {My.Resources.Resources.apri22nero, My.Resources.Resources.cestino22nero, My.Resources.Resources.edita22nero}
            TextEdit1.Properties.Buttons.Add(New DevExpress.XtraEditors.Controls.EditorButton With {.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, .Image = Icona, .Tag = TextEdit1.Properties.Buttons.Count})
        Next
        Collega()
    End Sub

    Protected Overrides ReadOnly Property Editor As Control
        Get
            Return TextEdit1
        End Get
    End Property

    ''' <summary>The name of the file (file_), not the JSON of the value.</summary>
    Protected Overrides Sub MostraValore(Valore As Object)
        ' Nothing and "" both mean no file, and the JSON is parsed only otherwise.
        If CStr(If(Valore, "")) = "" Then TextEdit1.Text = "" : Exit Sub
        ' The stored nomefile is the full path chosen at load, so SmontaPercorso reduces it to the
        ' bare name and extension that are shown.
        TextEdit1.Text = MMain.NT.SmontaPercorso(JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Valore)("nomefile").ToString).NomeFileCompleto
    End Sub

    Public Overrides Property Editabile As Boolean
        Get
            Return MyBase.Editabile
        End Get
        Set(value As Boolean)
            MyBase.Editabile = value
            ' Only load and delete follow Editabile; button 2 (open) stays visible, so a read-only
            ' field can still open its file.
            TextEdit1.Properties.Buttons(0).Visible = value
            TextEdit1.Properties.Buttons(1).Visible = value
        End Set
    End Property

    Private ReadOnly Property GGUIDFile As String
        Get
            ' Returns "" when there is no value; cases 1 and 2 test for "" before they act, and
            ' case 0 passes it to TogliFileInSospeso.
            If CStr(If(ValoreCampo(True), "")) = "" Then Return ""
            Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(ValoreCampo(True))("gguidfile").ToString
        End Get
    End Property

    Private Sub TextEdit1_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles TextEdit1.ButtonClick
        Try
            Select Case CInt(e.Button.Tag)
                Case 0
                    Dim OFD As New OpenFileDialog With {.Filter = MMain.NT.TR("FILEOFLOAD"), .Title = MMain.NT.TR("SELECTFILEOFLOAD")}
                    ' A cancelled dialog or an empty name leaves the value and the pending list
                    ' unchanged.
                    If OFD.ShowDialog <> DialogResult.OK OrElse OFD.FileName = "" Then Exit Sub
                    ' The previous file's guid goes through TogliFileInSospeso, and its result is
                    ' stored as GGUIDRifOLD on the new pending entry.
                    Dim Vecchio As String = MMain.DB.TogliFileInSospeso(Dettaglio.ElencoTEMPFile, GGUIDFile)
                    ' One fresh guid keys the pending entry and is also the value's gguidfile, so
                    ' delete and open can later find the unsaved file in ElencoTEMPFile through
                    ' GGUIDFile.
                    Dim Nuovo As String = Guid.NewGuid.ToString
                    Dim Nome As String = MMain.NT.SmontaPercorso(OFD.FileName).NomeFileCompleto
                    ' The bytes are read now, so the pending entry keeps the content even if the
                    ' source file changes before the save.
                    Dettaglio.ElencoTEMPFile.Add(Nuovo, New CDati.CTEMPFile With {.Operazione = CDati.CTEMPFile.TipoOperazione.Inserimento, .Tipo = CDati.CTEMPFile.TipoFile.File,
                        .GGUIDRif = Nuovo, .GGUIDRifOLD = Vecchio, .GGUIDCampo = Campo.GGUID, .NomeCampo = Campo.NomeCampo, .NomeTabella = Campo.NomeTabella,
                        .NomeFileIniziale = OFD.FileName, .NomeFile = Nome, .File = IO.File.ReadAllBytes(OFD.FileName)})
                    ' The companion file_ field gets only the name, while the value below keeps
                    ' the full path in nomefile.
                    ElencoCampi("file_" & Campo.NomeCampo).ValoreCampo = Nome
                    ValoreCampo(False) = JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"gguidfile", Nuovo}, {"nomefile", OFD.FileName}, {"tid", MMain.NT.NTID()}})
                Case 1
                    If GGUIDFile = "" Then
                        Dettaglio.VisualizzaErrore(MMain.NT.TR("NOFILETODELETE"))
                        Exit Sub
                    End If
                    ' A file loaded and not saved yet is only dropped; a saved one is deleted by the save.
                    If Dettaglio.ElencoTEMPFile.ContainsKey(GGUIDFile) Then
                        Dettaglio.ElencoTEMPFile.Remove(GGUIDFile)
                    Else
                        Dettaglio.ElencoTEMPFile.Add(GGUIDFile, New CDati.CTEMPFile With {.Operazione = CDati.CTEMPFile.TipoOperazione.Eliminazione, .Tipo = CDati.CTEMPFile.TipoFile.File,
                            .GGUIDRif = GGUIDFile, .GGUIDRifOLD = "", .GGUIDCampo = Campo.GGUID, .NomeCampo = Campo.NomeCampo, .NomeTabella = Campo.NomeTabella, .NomeFileIniziale = ""})
                    End If
                    ' Both the companion name and the value are cleared, whichever branch ran
                    ' above.
                    ElencoCampi("file_" & Campo.NomeCampo).ValoreCampo = ""
                    ValoreCampo(False) = ""
                Case 2
                    If GGUIDFile = "" Then
                        Dettaglio.VisualizzaErrore(MMain.NT.TR("NOFILEUPLOAD"))
                        Exit Sub
                    End If
                    ' Sources are tried in order and the first non-Nothing result wins: the
                    ' database, then the pending list for a file loaded but not saved, then a
                    ' cloud download only when the system is Cloud.
                    Dim Dati As Byte() = MMain.DB.RecuperaFile(MMain.NT.Sistema, Campo.NomeTabella, GGUIDFile)
                    If IsNothing(Dati) AndAlso Dettaglio.ElencoTEMPFile.ContainsKey(GGUIDFile) Then Dati = Dettaglio.ElencoTEMPFile(GGUIDFile).File
                    If IsNothing(Dati) AndAlso MMain.NT.Sistema.Cloud Then Dati = New CSincro().ScaricaFile(MMain.NT.AccountMCP(MMain.NT.AccountAttuale), MMain.NT.Sistema, Campo.NomeTabella, GGUIDFile, False, MMain.Errore)
                    If IsNothing(Dati) Then
                        Dettaglio.VisualizzaErrore(MMain.NT.TR("NOFILEINDB"))
                        Exit Sub
                    End If
                    ' The extension of the stored name builds the save filter; with pdf it reads
                    ' the FILE text followed by " (*.pdf)|*.pdf", and the suggested name is the
                    ' original file name.
                    Dim Percorso = MMain.NT.SmontaPercorso(JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(ValoreCampo(True))("nomefile").ToString)
                    Dim SFD As New SaveFileDialog With {.Filter = MMain.NT.TR("FILE") & " (*." & Percorso.EstensioneFile & ")|*." & Percorso.EstensioneFile, .Title = MMain.NT.TR("NAMEFILESAVE"), .FileName = Percorso.NomeFileCompleto}
                    If SFD.ShowDialog <> DialogResult.OK OrElse SFD.FileName = "" Then Exit Sub
                    IO.File.WriteAllBytes(SFD.FileName, Dati)
                    ' Starting the saved path opens it with the program associated with its
                    ' extension.
                    Process.Start(SFD.FileName)
            End Select
        Catch ex As Exception
            ' Any failure (dialog, I/O, JSON, download) is shown as a message instead of leaving
            ' the event handler.
            Dettaglio.VisualizzaErrore(ex.Message)
        End Try
    End Sub

End Class
