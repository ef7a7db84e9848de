' Stand-in for DevExpress (DevExpress.XtraGrid): part of the DevExpress stand-in, written from the project's calls.
' A GridControl hosts a plain DataGridView that shows the rows of its DataSource (DataTable or DataView)
' through its MainView. The view keeps the columns, sorting, filters, focus and selection, edits cells with
' the column's repository editor placed over the cell, and raises the row and cell events.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraGrid

    Public Class GridControl
        Inherits DevExpress.XtraEditors.Container.EditorContainer
        Implements ISupportInitialize

        Public Const InvalidRowHandle As Integer = Integer.MinValue
        Public Const AutoFilterRowHandle As Integer = Integer.MinValue + 2
        Public Const NewItemRowHandle As Integer = Integer.MinValue + 1

        Friend ReadOnly Tabella As New DataGridView
        Friend ReadOnly Filtri As New Panel With {.Dock = DockStyle.Top, .Height = 24, .Visible = False}
        Friend ReadOnly Piede As New Panel With {.Dock = DockStyle.Bottom, .Height = 22, .Visible = False}
        Private _MainView As BaseView
        Private _DataSource As Object

        Public Sub New()
            Tabella.Dock = DockStyle.Fill
            Controls.Add(Tabella)
            Controls.Add(Filtri)
            Controls.Add(Piede)
            _Predefinita = New GridView
            MainView = _Predefinita
        End Sub

        ''' <summary>The view made with the control; it leaves the collection when code sets another.</summary>
        Private _Predefinita As BaseView

        Public ReadOnly Property ViewCollection As New ViewCollection(Me)

        Public Property MainView As BaseView
            Get
                Return _MainView
            End Get
            Set(value As BaseView)
                If value Is _MainView Then Return
                If _MainView IsNot Nothing Then _MainView.Scollega()
                If _MainView Is _Predefinita AndAlso _Predefinita IsNot Nothing Then ViewCollection.Remove(_Predefinita) : _Predefinita = Nothing
                _MainView = value
                If value IsNot Nothing Then
                    If Not ViewCollection.Contains(value) Then ViewCollection.Add(value)
                    value.GridControl = Me
                    value.Collega()
                End If
            End Set
        End Property

        ''' <summary>The object the code assigned (DataTable or DataView); the view shows its rows.</summary>
        Public Property DataSource As Object
            Get
                Return _DataSource
            End Get
            Set(value As Object)
                _DataSource = value
                If _MainView IsNot Nothing Then _MainView.Collega()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If _MainView IsNot Nothing Then _MainView.Collega()
        End Sub

        Private Function Vista() As ColumnView
            Return TryCast(_MainView, ColumnView)
        End Function

        Public Sub ExportToText(path As String, separator As String)
            Dim v = Vista()
            Using w As New IO.StreamWriter(path, False, System.Text.Encoding.UTF8)
                Dim testo = Function(s As String) If(s.Contains(separator) OrElse s.Contains("""") OrElse s.Contains(vbLf), """" & s.Replace("""", """""") & """", s)
                w.WriteLine(String.Join(separator, v.ColonneVisibili.Select(Function(c) testo(c.Caption))))
                For h = 0 To v.RowCount - 1
                    Dim r = h
                    w.WriteLine(String.Join(separator, v.ColonneVisibili.Select(Function(c) testo(v.GetRowCellDisplayText(r, c)))))
                Next
            End Using
        End Sub

        Public Sub ExportToText(path As String)
            ExportToText(path, vbTab)
        End Sub

        Public Sub ExportToHtml(path As String)
            Dim v = Vista()
            Dim enc = Function(s As String) Net.WebUtility.HtmlEncode(s)
            Dim sb As New System.Text.StringBuilder("<html><head><meta charset=""utf-8""></head><body><table border=""1""><tr>")
            For Each c In v.ColonneVisibili
                sb.Append("<th>").Append(enc(c.Caption)).Append("</th>")
            Next
            sb.Append("</tr>")
            For h = 0 To v.RowCount - 1
                sb.Append("<tr>")
                For Each c In v.ColonneVisibili
                    sb.Append("<td>").Append(enc(v.GetRowCellDisplayText(h, c))).Append("</td>")
                Next
                sb.Append("</tr>")
            Next
            sb.Append("</table></body></html>")
            IO.File.WriteAllText(path, sb.ToString, System.Text.Encoding.UTF8)
        End Sub

        ''' <summary>Writes the shown rows as a spreadsheet (SpreadsheetML, which Excel opens).</summary>
        Public Sub ExportToXls(path As String)
            ' DevExpress writes a binary .xls workbook, but this writes XML text. Values of the
            ' listed numeric types go out as Number cells in invariant culture, e.g. 1234.5 stays
            ' 1234.5 whatever the display format; every other value goes out as its display text.
            Dim v = Vista()
            Dim enc = Function(s As String) Security.SecurityElement.Escape(s)
            Dim sb As New System.Text.StringBuilder("<?xml version=""1.0""?><?mso-application progid=""Excel.Sheet""?>")
            sb.Append("<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Sheet1""><Table><Row>")
            For Each c In v.ColonneVisibili
                sb.Append("<Cell><Data ss:Type=""String"">").Append(enc(c.Caption)).Append("</Data></Cell>")
            Next
            sb.Append("</Row>")
            For h = 0 To v.RowCount - 1
                sb.Append("<Row>")
                For Each c In v.ColonneVisibili
                    Dim val = v.GetRowCellValue(h, c)
                    Dim numero = val IsNot Nothing AndAlso Not IsDBNull(val) AndAlso (TypeOf val Is Integer OrElse TypeOf val Is Double OrElse TypeOf val Is Decimal OrElse TypeOf val Is Long OrElse TypeOf val Is Single OrElse TypeOf val Is Short)
                    sb.Append("<Cell><Data ss:Type=""").Append(If(numero, "Number", "String")).Append(""">")
                    sb.Append(If(numero, Convert.ToString(val, Globalization.CultureInfo.InvariantCulture), enc(v.GetRowCellDisplayText(h, c)))).Append("</Data></Cell>")
                Next
                sb.Append("</Row>")
            Next
            sb.Append("</Table></Worksheet></Workbook>")
            IO.File.WriteAllText(path, sb.ToString, System.Text.Encoding.UTF8)
        End Sub

        Public Sub ExportToXlsx(path As String)
            Dim v = Vista()
            Dim t As New DataTable("Sheet1")
            For Each c In v.ColonneVisibili
                Dim nome = c.Caption, i = 1
                ' Captions repeated among the visible columns get a number, because the table
                ' needs unique column names: a second "Price" becomes "Price2" and a third
                ' "Price3".
                While t.Columns.Contains(nome) : i += 1 : nome = c.Caption & i : End While
                t.Columns.Add(nome, GetType(Object))
            Next
            For h = 0 To v.RowCount - 1
                Dim r = h
                ' Strings, Booleans and dates are written as display text, so dates land as text
                ' cells rather than the Excel dates DevExpress's export gives. Nulls and byte
                ' arrays such as pictures become empty cells, and other values keep their type.
                t.Rows.Add(v.ColonneVisibili.Select(Function(c)
                                                         Dim val = v.GetRowCellValue(r, c)
                                                         If val Is Nothing OrElse IsDBNull(val) OrElse TypeOf val Is Byte() Then Return ""
                                                         If TypeOf val Is String OrElse TypeOf val Is Boolean OrElse TypeOf val Is Date Then Return v.GetRowCellDisplayText(r, c)
                                                         Return val
                                                     End Function).ToArray)
            Next
            If IO.File.Exists(path) Then IO.File.Delete(path)
            MiniExcelLibs.MiniExcel.SaveAs(path, t)
        End Sub

        ''' <summary>Writes the shown rows as a plain text table in a PDF page stream (Helvetica).</summary>
        Public Sub ExportToPdf(path As String)
            ' DevExpress's PDF export draws the grid's layout, but here each row is one line of
            ' display texts joined by " | " in 8-point Helvetica, 60 lines to a page. The header
            ' line appears on the first page only, an empty grid still gives one page with the
            ' header, and characters above code 255 print as "?".
            Dim v = Vista()
            Dim righe As New List(Of String) From {String.Join(" | ", v.ColonneVisibili.Select(Function(c) c.Caption))}
            For h = 0 To v.RowCount - 1
                Dim r = h
                righe.Add(String.Join(" | ", v.ColonneVisibili.Select(Function(c) v.GetRowCellDisplayText(r, c))))
            Next
            Dim pagine As New List(Of String)
            For i = 0 To Math.Max(0, righe.Count - 1) Step 60
                Dim sb As New System.Text.StringBuilder("BT /F1 8 Tf 30 810 Td 12 TL")
                For Each riga In righe.Skip(i).Take(60)
                    Dim s = New String(riga.Select(Function(ch) If(AscW(ch) < 256, ch, "?"c)).ToArray)
                    sb.Append(" (").Append(s.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") ' ")
                Next
                pagine.Add(sb.Append(" ET").ToString)
            Next
            Dim oggetti As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            For Each p In pagine
                oggetti.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (oggetti.Count + 2) & " 0 R >>")
                kids.Add(oggetti.Count & " 0 R")
                oggetti.Add("<< /Length " & System.Text.Encoding.GetEncoding(1252).GetByteCount(p) & " >>" & vbLf & "stream" & vbLf & p & vbLf & "endstream")
            Next
            oggetti(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>"
            Dim enc = System.Text.Encoding.GetEncoding(1252)
            Using ms As New IO.MemoryStream
                Dim scrivi = Sub(s As String)
                                 Dim b = enc.GetBytes(s)
                                 ms.Write(b, 0, b.Length)
                             End Sub
                scrivi("%PDF-1.4" & vbLf)
                Dim posizioni As New List(Of Long)
                For i = 0 To oggetti.Count - 1
                    posizioni.Add(ms.Position)
                    scrivi((i + 1) & " 0 obj" & vbLf & oggetti(i) & vbLf & "endobj" & vbLf)
                Next
                Dim xref = ms.Position
                scrivi("xref" & vbLf & "0 " & (oggetti.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each p In posizioni
                    scrivi(p.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                scrivi("trailer << /Size " & (oggetti.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
                IO.File.WriteAllBytes(path, ms.ToArray)
            End Using
        End Sub
    End Class

    ''' <summary>The views of a GridControl (the designer adds the main view here).</summary>
    Public Class ViewCollection
        Inherits List(Of BaseView)
        Private ReadOnly _Griglia As GridControl
        Friend Sub New(griglia As GridControl)
            _Griglia = griglia
        End Sub
        Public Overloads Sub AddRange(viste As BaseView())
            For Each v In viste
                If Not Contains(v) Then Add(v)
                v.GridControl = _Griglia
            Next
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs
        Public Sub New(prevFocusedRowHandle As Integer, focusedRowHandle As Integer)
            Me.PrevFocusedRowHandle = prevFocusedRowHandle : Me.FocusedRowHandle = focusedRowHandle
        End Sub
        Public ReadOnly Property PrevFocusedRowHandle As Integer
        Public ReadOnly Property FocusedRowHandle As Integer
    End Class

    Public Class FocusedColumnChangedEventArgs
        Inherits EventArgs
        Public Sub New(prevFocusedColumn As GridColumn, focusedColumn As GridColumn)
            Me.PrevFocusedColumn = prevFocusedColumn : Me.FocusedColumn = focusedColumn
        End Sub
        Public ReadOnly Property PrevFocusedColumn As GridColumn
        Public ReadOnly Property FocusedColumn As GridColumn
    End Class

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public Sub New(rowHandle As Integer, column As GridColumn, value As Object)
            Me.RowHandle = rowHandle : Me.Column = column : Me.Value = value
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
    End Class

    ''' <summary>A view of a GridControl: it is a component; the control shows the main view.</summary>
    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Private _GridControl As GridControl
        Protected AggiornamentiSospesi As Integer

        Public Property Name As String = ""
        Public Property Tag As Object

        Public Event Click As EventHandler
        Public Event DoubleClick As EventHandler
        Public Event MouseDown As MouseEventHandler
        Public Event MouseUp As MouseEventHandler
        Public Event MouseMove As MouseEventHandler
        Public Event MouseLeave As EventHandler
        Public Event KeyDown As KeyEventHandler

        Public Property GridControl As GridControl
            Get
                Return _GridControl
            End Get
            Set(value As GridControl)
                _GridControl = value
            End Set
        End Property

        ''' <summary>Attaches the view to its control's grid and shows the data source.</summary>
        Friend MustOverride Sub Collega()
        ''' <summary>Detaches the view from the control's grid.</summary>
        Friend MustOverride Sub Scollega()

        Public Overridable Sub BeginDataUpdate()
            AggiornamentiSospesi += 1
        End Sub

        Public Overridable Sub EndDataUpdate()
            If AggiornamentiSospesi > 0 Then AggiornamentiSospesi -= 1
            If AggiornamentiSospesi = 0 Then RefreshData()
        End Sub

        ''' <summary>
        ''' BeginUpdate and EndUpdate share the data-update counter here, so a closing EndUpdate
        ''' reloads the rows through RefreshData; in DevExpress they only hold back repainting.
        ''' </summary>
        Public Overridable Sub BeginUpdate()
            BeginDataUpdate()
        End Sub

        Public Overridable Sub EndUpdate()
            EndDataUpdate()
        End Sub

        Public MustOverride Sub RefreshData()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            AggiornamentiSospesi += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndDataUpdate()
        End Sub

        Protected Sub AlzaClick(e As EventArgs)
            RaiseEvent Click(Me, e)
        End Sub
        Protected Sub AlzaDoubleClick(e As EventArgs)
            RaiseEvent DoubleClick(Me, e)
        End Sub
        Protected Sub AlzaMouseDown(e As MouseEventArgs)
            RaiseEvent MouseDown(Me, e)
        End Sub
        Protected Sub AlzaMouseUp(e As MouseEventArgs)
            RaiseEvent MouseUp(Me, e)
        End Sub
        Protected Sub AlzaMouseMove(e As MouseEventArgs)
            RaiseEvent MouseMove(Me, e)
        End Sub
        Protected Sub AlzaMouseLeave(e As EventArgs)
            RaiseEvent MouseLeave(Me, e)
        End Sub
        Protected Sub AlzaKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub
    End Class

    ''' <summary>A view with columns over the rows of the data source.</summary>
    Public MustInherit Class ColumnView
        Inherits BaseView

        Public Sub New()
            Columns = New GridColumnCollection(Me)
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection

        ''' <summary>Called when a column or the column set changes.</summary>
        Friend MustOverride Sub ColonneCambiate()
        Friend MustOverride ReadOnly Property ColonneVisibili As List(Of GridColumn)
        Public MustOverride ReadOnly Property RowCount As Integer
        Public MustOverride Function GetRowCellValue(rowHandle As Integer, column As GridColumn) As Object
        Public MustOverride Function GetRowCellDisplayText(rowHandle As Integer, column As GridColumn) As String
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property AllowFocus As Boolean = True
        Public Property AllowSort As DefaultBoolean = DefaultBoolean.Default
        Public Property AllowMove As Boolean = True
        Public Property AllowSize As Boolean = True
        Public Property FixedWidth As Boolean
        Public Property ShowInCustomizationForm As Boolean = True
    End Class

    ''' <summary>The footer summary of a column (shown when the view's OptionsView.ShowFooter is on).</summary>
    Public Class GridColumnSummaryItem
        Private _DisplayFormat As String
        Public Property SummaryType As DevExpress.Data.SummaryItemType = DevExpress.Data.SummaryItemType.None
        Public Property FieldName As String = ""
        Public Property DisplayFormat As String
            Get
                If _DisplayFormat IsNot Nothing Then Return _DisplayFormat
                Select Case SummaryType
                    Case DevExpress.Data.SummaryItemType.Sum : Return "SUM={0:#.##}"
                    Case DevExpress.Data.SummaryItemType.Average : Return "AVG={0:#.##}"
                    Case DevExpress.Data.SummaryItemType.Count : Return "COUNT={0}"
                    Case DevExpress.Data.SummaryItemType.Min : Return "MIN={0}"
                    Case DevExpress.Data.SummaryItemType.Max : Return "MAX={0}"
                End Select
                Return ""
            End Get
            Set(value As String)
                _DisplayFormat = value
            End Set
        End Property
    End Class

    Public Class GridColumn
        Inherits Component

        Private _Caption As String = "", _FieldName As String = "", _Width As Integer = 75, _VisibleIndex As Integer = -1
        Private _ColumnEdit As DevExpress.XtraEditors.Repository.RepositoryItem
        Private _SortOrder As DevExpress.Data.ColumnSortOrder = DevExpress.Data.ColumnSortOrder.None

        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property ToolTip As String = ""
        Public Property SortIndex As Integer = -1
        Public ReadOnly Property OptionsColumn As New OptionsColumn
        Public ReadOnly Property AppearanceCell As New AppearanceObject
        Public ReadOnly Property AppearanceHeader As New AppearanceObject
        Public ReadOnly Property DisplayFormat As New FormatInfo
        Public ReadOnly Property SummaryItem As New GridColumnSummaryItem
        Public Property View As ColumnView

        Private Sub Cambiato()
            If View IsNot Nothing Then View.ColonneCambiate()
        End Sub

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = If(value, "") : Cambiato()
            End Set
        End Property

        Public Property FieldName As String
            Get
                Return _FieldName
            End Get
            Set(value As String)
                _FieldName = If(value, "") : Cambiato()
            End Set
        End Property

        ''' <summary>The caption shown in the header: the field name when no caption was set.</summary>
        Public ReadOnly Property GetCaption As String
            Get
                Return If(_Caption <> "", _Caption, _FieldName)
            End Get
        End Property

        Public Property Width As Integer
            Get
                Return _Width
            End Get
            Set(value As Integer)
                If value = _Width Then Return
                _Width = value : Cambiato()
            End Set
        End Property

        ''' <summary>Position among the visible columns; -1 hides the column.</summary>
        Public Property VisibleIndex As Integer
            Get
                Return _VisibleIndex
            End Get
            Set(value As Integer)
                If value < -1 Then value = -1
                If value = _VisibleIndex Then Return
                _VisibleIndex = value : Cambiato()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _VisibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value = Visible Then Return
                If value Then
                    VisibleIndex = If(View Is Nothing, 0, View.Columns.Cast(Of GridColumn).Where(Function(c) c.Visible).Count)
                Else
                    VisibleIndex = -1
                End If
            End Set
        End Property

        ''' <summary>The repository editor that shows and edits this column's cells.</summary>
        Public Property ColumnEdit As DevExpress.XtraEditors.Repository.RepositoryItem
            Get
                Return _ColumnEdit
            End Get
            Set(value As DevExpress.XtraEditors.Repository.RepositoryItem)
                _ColumnEdit = value : Cambiato()
            End Set
        End Property

        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
            Get
                Return _SortOrder
            End Get
            Set(value As DevExpress.Data.ColumnSortOrder)
                If value = _SortOrder Then Return
                _SortOrder = value
                If value = DevExpress.Data.ColumnSortOrder.None Then
                    SortIndex = -1
                ElseIf SortIndex < 0 Then
                    SortIndex = If(View Is Nothing, 0, View.Columns.Cast(Of GridColumn).Where(Function(c) c.SortIndex >= 0).Count)
                End If
                Cambiato()
            End Set
        End Property

        Public ReadOnly Property AbsoluteIndex As Integer
            Get
                Return If(View Is Nothing, -1, View.Columns.IndexOf(Me))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return GetCaption
        End Function
    End Class

    Public Class GridColumnCollection
        Inherits CollectionBase
        Private ReadOnly _Vista As ColumnView

        Friend Sub New(vista As ColumnView)
            _Vista = vista
        End Sub

        Public ReadOnly Property View As ColumnView
            Get
                Return _Vista
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As GridColumn
            Get
                Return CType(List(index), GridColumn)
            End Get
        End Property

        ''' <summary>The column bound to the field (or, failing that, of that name); Nothing when none.</summary>
        Default Public ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return ColumnByFieldName(fieldName)
            End Get
        End Property

        Public Function ColumnByFieldName(fieldName As String) As GridColumn
            For Each c As GridColumn In List
                If String.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Public Function ColumnByName(name As String) As GridColumn
            For Each c As GridColumn In List
                If c.Name = name Then Return c
            Next
            Return Nothing
        End Function

        Public Function Add(column As GridColumn) As GridColumn
            If Not List.Contains(column) Then List.Add(column)
            Return column
        End Function

        Public Function Add() As GridColumn
            Return Add(New GridColumn)
        End Function

        Public Sub AddRange(columns As GridColumn())
            For Each c In columns
                If Not List.Contains(c) Then InnerList.Add(c) : c.View = _Vista
            Next
            _Vista.ColonneCambiate()
        End Sub

        Public Function AddField(fieldName As String) As GridColumn
            Return Add(New GridColumn With {.FieldName = fieldName})
        End Function

        Public Function AddVisible(fieldName As String, caption As String) As GridColumn
            Dim c = New GridColumn With {.FieldName = fieldName, .Caption = caption}
            c.VisibleIndex = Count
            Return Add(c)
        End Function

        Public Sub Remove(column As GridColumn)
            If List.Contains(column) Then List.Remove(column)
        End Sub

        Public Function IndexOf(column As GridColumn) As Integer
            Return List.IndexOf(column)
        End Function

        Public Function Contains(column As GridColumn) As Boolean
            Return List.Contains(column)
        End Function

        Protected Overrides Sub OnInsertComplete(index As Integer, value As Object)
            CType(value, GridColumn).View = _Vista
            _Vista.ColonneCambiate()
        End Sub

        Protected Overrides Sub OnRemoveComplete(index As Integer, value As Object)
            CType(value, GridColumn).View = Nothing
            _Vista.ColonneCambiate()
        End Sub

        Protected Overrides Sub OnClearComplete()
            _Vista.ColonneCambiate()
        End Sub

        Protected Overrides Sub OnClear()
            For Each c As GridColumn In InnerList
                c.View = Nothing
            Next
        End Sub
    End Class

End Namespace
