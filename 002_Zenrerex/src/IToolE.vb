''' <summary>
''' Contract for a tool bound to a table. Its three Execute methods take a whole program, a CDetail,
''' or one DataRow of a CTableView. The nested ToolType enum names those kinds, with Null as 0.
''' </summary>
Public Interface IToolE
    Property TableName As String
    Property [Type] As IToolE.ToolType
    Property ToolName As String
    Property N4 As CZenrerex
    Property Seed As String
    Function ExecuteProgram(errorn As CZenrerex.CError) As Boolean
    Function ExecuteDetail(detail As CZenrerex.CDetail, errorn As CZenrerex.CError) As Boolean
    Function ExecuteTableRow(table As CZenrerex.CTableView, row As DataRow, errorn As CZenrerex.CError) As Boolean
    Property GGUID As String

    Enum ToolType As Integer
        Null = 0
        FormDetail = 1
        TableRow = 2
        Program = 3
    End Enum
End Interface
