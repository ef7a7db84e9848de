''' <summary>
''' A table's suspended documents: how the rows of a sub-table of its card (TAAR, quantity TQTAR)
''' are fulfilled by the rows of other documents (link CPCOL to TACONF.CPCONF, recovered rows TARE
''' with quantity TQTRE, filter SQL, grouping CDESC, archive TARC.ARC) and which fields pass over
''' (ABBI, and ABBIA for the grouped rows). The card's pending-documents panel applies them;
''' FTabella reads the rows back when StatiDocumentiInSospeso.
''' </summary>
Friend Class FDocumentiSospeso

    Public NomeTabellaPadre As String = ""
    Public DocumentiInSospeso As New List(Of Object)

    Public ReadOnly Property StatiDocumentiInSospeso As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FDocumentiSospeso_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim TT As List(Of String) = Tabelle()
        ImpostaColonne(New CColonna("campocollegamento", "CPCOL", NT.TR("CPCOL"), Campi(NomeTabellaPadre, False)),
                       New CColonna("sottotabellaraccolta", "TAAR", NT.TR("TAAR"), TT),
                       New CColonna("campoqtasottotabellaraccolta", "TQTAR", NT.TR("TQTAR")),
                       New CColonna("tabellacampocollegamento", "TACONF", NT.TR("TACONF"), TT),
                       New CColonna("campocollegamentoarrivo", "CPCONF", NT.TR("CPCONF")),
                       New CColonna("tabellarecuperorighe", "TARE", NT.TR("TARE"), TT),
                       New CColonna("campoqtarecupero", "TQTRE", NT.TR("TQTRE")),
                       New CColonna("filtrosql", "SQL", "SQL"),
                       New CColonna("campoaccorpamento", "CDESC", NT.TR("CDESC")),
                       New CColonna("tabellaarchivi", "TARC", NT.TR("TARC"), TT),
                       New CColonna("archivio", "ARC", NT.TR("ARCHIVE")),
                       Abbinamenti("abbinamenti", "ABBI", NT.TR("MATCHES")),
                       Abbinamenti("abbinamentiaccorpamento", "ABBIA", NT.TR("MATCHES") & " " & NT.TR("CDESC")))
        Carica(DocumentiInSospeso)
    End Sub

End Class
