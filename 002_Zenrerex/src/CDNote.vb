''' <summary>
''' A note: a title (TITLE, LabelControl1) and the text typed in MemoEdit1, kept in TEXT so that it
''' is saved with the layout.
''' </summary>
Partial Friend Class CDNote

    Private Caricato As Boolean

    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.Note
        End Get
    End Property

    Public Overrides Sub AggiornaDati(NomeTabella As String)
        LabelControl1.Text = Testo("TITLE")
        If Not Caricato Then MemoEdit1.Text = Testo("TEXT")
    End Sub

    Public Overrides Sub ImpostaParametri()
        If ImpostaOrigine(False) Then AggiornaDati("")
    End Sub

    Private Sub MemoEdit1_EditValueChanged(sender As Object, e As EventArgs) Handles MemoEdit1.EditValueChanged
        Caricato = True
        Parametri("TEXT") = MemoEdit1.Text
    End Sub
End Class
