Imports Newtonsoft.Json

''' <summary>
''' A signature field (TipoCampo.Firma): drawn once in FFirma, then shown. Like an image the value is
''' {gguidfile, nomefile, tid} and the picture waits in Dettaglio.ElencoTEMPFile for the save, which
''' stores it and its thumbnail (thumb_).
''' </summary>
Friend Class CFirma

    Public Sub New()
        InitializeComponent()
        Collega()
    End Sub

    Protected Overrides ReadOnly Property Editor As Control
        Get
            Return TextEdit1
        End Get
    End Property

    ''' <summary>The picture is set by the load (CDati.CaricaDettaglio) or by the signing.</summary>
    Protected Overrides Sub MostraValore(Valore As Object)
        If CStr(If(Valore, "")) = "" Then TextEdit1.Image = Nothing
    End Sub

    ''' <summary>An empty editable field is signed; a signature is only shown, as in the grid.</summary>
    Private Sub TextEdit1_Click(sender As Object, e As EventArgs) Handles TextEdit1.Click
        Dim F As New FFirma
        F.Editabile = Editabile AndAlso CStr(If(ValoreCampo(True), "")) = ""
        If Not F.Editabile Then
            If IsNothing(TextEdit1.Image) Then Exit Sub
            F.ImmagineFirma = TextEdit1.Image
            F.ShowDialog()
            Exit Sub
        End If
        F.ShowDialog()
        Dim Firma As Image = F.ImmagineFirma
        If IsNothing(Firma) Then Exit Sub
        Dim Nuovo As String = Guid.NewGuid.ToString
        TextEdit1.Image = Firma
        Dettaglio.ElencoTEMPFile.Add(Nuovo, New CDati.CTEMPFile With {.Operazione = CDati.CTEMPFile.TipoOperazione.Inserimento, .Tipo = CDati.CTEMPFile.TipoFile.Immagine,
            .GGUIDRif = Nuovo, .GGUIDRifOLD = "", .GGUIDCampo = Campo.GGUID, .NomeCampo = Campo.NomeCampo, .NomeTabella = Campo.NomeTabella,
            .NomeFileIniziale = Campo.NomeCampo & ".png", .File = Firma, .Thumb = Firma})
        ValoreCampo(False) = JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"gguidfile", Nuovo}, {"nomefile", Campo.NomeCampo & ".png"}, {"tid", MMain.NT.NTID()}})
    End Sub

End Class
