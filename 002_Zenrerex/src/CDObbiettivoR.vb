Imports DevExpress.XtraGauges.Win.Gauges.Circular

''' <summary>
''' A value against a goal: the number of records of TABLE (in the period of DATEFIELD), or their
''' total of FIELD, on a round gauge whose scale ends at GOAL; the title tells value, goal and share.
''' </summary>
Partial Friend Class CDObbiettivoR

    Private Scala As ArcScaleComponent

    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.ObbiettivoRotondo
        End Get
    End Property

    Public Overrides Sub AggiornaDati(NomeTabella As String)
        If Not DaAggiornare(NomeTabella) Then Exit Sub
        Dim DT As DataTable = LeggiRecord(MMain.Errore)
        MostraErrore(MMain.Errore)
        Dim Valore As Double = If(IsNothing(DT), 0, Totale(DT))
        Dim Obiettivo As Double = Numero("GOAL", 100)
        If IsNothing(Scala) Then
            Dim G As CircularGauge = GaugeControl1.AddCircularGauge()
            G.AddDefaultElements()
            Scala = G.Scales(0)
        End If
        Scala.MinValue = 0
        Scala.MaxValue = CSng(Math.Max(Obiettivo, 1))
        Scala.Value = CSng(Math.Min(Math.Max(Valore, 0), Scala.MaxValue))
        LabelControl1.Text = Testo("TITLE") & " " & Format(Valore, "#,##0.##") & " / " & Format(Obiettivo, "#,##0.##") &
            If(Obiettivo <> 0, " (" & Format(Valore / Obiettivo, "0%") & ")", "")
    End Sub

    Public Overrides Sub ImpostaParametri()
        If ImpostaOrigine(True, "FIELD", "DATEFIELD", "PERIOD", "GOAL") Then AggiornaDati("")
    End Sub
End Class
