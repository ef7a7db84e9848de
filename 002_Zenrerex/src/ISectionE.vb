''' <summary>
''' Contract for a section shown on a Control panel for a named table. Its Initialize, Refresh and
''' Add report failures through a CZenrerex.CError and return a Boolean.
''' </summary>
Public Interface ISectionE
    Property N4 As CZenrerex
    Property SectionName As String
    Property GGUID As String
    Property Panel As Control
    Property TabelName As String
    Property SEED As String
    Function Initialize(errorn As CZenrerex.CError) As Boolean
    Function Refresh(errorn As CZenrerex.CError) As Boolean
    Property UseAdd As Boolean
    Property LabelAdd As String
    Function Add(errorn As CZenrerex.CError) As Boolean
End Interface
