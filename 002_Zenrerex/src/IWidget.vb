' Contract for a widget that holds JObject parameters and a CDashBoard parent, and receives a
' table name through AggiornaDati.
Imports Newtonsoft.Json.Linq

Friend Interface IWidget
    Property NomeWidget As String
    Property Parametri As JObject
    Sub ImpostaParametri()
    ReadOnly Property TipoWidget As CDashBoard.TipoWidget
    Property Padre As CDashBoard
    Property TagC As Object
    Property DockC As DockStyle
    Sub AggiornaDati(NomeTabella As String)
End Interface
