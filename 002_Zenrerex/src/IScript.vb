''' <summary>
''' A compiled VB script (NT.GeneraScript). Public, because the scripts are compiled against the
''' program and implement it from their own assembly; for that reason the program's own types
''' travel as Object. Each event kind calls its own form: program, card, card field, table row,
''' row by table name and gguid, and row field. All return False to stop the job, with the
''' program's CErrore (passed by value: the script fills it, never replaces it) set.
''' </summary>
Public Interface IScript
    Function Execute(FM As Object, NT As Object, DB As Object, errore As Object) As Boolean
    Function Execute(FM As Object, NT As Object, DB As Object, Dettaglio As Object, errore As Object) As Boolean
    Function Execute(FM As Object, NT As Object, DB As Object, Dettaglio As Object, Campo As Object, errore As Object) As Boolean
    Function Execute(FM As Object, NT As Object, DB As Object, Tabella As Object, Riga As DataRow, errore As Object) As Boolean
    Function Execute(FM As Object, NT As Object, DB As Object, NomeTabella As String, GGUID As String, errore As Object) As Boolean
    Function Execute(FM As Object, NT As Object, DB As Object, Tabella As Object, Riga As DataRow, Campo As Object, errore As Object) As Boolean
End Interface
