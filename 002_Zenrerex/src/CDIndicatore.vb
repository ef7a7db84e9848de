Imports DevExpress.XtraGauges.Win.Gauges.Digital

''' <summary>
''' An indicator: the number of records of TABLE (in the period of DATEFIELD), or their total of
''' FIELD, on a digital gauge.
''' </summary>
Partial Friend Class CDIndicatore

    Private Indicatore As DigitalGauge

    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.Indicatore
        End Get
    End Property

    Public Overrides Sub AggiornaDati(NomeTabella As String)
        If Not DaAggiornare(NomeTabella) Then Exit Sub
        LabelControl1.Text = Testo("TITLE")
        Dim DT As DataTable = LeggiRecord(MMain.Errore)
        MostraErrore(MMain.Errore)
        If IsNothing(Indicatore) Then
            Indicatore = GaugeControl1.AddDigitalGauge()
            Indicatore.AddDefaultElements()
        End If
        Indicatore.Text = Format(If(IsNothing(DT), 0, Totale(DT)), "0.##")
        Indicatore.DigitCount = Math.Max(Indicatore.Text.Length, 4)
    End Sub

    Public Overrides Sub ImpostaParametri()
        If ImpostaOrigine(True, "FIELD", "DATEFIELD", "PERIOD") Then AggiornaDati("")
    End Sub
End Class
