''' <summary>
''' A module's tab page (dashboard, list, welcome page), found as the first control of its tab.
''' </summary>
Friend Interface IPagina
    ReadOnly Property Tabella As CTabella
    Property VisualizzaTabella As Boolean
    Property Cestino As Integer
    Property Editabile As Boolean
    Property NumeroArchivio As Integer
    Property PaginaTAB As DevExpress.XtraTab.XtraTabPage
    Property TipoModulo As CDati.TipoModulo
    Property VoceMenu As FMain.CVoceMenu
    Function CaricaDati(StringaSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean
    Sub AggiornaDati(NomeTabella As String)
End Interface
