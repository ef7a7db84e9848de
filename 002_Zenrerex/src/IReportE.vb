''' <summary>
''' A report loaded from report_*.dll (class CReportZenrerex).
''' </summary>
Public Interface IReportE
    Property N4 As CZenrerex
    Property Seed As String
    Property GGUID As String
End Interface
