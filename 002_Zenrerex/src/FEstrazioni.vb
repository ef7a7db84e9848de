Imports Newtonsoft.Json.Linq

''' <summary>
''' A table's extractions: when a card is saved, the rows of one of its additional tables (FROM) are
''' grouped (GRUP) and summed (SUM) into the table TO, rebuilt each time when R is 1 (CDati.SalvataggioDettaglio).
''' FTabella reads the rows back when EstrazioniCorrette.
''' </summary>
Friend Class FEstrazioni

    Public RigaTabella As DataRow
    Public Estrazioni As New List(Of Object)
    Private Aggiuntive As New List(Of String)

    ''' <summary>The source tables offered: a copy, so the caller may change its list afterwards.</summary>
    Public WriteOnly Property TabelleAggiuntive As JArray
        Set(value As JArray)
            Aggiuntive = value.Select(Function(T) T.ToString).ToList
        End Set
    End Property

    Public ReadOnly Property EstrazioniCorrette As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FEstrazioni_Load(sender As Object, e As EventArgs) Handles Me.Load
        ImpostaColonne(New CColonna("tabellaaggiuntiva", "FROM", NT.TR("ADDICTIONALTABLE"), Aggiuntive) With {.SoloElenco = True},
                       New CColonna("tabella", "TO", NT.TR("TABLE"), Tabelle()) With {.SoloElenco = True},
                       New CColonna("cancella", "R", NT.TR("REBUILD")) With {.Tipo = GetType(Integer), .Check = True},
                       New CColonna("abbinamenti", "ABBI", NT.TR("MATCHES")) With {.Sottocolonne = {}})
        Carica(Estrazioni)
    End Sub

    ''' <summary>A pairing takes a field of the source row to a field of the target, grouping by it or summing it.</summary>
    Protected Overrides Function ColonneLista(C As CColonna, R As DataRow) As CColonna()
        Return {New CColonna("FROM", "FROM", NT.TR("FROM"), Campi(R("tabellaaggiuntiva").ToString)),
                New CColonna("TO", "TO", NT.TR("TO"), Campi(R("tabella").ToString)),
                New CColonna("f", "f", NT.TR("FUNCTIONS"), {"GRUP", "SUM"}) With {.SoloElenco = True}}
    End Function

End Class
