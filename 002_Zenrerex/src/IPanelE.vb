''' <summary>
''' A side panel of the record card, loaded from panel_*.dll (class CPanelZenrerex). Setup runs
''' once per new Version; Load, Save and Delete follow the card.
''' </summary>
Public Interface IPanelE
    Property N4 As CZenrerex
    Property SEED As String
    Property GGUID As String
    Property TableName As String
    Property Version As Integer
    Property Detail As CZenrerex.CDetail
    Function Setup(errorn As CZenrerex.CError) As Boolean
    Function Load(errorn As CZenrerex.CError) As Boolean
    Function Save(errorn As CZenrerex.CError) As Boolean
    Function Delete(errorn As CZenrerex.CError) As Boolean
End Interface
