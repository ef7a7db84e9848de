''' <summary>
''' A summary table: the records of TABLE (in the period of DATEFIELD) by the value of GROUP, each
''' group with its number of records and, when FIELD is set, its total of FIELD.
''' </summary>
Partial Friend Class CDTabellaRiassunto

    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.TabellaRiepilogativa
        End Get
    End Property

    Public Overrides Sub AggiornaDati(NomeTabella As String)
        If Not DaAggiornare(NomeTabella) Then Exit Sub
        LabelControl1.Text = Testo("TITLE")
        Dim DT As DataTable = LeggiRecord(MMain.Errore)
        If IsNothing(DT) Then
            MostraErrore(MMain.Errore)
            GridControl1.DataSource = Nothing
            Exit Sub
        End If
        Dim Riassunto As New DataTable
        Dim Colonne As New List(Of String) From {If(Testo("GROUP") = "", NT.TR("GROUP"), EtichettaCampo(Testo("GROUP"))), NT.TR("NUMBERREC")}
        If Testo("FIELD") <> "" Then Colonne.Add(EtichettaCampo(Testo("FIELD")))
        For Each C As String In Colonne
            While Riassunto.Columns.Contains(C)
                C &= " "
            End While
            Riassunto.Columns.Add(C, If(Riassunto.Columns.Count = 0, GetType(String), GetType(Double)))
        Next
        For Each G In Raggruppa(DT)
            Dim R As DataRow = Riassunto.NewRow
            R(0) = EtichettaGruppo(G.Key)
            R(1) = G.Value(0)
            If Riassunto.Columns.Count > 2 Then R(2) = G.Value(1)
            Riassunto.Rows.Add(R)
        Next
        GridView1.Columns.Clear()
        GridControl1.DataSource = Riassunto
    End Sub

    Public Overrides Sub ImpostaParametri()
        If ImpostaOrigine(True, "GROUP", "FIELD", "DATEFIELD", "PERIOD") Then AggiornaDati("")
    End Sub
End Class
