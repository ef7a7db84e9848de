''' <summary>
''' A table's write triggers: when a card is saved and the conditions hold, the SQL runs with the
''' card's [field] values (CDati.SalvataggioDettaglio; CDati.SalvataggioTabella for the rows of a table). FTabella reads the rows back
''' when TriggerCorretti.
''' </summary>
Friend Class FTriggerW

    Public NomeTabellaPadre As String = ""
    Public Trigger As New List(Of Object)

    Public ReadOnly Property TriggerCorretti As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FTriggerW_Load(sender As Object, e As EventArgs) Handles Me.Load
        ImpostaColonne(New CColonna("stringasql", "sql", "SQL"), CCondizione.Colonna(Campi(NomeTabellaPadre)))
        Carica(Trigger)
    End Sub

End Class
