' Stand-in for DevExpress (DevExpress.XtraSpreadsheet): part of the DevExpress stand-in, written from the
' project's calls. The control loads a workbook (.xlsx, .xls and .csv through ExcelDataReader) and gives
' its cells; the project keeps it hidden, so it draws nothing.
Imports System.IO
Imports DevExpress.Spreadsheet
Imports ExcelDataReader

Namespace DevExpress.XtraSpreadsheet

    Public Class SpreadsheetControl
        Inherits Control

        Public Property MenuManager As Object
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel

        Public ReadOnly Property Document As New Workbook

        Public ReadOnly Property ActiveWorksheet As Worksheet
            Get
                Return If(Document.Worksheets.Count = 0, Nothing, Document.Worksheets(Document.IndiceAttivo))
            End Get
        End Property

        ''' <summary>Reads every sheet of the file; the workbook's active sheet becomes ActiveWorksheet.</summary>
        Public Sub LoadDocument(ByVal fileName As String)
            Dim csv As Boolean = String.Equals(Path.GetExtension(fileName), ".csv", StringComparison.OrdinalIgnoreCase)
            Dim fogli As New List(Of Worksheet)
            Dim attivo As Integer = 0
            Using flusso As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using lettore As IExcelDataReader = If(csv, ExcelReaderFactory.CreateCsvReader(flusso), ExcelReaderFactory.CreateReader(flusso))
                    Do
                        Dim foglio As New Worksheet
                        If lettore.IsActiveSheet Then attivo = fogli.Count
                        While lettore.Read()
                            Dim riga(lettore.FieldCount - 1) As CellValue
                            For c As Integer = 0 To riga.Length - 1
                                Dim v As Object = lettore.GetValue(c)
                                riga(c) = If(csv AndAlso TypeOf v Is String AndAlso CStr(v) <> "", CellValue.DaTesto(CStr(v)), New CellValue(v))
                            Next
                            foglio.Righe.Add(riga)
                        End While
                        fogli.Add(foglio)
                    Loop While lettore.NextResult()
                End Using
            End Using
            Document.Worksheets.Clear()
            Document.Worksheets.AddRange(fogli)
            Document.IndiceAttivo = attivo
        End Sub
    End Class

End Namespace
