Imports Newtonsoft.Json.Linq

''' <summary>
''' A geographic position (TipoCampo.PosizioneGeografica): the address typed, and from it the point
''' the geocoding of CSincro.RecuperaGPS gives, kept in the companion fields dat_ ({lat, lng}), lat_
''' and lng_. With several candidates the pop-up CBoxGPS lets the user pick one.
''' </summary>
Friend Class CPosizioneGeografica

    Public Sub New()
        InitializeComponent()
        TextEdit1.Properties.Buttons(0).Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis
        TextEdit1.Properties.Buttons(0).Image = My.Resources.Resources.mondo10
        Collega()
    End Sub

    Protected Overrides ReadOnly Property Editor As Control
        Get
            Return TextEdit1
        End Get
    End Property

    ''' <summary>A typed address is the field's value once the user leaves it; its old point no longer holds.</summary>
    Private Sub TextEdit1_Leave(sender As Object, e As EventArgs) Handles TextEdit1.Leave
        If Not Editabile OrElse TextEdit1.Text = CStr(If(ValoreCampo(True), "")) Then Exit Sub
        ValoreCampo(False) = TextEdit1.Text
        Posiziona(TextEdit1.Text, "", 0, 0)
    End Sub

    Private Sub TextEdit1_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles TextEdit1.ButtonClick
        If TextEdit1.Text = "" Then
            Messaggio(MMain.NT.TR("REQUESTIGP"))
            Exit Sub
        End If
        Dim Punti As JArray = New CSincro().RecuperaGPS(MMain.NT.AccountMCP(MMain.NT.AccountAttuale), MMain.NT.Sistema, TextEdit1.Text, MMain.Errore)
        If IsNothing(Punti) Then
            Messaggio(MMain.Errore.MessaggioErrore)
        ElseIf Punti.Count = 0 Then
            Messaggio(MMain.NT.TR("ERRORGPS1"))
        ElseIf Punti.Count = 1 Then
            Dim Punto As New JObject From {{"lat", Punti(0)("location")("lat")}, {"lng", Punti(0)("location")("lng")}}
            Posiziona(Punti(0)("formatted").ToString, Newtonsoft.Json.JsonConvert.SerializeObject(Punto), CDbl(Punto("lat")), CDbl(Punto("lng")))
        Else
            Dim Box As New CBoxGPS With {.Elenco = Punti, .ControlloPadre = Me, .Dettaglio = Dettaglio, .Contenitore = New ToolStripDropDown}
            Box.Contenitore.Items.Add(New ToolStripControlHost(Box))
            Box.Contenitore.Show(TextEdit1.PointToScreen(New Point(0, TextEdit1.Height)))
        End If
    End Sub

    ''' <summary>The address and its point into the field and its companions.</summary>
    Private Sub Posiziona(Indirizzo As String, Dati As String, Lat As Double, Lng As Double)
        If CStr(If(ValoreCampo(True), "")) <> Indirizzo Then ValoreCampo(False) = Indirizzo
        ElencoCampi(Campo.NomeCampo).ValoreCampo = Indirizzo
        ElencoCampi("dat_" & Campo.NomeCampo).ValoreCampo = Dati
        ElencoCampi("lat_" & Campo.NomeCampo).ValoreCampo = Lat
        ElencoCampi("lng_" & Campo.NomeCampo).ValoreCampo = Lng
        If Not IsNothing(Dettaglio) Then Dettaglio.MODATT = True
    End Sub

    Private Sub Messaggio(Testo As String)
        If Not IsNothing(Dettaglio) Then Dettaglio.VisualizzaErrore(Testo)
    End Sub

End Class
