''' <summary>
''' The user's reminders not yet read (so_notifications assigned to the user or made by the user),
''' by date; PERIOD keeps only those whose date falls in that period.
''' </summary>
Partial Friend Class CDPromemoria

    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.Promemoria
        End Get
    End Property

    Public Overrides Sub AggiornaDati(NomeTabella As String)
        LabelControl1.Text = If(Testo("TITLE") = "", NT.TR("ACTIVEREMINDER"), Testo("TITLE"))
        Dim DT As DataTable = LeggiRecord("so_notifications", "date", MMain.Errore)
        If IsNothing(DT) Then
            MostraErrore(MMain.Errore)
            Exit Sub
        End If
        Dim Elenco As New DataTable
        Elenco.Columns.Add(NT.TR("DATE"), GetType(Date))
        Elenco.Columns.Add(NT.TR("REMINDER"), GetType(String))
        Elenco.Columns.Add(NT.TR("DESCRIPTION"), GetType(String))
        For Each R As DataRow In DT.Rows
            If Val(R("read").ToString) <> 0 Then Continue For
            ' uta holds the ids of the users the reminder is assigned to, separated by "|".
            If Not Split(R("uta").ToString, "|").Contains(NT.Sistema.IDUtente.ToString) AndAlso R("utc").ToString <> NT.Sistema.NomeUtente Then Continue For
            Elenco.Rows.Add(R("date"), R("notificationtitle"), R("notificationdescription"))
        Next
        Elenco.DefaultView.Sort = "[" & NT.TR("DATE") & "]"
        GridView1.Columns.Clear()
        GridControl1.DataSource = Elenco.DefaultView.ToTable
    End Sub

    Public Overrides Sub ImpostaParametri()
        If ImpostaOrigine(False, "PERIOD") Then AggiornaDati("")
    End Sub
End Class
