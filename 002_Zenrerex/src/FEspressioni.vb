Imports Newtonsoft.Json.Linq

''' <summary>
''' A table's expressions {key: "[field]", exp}: the field takes the value computed from the others
''' on every change of a card or a row (CEspressioni). RigaTabella is the table's so_tables row, its
''' param already holding the settings being edited (the additional tables and the type, whose
''' fields the expression editor offers). FTabella reads the grid back when EspressioniCorrette.
''' </summary>
Friend Class FEspressioni

    Public RigaTabella As DataRow
    Private SottoTabelle As New List(Of String)

    Public ReadOnly Property EspressioniCorrette As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FEspressioni_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim Nome As String = RigaTabella("tablename").ToString
        Dim Param As String = RigaTabella("param").ToString
        Dim P As JObject = If(Param = "", New JObject, JObject.Parse(Param))
        If Not IsNothing(P("additionals_tables")) Then SottoTabelle.AddRange(P("additionals_tables").Select(Function(T) T.ToString))
        If Not IsNothing(P("TTYPE")) AndAlso CInt(P("TTYPE")) = 4 Then SottoTabelle.Add(Nome & NT.SuffissoRighe)
        ImpostaColonne(New CColonna("nomecampo", "key", NT.TR("FIELD"), Campi(Nome)) With {.SoloElenco = True},
                       New CColonna("valori", "exp", NT.TR("MATHEXPRESSION")) With {.Pulsante = True})
        Dim Espressioni As String = RigaTabella("expressions").ToString
        Carica(JArray.Parse(If(Espressioni = "", "[]", Espressioni)))
    End Sub

    Protected Overrides Function PremutoPulsante(C As CColonna, R As DataRow) As Object
        Dim F As New FEditorAbbinamento With {.Text = Text, .PerEspressioni = True, .SoloTabella = False, .NomeTabella = RigaTabella("tablename").ToString}
        F.Tabelle.AddRange(SottoTabelle)
        F.Label1.Text = R("nomecampo").ToString
        F.Testo.Text = R("valori").ToString
        F.ShowDialog()
        Return If(F.AbbinamentoCorretto, F.Testo.Text, Nothing)
    End Function

End Class
