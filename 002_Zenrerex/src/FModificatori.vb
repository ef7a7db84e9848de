''' <summary>
''' A table's mass modifiers {DESC, CPMOD, CPVAL}: from a grid of its rows the user raises, lowers or
''' resets by a percentage the value field CPVAL, keeping the modifier tokens in CPMOD
''' (CPocketSell.PulsanteModificatoriTabella, CEspressioni.RisolviModificatori). FTabella reads the
''' rows back when StatoModificatori.
''' </summary>
Friend Class FModificatori

    Public tablenamePadre As String = ""
    Public Modificatori As New List(Of Object)

    Public ReadOnly Property StatoModificatori As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FModificatori_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim CampiTabella As List(Of String) = Campi(tablenamePadre)
        ImpostaColonne(New CColonna("descrizione", "DESC", NT.TR("DESCRIPTION")),
                       New CColonna("camposalvataggio", "CPMOD", NT.TR("MODIFIERSMASSIVE"), CampiTabella),
                       New CColonna("campovalore", "CPVAL", NT.TR("FIELDSVALUE"), CampiTabella))
        Carica(Modificatori)
    End Sub

End Class
