''' <summary>
''' Composes a text of [field] placeholders (a title, a subtitle, an expression): the list on the
''' right offers the fields of NomeTabella and, unless SoloTabella, those of the tables in Tabelle
''' as [table.field]; PerEspressioni adds the functions CEspressioni knows. A double click inserts
''' the entry at the cursor. OK sets AbbinamentoCorretto; X leaves the text as it was.
''' </summary>
Friend Class FEditorAbbinamento

    Public NomeTabella As String = ""
    Public SoloTabella As Boolean = True
    Public PerEspressioni As Boolean = False
    Public Tabelle As New List(Of String)
    Public AbbinamentoCorretto As Boolean = False

    Private Sub FEditorAbbinamento_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SimpleButton1.Text = NT.TR("OK")
        ListBox1.Items.AddRange(FEditorRegole.Campi(NomeTabella).ToArray)
        If Not SoloTabella Then
            For Each T As String In Tabelle
                ListBox1.Items.AddRange(FEditorRegole.Campi(T, False).Select(Function(C) "[" & T & "." & C & "]").ToArray)
            Next
        End If
        If PerEspressioni Then ListBox1.Items.AddRange({"ROO()", "SUM()", "IF(?:)", "DAYS(:)", "HOURS(:)"})
    End Sub

    Private Sub ListBox1_DoubleClick(sender As Object, e As EventArgs) Handles ListBox1.DoubleClick
        If IsNothing(ListBox1.SelectedItem) Then Exit Sub
        Testo.SelectedText = ListBox1.SelectedItem.ToString
        Testo.Focus()
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        AbbinamentoCorretto = True
        Close()
    End Sub

End Class
