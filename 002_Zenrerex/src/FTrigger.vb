''' <summary>
''' A table's read triggers: when the field of "key", or a field of the conditions, changes on a
''' card or a row and the conditions hold, the first row its SQL finds fills the paired fields
''' (CEspressioni.CalcolaTriggerDettaglio and CalcolaTriggerTabella). FTabella reads the rows back
''' when TriggerCorretti.
''' </summary>
Friend Class FTrigger

    Public NomeTabellaPadre As String = ""
    Public Trigger As New List(Of Object)

    Public ReadOnly Property TriggerCorretti As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FTrigger_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim CampiTabella As List(Of String) = Campi(NomeTabellaPadre)
        ImpostaColonne(New CColonna("nomecampo", "key", NT.TR("FIELD"), CampiTabella),
                       New CColonna("stringasql", "sql", "SQL"),
                       Abbinamenti("abbinamenti", "ABBI", NT.TR("MATCHES"), Nothing, CampiTabella),
                       CCondizione.Colonna(CampiTabella))
        Carica(Trigger)
    End Sub

End Class
