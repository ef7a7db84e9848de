''' <summary>
''' A table's comments {DESC, TAB, ABBI}: from a grid of its rows the user picks a row of the table
''' TAB as a comment, whose fields fill the paired fields (CPocketSell.PulsanteCommentiTabella).
''' FTabella reads the rows back when StatoCommenti.
''' </summary>
Friend Class FCommentiDOC

    Public tablenamePadre As String = ""
    Public Commenti As New List(Of Object)

    Public ReadOnly Property StatoCommenti As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FCommentiDOC_Load(sender As Object, e As EventArgs) Handles Me.Load
        ImpostaColonne(New CColonna("descrizione", "DESC", NT.TR("DESCRIPTION")),
                       New CColonna("tabella", "TAB", NT.TR("TABLE"), Tabelle()) With {.SoloElenco = True},
                       New CColonna("abbinamenti", "ABBI", NT.TR("MATCHES")) With {.Sottocolonne = {}})
        Carica(Commenti)
    End Sub

    ''' <summary>A pairing takes a field of the comment's table to a field of this one.</summary>
    Protected Overrides Function ColonneLista(C As CColonna, R As DataRow) As CColonna()
        Return Abbinamenti(C.Nome, C.Chiave, C.Etichetta, Campi(R("tabella").ToString), Campi(tablenamePadre)).Sottocolonne
    End Function

End Class
