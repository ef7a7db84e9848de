''' <summary>
''' A table's reminder templates {DES, CDATA, CTITLE, CDESC}: the new-reminder menu of its rows
''' offers each one, pre-filling the reminder's date field, title and description
''' (CPocketSell.ClickDestro and .ComandiPopup). FTabella reads the rows back when PromemoriaCorretti.
''' </summary>
Friend Class FEditorPromemoria

    Public NomeTabella As String = ""
    Public TemplatePromemoria As New Newtonsoft.Json.Linq.JArray

    Public ReadOnly Property PromemoriaCorretti As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FEditorPromemoria_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = NT.TR("STYLENOTIFICATIONS") & " " & NomeTabella
        ImpostaColonne(New CColonna("descrizione", "DES", NT.TR("DESCRIPTION")),
                       New CColonna("campodata", "CDATA", NT.TR("DATE"), Campi(NomeTabella)),
                       New CColonna("titolo", "CTITLE", NT.TR("FIELDTITLE")) With {.Pulsante = True},
                       New CColonna("descrizionep", "CDESC", NT.TR("DESCRIPTION")) With {.Pulsante = True})
        Carica(TemplatePromemoria)
    End Sub

    ''' <summary>The title and description are texts of [field] placeholders, composed in FEditorAbbinamento.</summary>
    Protected Overrides Function PremutoPulsante(C As CColonna, R As DataRow) As Object
        Dim F As New FEditorAbbinamento With {.Text = Text, .SoloTabella = True, .NomeTabella = NomeTabella}
        F.Label1.Text = C.Etichetta
        F.Testo.Text = R(C.Nome).ToString
        F.ShowDialog()
        Return If(F.AbbinamentoCorretto, F.Testo.Text, Nothing)
    End Function

End Class
