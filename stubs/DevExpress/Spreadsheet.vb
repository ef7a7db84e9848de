' Stand-in for DevExpress (DevExpress.Spreadsheet): part of the DevExpress stand-in, written from the
' project's calls. A workbook is its sheets' cell values, read by SpreadsheetControl.LoadDocument.
Imports System.Globalization

Namespace DevExpress.Spreadsheet

    ''' <summary>The value of one cell: Nothing (empty), String, Double, Boolean or DateTime.</summary>
    Public Class CellValue
        Private ReadOnly _valore As Object

        Friend Sub New(ByVal valore As Object)
            If IsNothing(valore) OrElse IsDBNull(valore) OrElse (TypeOf valore Is String AndAlso CStr(valore) = "") Then
                _valore = Nothing
            ElseIf TypeOf valore Is String OrElse TypeOf valore Is Boolean OrElse TypeOf valore Is DateTime OrElse TypeOf valore Is Double Then
                _valore = valore
            ElseIf TypeOf valore Is TimeSpan Then
                _valore = DateTime.FromOADate(CType(valore, TimeSpan).TotalDays)
            ElseIf Information.IsNumeric(valore) Then
                _valore = CDbl(valore)
            Else
                _valore = valore.ToString
            End If
        End Sub

        ''' <summary>A text cell of a .csv file takes the kind that its text reads as, as a spreadsheet does on opening it.</summary>
        Friend Shared Function DaTesto(ByVal testo As String) As CellValue
            Dim d As Double, b As Boolean, dt As DateTime
            If Double.TryParse(testo, NumberStyles.Float, CultureInfo.CurrentCulture, d) OrElse Double.TryParse(testo, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return New CellValue(d)
            If Boolean.TryParse(testo, b) Then Return New CellValue(b)
            If testo.IndexOfAny("/-.".ToCharArray) > 0 AndAlso DateTime.TryParse(testo, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then Return New CellValue(dt)
            Return New CellValue(testo)
        End Function

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _valore Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsText As Boolean
            Get
                Return TypeOf _valore Is String
            End Get
        End Property
        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return TypeOf _valore Is Double
            End Get
        End Property
        Public ReadOnly Property IsBoolean As Boolean
            Get
                Return TypeOf _valore Is Boolean
            End Get
        End Property
        Public ReadOnly Property IsDateTime As Boolean
            Get
                Return TypeOf _valore Is DateTime
            End Get
        End Property
        Public ReadOnly Property TextValue As String
            Get
                Return If(IsText, CStr(_valore), Nothing)
            End Get
        End Property
        Public ReadOnly Property NumericValue As Double
            Get
                Return If(IsNumeric, CDbl(_valore), 0)
            End Get
        End Property
        Public ReadOnly Property BooleanValue As Boolean
            Get
                Return IsBoolean AndAlso CBool(_valore)
            End Get
        End Property
        Public ReadOnly Property DateTimeValue As DateTime
            Get
                Return If(IsDateTime, CDate(_valore), DateTime.MinValue)
            End Get
        End Property

        Public Overrides Function ToString() As String
            If IsBoolean Then Return If(CBool(_valore), "TRUE", "FALSE")
            Return If(_valore Is Nothing, "", _valore.ToString)
        End Function
    End Class

    ''' <summary>A cell found by a search.</summary>
    Public Class Cell
        Friend Sub New(ByVal riga As Integer)
            RowIndex = riga
        End Sub
        Public ReadOnly Property RowIndex As Integer
    End Class

    ''' <summary>A block of cells from A1: its size in rows and columns.</summary>
    Public Class Range
        Friend Sub New(ByVal righe As Integer, ByVal colonne As Integer)
            RowCount = righe
            ColumnCount = colonne
        End Sub
        Public ReadOnly Property RowCount As Integer
        Public ReadOnly Property ColumnCount As Integer
    End Class

    Public Class ExternalWorksheet
        ''' <summary>Each row's values by 0-based column.</summary>
        Friend ReadOnly Righe As New List(Of CellValue())

        ''' <summary>The value at the 0-based column and row; outside the data it is empty.</summary>
        Public Function GetCellValue(ByVal columnIndex As Integer, ByVal rowIndex As Integer) As CellValue
            If rowIndex < 0 OrElse rowIndex >= Righe.Count OrElse columnIndex < 0 OrElse columnIndex >= Righe(rowIndex).Length Then Return New CellValue(Nothing)
            Return Righe(rowIndex)(columnIndex)
        End Function
    End Class

    Public Class Worksheet
        Inherits ExternalWorksheet

        ''' <summary>From A1 to the last row and the last column that hold a value.</summary>
        Public Function GetDataRange() As Range
            Dim ultimaRiga As Integer = 0, ultimaColonna As Integer = 0
            For r As Integer = 0 To Righe.Count - 1
                For c As Integer = Righe(r).Length - 1 To 0 Step -1
                    If Not Righe(r)(c).IsEmpty Then
                        ultimaRiga = r + 1
                        ultimaColonna = Math.Max(ultimaColonna, c + 1)
                        Exit For
                    End If
                Next
            Next
            Return New Range(ultimaRiga, ultimaColonna)
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Worksheets As New List(Of Worksheet)
        Friend IndiceAttivo As Integer

        ''' <summary>The cells of the active worksheet whose text holds the given text (any case), row by row.</summary>
        Public Function Search(ByVal text As String) As IEnumerable(Of Cell)
            Dim trovate As New List(Of Cell)
            If Worksheets.Count = 0 Then Return trovate
            Dim foglio As Worksheet = Worksheets(IndiceAttivo)
            For r As Integer = 0 To foglio.Righe.Count - 1
                For c As Integer = 0 To foglio.Righe(r).Length - 1
                    If foglio.GetCellValue(c, r).ToString.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 Then trovate.Add(New Cell(r))
                Next
            Next
            Return trovate
        End Function
    End Class

End Namespace
