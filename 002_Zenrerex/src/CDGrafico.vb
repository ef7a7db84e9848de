Imports DevExpress.XtraCharts

''' <summary>
''' What the chart widgets share: the records of TABLE (in the period of DATEFIELD) grouped by
''' GROUP, one point per group giving its number of records, or its total of FIELD when set.
''' </summary>
Partial Friend Class CDGrafico

    Protected Overridable ReadOnly Property TipoVista As ViewType
        Get
            Return ViewType.Bar
        End Get
    End Property

    Public Overrides Sub AggiornaDati(NomeTabella As String)
        If Not DaAggiornare(NomeTabella) Then Exit Sub
        LabelControl1.Text = Testo("TITLE")
        ChartControl1.Series.Clear()
        Dim DT As DataTable = LeggiRecord(MMain.Errore)
        If IsNothing(DT) Then
            MostraErrore(MMain.Errore)
            Exit Sub
        End If
        Dim S As New Series(If(Testo("FIELD") = "", NT.TR("NUMBERREC"), EtichettaCampo(Testo("FIELD"))), TipoVista)
        For Each G In Raggruppa(DT)
            S.Points.Add(New SeriesPoint(EtichettaGruppo(G.Key), If(Testo("FIELD") = "", G.Value(0), G.Value(1))))
        Next
        ChartControl1.Series.Add(S)
    End Sub

    Public Overrides Sub ImpostaParametri()
        If ImpostaOrigine(True, "GROUP", "FIELD", "DATEFIELD", "PERIOD") Then AggiornaDati("")
    End Sub
End Class
