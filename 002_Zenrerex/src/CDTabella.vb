''' <summary>
''' A table's rows: the records of TABLE (in the period of DATEFIELD) in a grid with the table's
''' columns, as DB.GeneraGrigliaDati builds them.
''' </summary>
Partial Friend Class CDTabella

    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.TabellaGenerica
        End Get
    End Property

    Public Overrides Sub AggiornaDati(NomeTabella As String)
        If Not DaAggiornare(NomeTabella) Then Exit Sub
        LabelControl1.Text = Testo("TITLE")
        Dim DT As DataTable = LeggiRecord(MMain.Errore)
        If IsNothing(DT) OrElse Not DB.GeneraGrigliaDati(NT.Sistema, Testo("TABLE"), GridView1, False, MMain.Errore) Then
            MostraErrore(MMain.Errore)
            Exit Sub
        End If
        GridControl1.DataSource = DT
    End Sub

    Public Overrides Sub ImpostaParametri()
        If ImpostaOrigine(True, "DATEFIELD", "PERIOD") Then AggiornaDati("")
    End Sub
End Class
