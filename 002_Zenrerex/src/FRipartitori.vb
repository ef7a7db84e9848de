Imports Newtonsoft.Json

''' <summary>
''' A table's value allocators {DES, DAT}: a card's value is split over the rows of the table TAA,
''' its fields CDP, CRIP, CVP, PAP on this table and CDA, CVA, PAA on TAA, with the pairings ABBI
''' and ABBIV (the card's allocator panel; CSistema.CaricaConfermeRipartitori and CDati.CampoEliminabile,
''' .ArchivioCestino, .EliminazioneDefinitiva read DAT too). The grid shows DAT's keys as columns; OK puts them together into "imposta",
''' which FTabella reads back when RipartitoriCorretti.
''' </summary>
Friend Class FRipartitori

    Public NomeTabellaPadre As String = ""
    Public Ripartitori As New Newtonsoft.Json.Linq.JArray

    Public ReadOnly Property RipartitoriCorretti As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FRipartitori_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = NT.TR("VALUEALLOCATORS") & " " & NomeTabellaPadre
        Dim CampiTabella As List(Of String) = Campi(NomeTabellaPadre)
        Dim Lista As New List(Of CColonna) From {New CColonna("descrizione", "DES", NT.TR("DESCRIPTION")),
                                                  New CColonna("taa", "DAT.TAA", NT.TR("TABLE"), Tabelle()) With {.SoloElenco = True}}
        For Each K As String In {"CDP", "CRIP", "CVP", "PAP"}
            Lista.Add(New CColonna(LCase(K), "DAT." & K, NT.TR(K), CampiTabella))
        Next
        For Each K As String In {"CDA", "CVA", "PAA"}
            Lista.Add(New CColonna(LCase(K), "DAT." & K, NT.TR(K)))
        Next
        Lista.Add(New CColonna("abbi", "DAT.ABBI", NT.TR("MATCHES")) With {.Sottocolonne = {}})
        Lista.Add(New CColonna("abbiv", "DAT.ABBIV", NT.TR("MATCHES") & " " & NT.TR("VALUE")) With {.Sottocolonne = {}})
        ImpostaColonne(Lista.ToArray)
        Carica(Ripartitori)
    End Sub

    ''' <summary>A pairing takes a field of this table to a field of the rows table TAA.</summary>
    Protected Overrides Function ColonneLista(C As CColonna, R As DataRow) As CColonna()
        Return Abbinamenti(C.Nome, C.Chiave, C.Etichetta, Campi(NomeTabellaPadre), Campi(R("taa").ToString)).Sottocolonne
    End Function

    Protected Overrides Function Controlla() As Boolean
        Dim T As DataTable = CTabella1.TabellaDati
        If Not T.Columns.Contains("imposta") Then T.Columns.Add("imposta", GetType(String))
        For Each R As DataRow In T.Rows
            If R.RowState <> DataRowState.Deleted Then R("imposta") = ComeJObject(R)("DAT").ToString(Formatting.None)
        Next
        Return True
    End Function

End Class
