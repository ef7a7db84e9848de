''' <summary>
''' A report loaded from report_*.dll (class CReportZenrerex). The reports page (CElencoReport) lists
''' it under ReportName and runs it with Execute.
''' </summary>
Public Interface IReportE
    Property N4 As CZenrerex
    Property Seed As String
    Property GGUID As String
    Property ReportName As String
    Function Execute(errorn As CZenrerex.CError) As Boolean
End Interface
