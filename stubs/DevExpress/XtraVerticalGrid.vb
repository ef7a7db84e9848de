' Stand-in for DevExpress (DevExpress.XtraVerticalGrid): part of the DevExpress stand-in, written from the project's calls.
' A VGridControl shows one line per row (category rows as headings, editor rows with their values) in a plain
' DataGridView: unbound, each EditorRow holds its own Value; bound to a DataTable, each record is a column and
' each EditorRow shows its FieldName. Values are edited with the row's repository editor placed over the cell.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraVerticalGrid.Rows

Namespace DevExpress.XtraVerticalGrid.Rows

    Public Class RowProperties
        Private _Value As Object, _Caption As String = "", _FieldName As String = ""
        Private _RowEdit As DevExpress.XtraEditors.Repository.RepositoryItem
        Friend Riga As BaseRow

        Public Property ToolTip As String = ""
        Public Property [ReadOnly] As Boolean
        Public ReadOnly Property Format As New FormatInfo

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = If(value, "") : Riga?.Cambiata(False)
            End Set
        End Property

        Public Property FieldName As String
            Get
                Return _FieldName
            End Get
            Set(value As String)
                _FieldName = If(value, "") : Riga?.Cambiata(False)
            End Set
        End Property

        ''' <summary>The row's editor; its display text and editing are used for the row's cells.</summary>
        Public Property RowEdit As DevExpress.XtraEditors.Repository.RepositoryItem
            Get
                Return _RowEdit
            End Get
            Set(value As DevExpress.XtraEditors.Repository.RepositoryItem)
                _RowEdit = value : Riga?.Cambiata(False)
            End Set
        End Property

        ''' <summary>The row's value: its own when unbound, the focused record's field when bound.</summary>
        Public Property Value As Object
            Get
                Dim g = Riga?.Grid
                If g IsNot Nothing AndAlso g.Legata AndAlso _FieldName <> "" Then Return g.GetCellValue(Riga, g.FocusedRecord)
                Return _Value
            End Get
            Set(value As Object)
                Dim g = Riga?.Grid
                If g IsNot Nothing AndAlso g.Legata AndAlso _FieldName <> "" Then
                    g.SetCellValue(Riga, g.FocusedRecord, value)
                Else
                    _Value = value : Riga?.Cambiata(False)
                End If
            End Set
        End Property

        Friend Sub ImpostaValore(v As Object)
            _Value = v
        End Sub
    End Class

    Public Class VGridOptionsRow
        Public Property AllowFocus As Boolean = True
        Public Property AllowSize As Boolean = True
    End Class

    ''' <summary>A line of a vertical grid; category rows hold child rows.</summary>
    Public MustInherit Class BaseRow
        Inherits Component

        Private _Visible As Boolean = True, _Height As Integer = -1, _Expanded As Boolean = True

        Public Sub New()
            Properties = New RowProperties With {.Riga = Me}
            ChildRows = New VGridRows(Nothing, Me)
        End Sub

        Public ReadOnly Property Properties As RowProperties
        Public ReadOnly Property ChildRows As VGridRows
        Public ReadOnly Property OptionsRow As New VGridOptionsRow
        Public ReadOnly Property Appearance As New AppearanceObject
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property ParentRow As BaseRow
        Friend GrigliaPropria As VGridControl

        Public ReadOnly Property Grid As VGridControl
            Get
                Return If(GrigliaPropria, ParentRow?.Grid)
            End Get
        End Property

        Public Property Height As Integer
            Get
                Return _Height
            End Get
            Set(value As Integer)
                _Height = value : Cambiata(True)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(value As Boolean)
                If value = _Visible Then Return
                _Visible = value : Cambiata(True)
            End Set
        End Property

        Public Property Expanded As Boolean
            Get
                Return _Expanded
            End Get
            Set(value As Boolean)
                If value = _Expanded Then Return
                _Expanded = value : Cambiata(True)
            End Set
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return ChildRows.Count > 0
            End Get
        End Property

        ''' <summary>Tells the grid to redraw the row (or to lay out its lines again).</summary>
        Friend Sub Cambiata(righe As Boolean)
            Dim g = Grid
            If g Is Nothing Then Return
            If righe Then g.RigheCambiate() Else g.AggiornaRiga(Me)
        End Sub
    End Class

    Public Class EditorRow
        Inherits BaseRow
        Public Sub New()
        End Sub
        Public Sub New(fieldName As String)
            Properties.FieldName = fieldName
        End Sub
    End Class

    Public Class CategoryRow
        Inherits BaseRow
        Public Sub New()
        End Sub
        Public Sub New(caption As String)
            Properties.Caption = caption
        End Sub
    End Class

    Public Class VGridRows
        Inherits CollectionBase
        Private ReadOnly _Griglia As VGridControl, _Padre As BaseRow

        Friend Sub New(griglia As VGridControl, padre As BaseRow)
            _Griglia = griglia : _Padre = padre
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As BaseRow
            Get
                Return CType(List(index), BaseRow)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As BaseRow
            Get
                Return InnerList.Cast(Of BaseRow).FirstOrDefault(Function(r) r.Name = name)
            End Get
        End Property

        Public Function Add(row As BaseRow) As Integer
            If List.Contains(row) Then Return List.IndexOf(row)
            Return List.Add(row)
        End Function

        Public Sub AddRange(rows As BaseRow())
            For Each r In rows
                Add(r)
            Next
        End Sub

        Public Sub Remove(row As BaseRow)
            If List.Contains(row) Then List.Remove(row)
        End Sub

        Public Function IndexOf(row As BaseRow) As Integer
            Return List.IndexOf(row)
        End Function

        Public Function Contains(row As BaseRow) As Boolean
            Return List.Contains(row)
        End Function

        Private ReadOnly Property Griglia As VGridControl
            Get
                Return If(_Griglia, _Padre?.Grid)
            End Get
        End Property

        Protected Overrides Sub OnInsertComplete(index As Integer, value As Object)
            Dim r = CType(value, BaseRow)
            r.GrigliaPropria = _Griglia : r.ParentRow = _Padre
            Griglia?.RigheCambiate()
        End Sub

        Protected Overrides Sub OnRemoveComplete(index As Integer, value As Object)
            Dim r = CType(value, BaseRow)
            r.GrigliaPropria = Nothing : r.ParentRow = Nothing
            Griglia?.RigheCambiate()
        End Sub

        Protected Overrides Sub OnClear()
            For Each r As BaseRow In InnerList
                r.GrigliaPropria = Nothing : r.ParentRow = Nothing
            Next
        End Sub

        Protected Overrides Sub OnClearComplete()
            Griglia?.RigheCambiate()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraVerticalGrid.ViewInfo

    Public Class BaseRowViewInfo
        Friend Sub New(row As BaseRow, rect As Rectangle)
            Me.Row = row : Me.RowRect = rect
        End Sub
        Public ReadOnly Property Row As BaseRow
        Public ReadOnly Property RowRect As Rectangle
    End Class

    Public Class RowViewInfoReadOnlyCollection
        Inherits ReadOnlyCollectionBase
        Friend Sub New(elementi As IEnumerable(Of BaseRowViewInfo))
            InnerList.AddRange(elementi.ToList)
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As BaseRowViewInfo
            Get
                Return CType(InnerList(index), BaseRowViewInfo)
            End Get
        End Property
    End Class

    ''' <summary>Where the shown rows of a vertical grid lie in the control.</summary>
    Public Class VGridViewInfo
        Private ReadOnly _Griglia As VGridControl
        Friend Sub New(griglia As VGridControl)
            _Griglia = griglia
        End Sub
        Public ReadOnly Property RowsViewInfo As RowViewInfoReadOnlyCollection
            Get
                Return New RowViewInfoReadOnlyCollection(_Griglia.RigheMostrate)
            End Get
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraVerticalGrid.Events

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public Sub New(row As BaseRow, recordIndex As Integer, value As Object)
            Me.Row = row : Me.RecordIndex = recordIndex : Me.Value = value
        End Sub
        Public ReadOnly Property Row As BaseRow
        Public ReadOnly Property RecordIndex As Integer
        Public ReadOnly Property Value As Object
    End Class

    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs
        Public Sub New(row As BaseRow, oldRow As BaseRow)
            Me.Row = row : Me.OldRow = oldRow
        End Sub
        Public ReadOnly Property Row As BaseRow
        Public ReadOnly Property OldRow As BaseRow
    End Class

End Namespace

Namespace DevExpress.XtraVerticalGrid

    ''' <summary>
    ''' Nothing in this stub reads these appearances when drawing the grid, so setting them changes
    ''' nothing on screen, unlike DevExpress, which paints with them.
    ''' </summary>
    Public Class VGridAppearanceCollection
        Public ReadOnly Property BandBorder As New AppearanceObject
        Public ReadOnly Property Category As New AppearanceObject
        Public ReadOnly Property CategoryExpandButton As New AppearanceObject
        Public ReadOnly Property DisabledRecordValue As New AppearanceObject
        Public ReadOnly Property DisabledRow As New AppearanceObject
        Public ReadOnly Property Empty As New AppearanceObject
        Public ReadOnly Property ExpandButton As New AppearanceObject
        Public ReadOnly Property FixedLine As New AppearanceObject
        Public ReadOnly Property FocusedCell As New AppearanceObject
        Public ReadOnly Property FocusedRecord As New AppearanceObject
        Public ReadOnly Property FocusedRow As New AppearanceObject
        Public ReadOnly Property HideSelectionRow As New AppearanceObject
        Public ReadOnly Property HorzLine As New AppearanceObject
        Public ReadOnly Property ModifiedRecordValue As New AppearanceObject
        Public ReadOnly Property ModifiedRow As New AppearanceObject
        Public ReadOnly Property PressedRow As New AppearanceObject
        Public ReadOnly Property ReadOnlyRecordValue As New AppearanceObject
        Public ReadOnly Property ReadOnlyRow As New AppearanceObject
        Public ReadOnly Property RecordValue As New AppearanceObject
        Public ReadOnly Property RowHeaderPanel As New AppearanceObject
        Public ReadOnly Property VertLine As New AppearanceObject
    End Class

    Public Class VGridControl
        Inherits DevExpress.XtraEditors.Container.EditorContainer
        Implements ISupportInitialize

        Private ReadOnly _Dgv As New DataGridView
        Private _DataSource As Object, _Tabella As DataTable
        Private _Sospeso As Integer, _DaRifare As Boolean, _Sincronizzo As Boolean
        Private _Focus As BaseRow, _Record As Integer
        Private _Linee As New List(Of BaseRow)
        Private _Editor As Control, _EditorRiga As BaseRow, _EditorRecord As Integer, _EditorIniziale As Object

        Public Event CellValueChanged(sender As Object, e As Events.CellValueChangedEventArgs)
        Public Event FocusedRowChanged(sender As Object, e As Events.FocusedRowChangedEventArgs)
        Public Event ShowingEditor(sender As Object, e As CancelEventArgs)

        Public Sub New()
            Rows = New VGridRows(Me, Nothing)
            With _Dgv
                .Dock = DockStyle.Fill : .ReadOnly = True : .EditMode = DataGridViewEditMode.EditProgrammatically
                .AllowUserToAddRows = False : .AllowUserToDeleteRows = False : .AllowUserToResizeRows = False
                .RowHeadersVisible = False : .ColumnHeadersVisible = False : .BackgroundColor = Color.White
                .SelectionMode = DataGridViewSelectionMode.CellSelect : .MultiSelect = False
            End With
            Controls.Add(_Dgv)
            AddHandler _Dgv.CellMouseClick, AddressOf ClickCella
            AddHandler _Dgv.CurrentCellChanged, AddressOf CellaCambiata
            AddHandler _Dgv.KeyDown, AddressOf Tasto
            AddHandler _Dgv.Scroll, Sub() CloseEditor()
            AddHandler _Dgv.DataError, Sub(s, e) e.ThrowException = False
            RifaiLinee()
        End Sub

        Public ReadOnly Property Rows As VGridRows
        Public ReadOnly Property Appearance As New VGridAppearanceCollection
        Public Property RowHeaderWidth As Integer = 100
        Public Property RecordWidth As Integer = 150

        Public ReadOnly Property ViewInfo As ViewInfo.VGridViewInfo
            Get
                Return New ViewInfo.VGridViewInfo(Me)
            End Get
        End Property

        Friend ReadOnly Property Legata As Boolean
            Get
                Return _Tabella IsNot Nothing
            End Get
        End Property

        ''' <summary>A DataTable or DataView: each of its rows is shown as a record (a column of values).</summary>
        Public Property DataSource As Object
            Get
                Return _DataSource
            End Get
            Set(value As Object)
                CloseEditor()
                _DataSource = value
                ' Only a DataTable or a DataView binds the grid in this stub; any other source,
                ' such as a list or a BindingSource, leaves it unbound, whereas DevExpress binds
                ' to those as well.
                _Tabella = If(TypeOf value Is DataView, CType(value, DataView).Table, TryCast(value, DataTable))
                _Record = 0
                RigheCambiate()
            End Set
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return If(_Tabella Is Nothing, 1, Records.Count)
            End Get
        End Property

        Private ReadOnly Property Records As List(Of DataRow)
            Get
                If _Tabella Is Nothing Then Return New List(Of DataRow)
                Dim dv = If(TypeOf _DataSource Is DataView, CType(_DataSource, DataView), _Tabella.DefaultView)
                Return dv.Cast(Of DataRowView).Select(Function(r) r.Row).ToList
            End Get
        End Property

        Public Property FocusedRecord As Integer
            Get
                Return _Record
            End Get
            Set(value As Integer)
                CloseEditor()
                _Record = Math.Max(0, Math.Min(value, RecordCount - 1))
                SincronizzaFocus()
            End Set
        End Property

        Public Property FocusedRow As BaseRow
            Get
                If _Focus IsNot Nothing AndAlso _Linee.Contains(_Focus) Then Return _Focus
                Return _Linee.FirstOrDefault(Function(r) TypeOf r Is EditorRow AndAlso r.OptionsRow.AllowFocus)
            End Get
            Set(value As BaseRow)
                Dim prima = FocusedRow
                If value Is prima Then Return
                CloseEditor()
                _Focus = value
                SincronizzaFocus()
                RaiseEvent FocusedRowChanged(Me, New Events.FocusedRowChangedEventArgs(value, prima))
            End Set
        End Property

        Public Function GetCellValue(row As BaseRow, recordIndex As Integer) As Object
            If row Is Nothing Then Return Nothing
            If _Tabella Is Nothing OrElse row.Properties.FieldName = "" Then Return row.Properties.Value
            Dim rr = Records
            If recordIndex < 0 OrElse recordIndex >= rr.Count OrElse Not _Tabella.Columns.Contains(row.Properties.FieldName) Then Return Nothing
            Return rr(recordIndex)(row.Properties.FieldName)
        End Function

        Public Sub SetCellValue(row As BaseRow, recordIndex As Integer, value As Object)
            If row Is Nothing Then Return
            If _Tabella Is Nothing OrElse row.Properties.FieldName = "" Then
                row.Properties.ImpostaValore(value)
            Else
                Dim rr = Records
                If recordIndex < 0 OrElse recordIndex >= rr.Count OrElse Not _Tabella.Columns.Contains(row.Properties.FieldName) Then Return
                Dim dc = _Tabella.Columns(row.Properties.FieldName)
                If value Is Nothing Then value = DBNull.Value
                If Not IsDBNull(value) AndAlso Not dc.DataType.IsInstanceOfType(value) Then
                    Try
                        value = Convert.ChangeType(value, dc.DataType)
                    Catch ex As Exception
                        Return
                    End Try
                End If
                rr(recordIndex)(dc.ColumnName) = value
            End If
            AggiornaRiga(row)
            RaiseEvent CellValueChanged(Me, New Events.CellValueChangedEventArgs(row, recordIndex, value))
        End Sub

        Public Sub BeginUpdate()
            _Sospeso += 1
        End Sub

        Public Sub EndUpdate()
            If _Sospeso > 0 Then _Sospeso -= 1
            If _Sospeso = 0 AndAlso _DaRifare Then RifaiLinee() Else If _Sospeso = 0 Then AggiornaValori()
        End Sub

        Public Sub BeginDataUpdate()
            BeginUpdate()
        End Sub

        Public Sub EndDataUpdate()
            _DaRifare = True
            EndUpdate()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _DaRifare = True
            EndUpdate()
        End Sub

        Public Sub RefreshDataSource()
            RigheCambiate()
        End Sub

        Friend Sub RigheCambiate()
            _DaRifare = True
            If _Sospeso = 0 Then RifaiLinee()
        End Sub

        Friend Sub AggiornaRiga(r As BaseRow)
            If _Sospeso > 0 OrElse _DaRifare Then Return
            Dim i = _Linee.IndexOf(r)
            If i >= 0 AndAlso i < _Dgv.Rows.Count Then RiempiLinea(i)
        End Sub

        Private Sub Aggiungi(righe As VGridRows, lista As List(Of BaseRow))
            For Each r As BaseRow In righe
                If Not r.Visible Then Continue For
                lista.Add(r)
                If r.Expanded Then Aggiungi(r.ChildRows, lista)
            Next
        End Sub

        ''' <summary>Lays the visible rows out as lines: caption column, then one column per record.</summary>
        Private Sub RifaiLinee()
            _DaRifare = False
            HideEditor()
            _Sincronizzo = True
            Try
                Dim lista As New List(Of BaseRow)
                Aggiungi(Rows, lista)
                _Linee = lista
                _Dgv.Rows.Clear()
                _Dgv.Columns.Clear()
                _Dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Width = RowHeaderWidth, .SortMode = DataGridViewColumnSortMode.NotSortable, .Frozen = RecordCount > 1})
                For i = 1 To RecordCount
                    _Dgv.Columns.Add(New DataGridViewTextBoxColumn With {.SortMode = DataGridViewColumnSortMode.NotSortable, .Width = RecordWidth})
                Next
                If RecordCount = 1 Then _Dgv.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                If _Linee.Count > 0 Then _Dgv.Rows.Add(_Linee.Count)
                For i = 0 To _Linee.Count - 1
                    RiempiLinea(i)
                Next
                If _Record >= RecordCount Then _Record = 0
            Finally
                _Sincronizzo = False
            End Try
            SincronizzaFocus()
        End Sub

        Private Sub AggiornaValori()
            For i = 0 To Math.Min(_Linee.Count, _Dgv.Rows.Count) - 1
                RiempiLinea(i)
            Next
        End Sub

        Private Function ECheck(r As BaseRow, v As Object) As Boolean
            If r.Properties.RowEdit IsNot Nothing Then Return TypeOf r.Properties.RowEdit Is RepositoryItemCheckEdit
            Return TypeOf v Is Boolean
        End Function

        Private Sub RiempiLinea(i As Integer)
            Dim r = _Linee(i), linea = _Dgv.Rows(i)
            If r.Height > 0 Then linea.Height = r.Height
            Dim livello = 0, p = r.ParentRow
            While p IsNot Nothing : livello += 1 : p = p.ParentRow : End While
            Dim titolo = linea.Cells(0)
            titolo.Value = New String(" "c, livello * 3) & r.Properties.Caption
            titolo.ToolTipText = r.Properties.ToolTip
            titolo.Style.BackColor = Color.FromArgb(240, 240, 240)
            If TypeOf r Is CategoryRow Then
                titolo.Style.Font = New Font(_Dgv.Font, FontStyle.Bold)
                For j = 1 To linea.Cells.Count - 1
                    linea.Cells(j).Value = "" : linea.Cells(j).Style.BackColor = titolo.Style.BackColor
                Next
                Return
            End If
            Dim rr = If(_Tabella IsNot Nothing AndAlso r.Properties.FieldName <> "" AndAlso _Tabella.Columns.Contains(r.Properties.FieldName), Records, Nothing)
            For j = 1 To linea.Cells.Count - 1
                Dim v = If(rr Is Nothing, GetCellValue(r, j - 1), If(j - 1 < rr.Count, rr(j - 1)(r.Properties.FieldName), Nothing))
                If ECheck(r, v) Then
                    Dim chk As New DataGridViewCheckBoxCell
                    Dim vero As Object = True
                    If r.Properties.RowEdit IsNot Nothing Then vero = CType(r.Properties.RowEdit, RepositoryItemCheckEdit).ValueChecked
                    If Not TypeOf linea.Cells(j) Is DataGridViewCheckBoxCell Then
                        ' Mono's cell setter inserts the new cell before the old one, which stays behind (and current): drop it
                        Dim corrente = _Dgv.CurrentCell Is linea.Cells(j)
                        If corrente Then _Dgv.CurrentCell = Nothing
                        linea.Cells(j) = chk
                        If linea.Cells.Count > _Dgv.Columns.Count Then linea.Cells.RemoveAt(j + 1)
                        If corrente Then _Dgv.CurrentCell = chk
                    End If
                    linea.Cells(j).Value = v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso (Object.Equals(v, vero) OrElse (TypeOf v Is Boolean AndAlso CBool(v)))
                Else
                    linea.Cells(j).Value = TestoValore(r, v)
                End If
                If Not r.Appearance.BackColor.IsEmpty Then linea.Cells(j).Style.BackColor = r.Appearance.BackColor
                If Not r.Appearance.ForeColor.IsEmpty Then linea.Cells(j).Style.ForeColor = r.Appearance.ForeColor
                If r.Appearance.Options.UseFont AndAlso r.Appearance.Font IsNot Nothing Then linea.Cells(j).Style.Font = r.Appearance.Font
            Next
        End Sub

        Private Function TestoValore(r As BaseRow, v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Byte() Then Return ""
            Dim f = r.Properties.Format
            If f.FormatType <> FormatType.None AndAlso f.FormatString <> "" Then Return f.GetDisplayText(v)
            Dim re = r.Properties.RowEdit
            If re IsNot Nothing Then
                Try
                    Return re.FormatValue(v)
                Catch ex As Exception
                End Try
            End If
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay = TimeSpan.Zero, "d", "g"))
            Return v.ToString
        End Function

        Friend Function RigheMostrate() As List(Of ViewInfo.BaseRowViewInfo)
            Dim l As New List(Of ViewInfo.BaseRowViewInfo)
            For i = 0 To Math.Min(_Linee.Count, _Dgv.Rows.Count) - 1
                Dim rc = _Dgv.GetRowDisplayRectangle(i, False)
                If rc.Height > 0 Then rc.Offset(_Dgv.Location) : l.Add(New ViewInfo.BaseRowViewInfo(_Linee(i), rc))
            Next
            Return l
        End Function

        Private Sub SincronizzaFocus()
            Dim r = FocusedRow, i = _Linee.IndexOf(r)
            If i < 0 OrElse i >= _Dgv.Rows.Count OrElse _Dgv.Columns.Count < 2 Then Return
            _Sincronizzo = True
            Try
                _Dgv.CurrentCell = _Dgv(Math.Min(_Record + 1, _Dgv.Columns.Count - 1), i)
            Catch ex As Exception
            Finally
                _Sincronizzo = False
            End Try
        End Sub

        Private Sub CellaCambiata(sender As Object, e As EventArgs)
            If _Sincronizzo OrElse _Dgv.CurrentCell Is Nothing Then Return
            Dim i = _Dgv.CurrentCell.RowIndex
            If i < 0 OrElse i >= _Linee.Count Then Return
            Dim prima = FocusedRow
            If _Dgv.CurrentCell.ColumnIndex > 0 Then _Record = _Dgv.CurrentCell.ColumnIndex - 1
            If _Linee(i) IsNot prima Then
                CloseEditor()
                _Focus = _Linee(i)
                RaiseEvent FocusedRowChanged(Me, New Events.FocusedRowChangedEventArgs(_Focus, prima))
            End If
        End Sub

        Private Sub ClickCella(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.Button <> MouseButtons.Left OrElse e.RowIndex < 0 OrElse e.RowIndex >= _Linee.Count Then Return
            Dim r = _Linee(e.RowIndex)
            If TypeOf r Is CategoryRow Then
                ' A left click anywhere on a category line toggles it in this stub, whereas
                ' DevExpress expands or collapses a category from its expand button or by a double
                ' click.
                r.Expanded = Not r.Expanded
                Return
            End If
            If e.ColumnIndex < 1 Then Return
            _Record = e.ColumnIndex - 1
            FocusedRow = r
            MostraEditor(New Point(e.X, e.Y))
        End Sub

        Private Sub Tasto(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.F2 OrElse e.KeyCode = Keys.Enter Then MostraEditor(Nothing) : e.Handled = True
        End Sub

        Public Sub ShowEditor()
            MostraEditor(Nothing)
        End Sub

        ''' <summary>Opens the row's repository editor over the focused value (a text box when it has none).</summary>
        Private Sub MostraEditor(click As Point?)
            CloseEditor()
            Dim r = FocusedRow, i = _Linee.IndexOf(r)
            If r Is Nothing OrElse Not TypeOf r Is EditorRow OrElse i < 0 OrElse i >= _Dgv.Rows.Count OrElse Not r.OptionsRow.AllowFocus Then Return
            Dim ce As New CancelEventArgs
            RaiseEvent ShowingEditor(Me, ce)
            If ce.Cancel Then Return
            Dim v = GetCellValue(r, _Record)
            Dim ed As Control = Nothing
            If r.Properties.RowEdit IsNot Nothing Then ed = r.Properties.RowEdit.CreateEditor()
            If ed Is Nothing Then
                If r.Properties.ReadOnly Then Return
                If TypeOf v Is Boolean Then SetCellValue(r, _Record, Not CBool(v)) : Return
                ed = New TextBox With {.Text = If(v Is Nothing OrElse IsDBNull(v), "", v.ToString), .BorderStyle = BorderStyle.FixedSingle}
            Else
                CType(ed, BaseEdit).EditValue = v
            End If
            _Editor = ed : _EditorRiga = r : _EditorRecord = _Record : _EditorIniziale = ValoreEditor()
            Dim rc = _Dgv.GetCellDisplayRectangle(_Record + 1, i, False)
            rc.Offset(_Dgv.Location)
            ed.Bounds = rc
            Controls.Add(ed)
            ed.BringToFront()
            AddHandler ed.Leave, AddressOf EditorLasciato
            AddHandler ed.KeyDown, AddressOf EditorTasto
            ed.Focus()
            If click.HasValue AndAlso Not TypeOf ed Is TextBox Then
                If TypeOf ed Is CheckEdit Then
                    If Not r.Properties.ReadOnly Then CType(ed, CheckEdit).Checked = Not CType(ed, CheckEdit).Checked
                Else
                    Dim m = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    m.Invoke(ed, New Object() {New MouseEventArgs(MouseButtons.Left, 1, click.Value.X, click.Value.Y, 0)})
                End If
            End If
        End Sub

        Private Function ValoreEditor() As Object
            If _Editor Is Nothing Then Return Nothing
            If TypeOf _Editor Is TextBox Then
                Dim t = _Editor.Text
                Dim prima = GetCellValue(_EditorRiga, _EditorRecord)
                If prima Is Nothing OrElse IsDBNull(prima) OrElse TypeOf prima Is String Then Return t
                Try
                    Return Convert.ChangeType(t, prima.GetType)
                Catch ex As Exception
                    Return prima
                End Try
            End If
            Return CType(_Editor, BaseEdit).EditValue
        End Function

        ''' <summary>Writes the open editor's value into the row when it was changed.</summary>
        Public Function PostEditor() As Boolean
            ' The result is always True here because no validation runs before the value is
            ' written, whereas the DevExpress method returns False when the editor's value fails
            ' validation and is not posted.
            If _Editor Is Nothing OrElse _EditorRiga.Properties.ReadOnly Then Return True
            Dim v = ValoreEditor()
            If Object.Equals(v, _EditorIniziale) Then Return True
            _EditorIniziale = v
            SetCellValue(_EditorRiga, _EditorRecord, v)
            Return True
        End Function

        Public Sub CloseEditor()
            If _Editor Is Nothing Then Return
            PostEditor()
            HideEditor()
        End Sub

        Public Sub HideEditor()
            Dim ed = _Editor
            If ed Is Nothing Then Return
            _Editor = Nothing
            RemoveHandler ed.Leave, AddressOf EditorLasciato
            RemoveHandler ed.KeyDown, AddressOf EditorTasto
            Dim aveva = ed.ContainsFocus
            Controls.Remove(ed)
            If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf ed.Dispose))
            If aveva AndAlso _Dgv.CanFocus Then _Dgv.Focus()
        End Sub

        Public ReadOnly Property ActiveEditor As Control
            Get
                Return _Editor
            End Get
        End Property

        Private Sub EditorLasciato(sender As Object, e As EventArgs)
            If sender Is _Editor AndAlso IsHandleCreated Then
                BeginInvoke(New MethodInvoker(Sub() If _Editor Is sender AndAlso Not _Editor.ContainsFocus Then CloseEditor()))
            End If
        End Sub

        Private Sub EditorTasto(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                HideEditor() : e.Handled = True
            ElseIf e.KeyCode = Keys.Enter AndAlso Not (TypeOf sender Is TextBoxBase AndAlso CType(sender, TextBoxBase).Multiline) Then
                CloseEditor() : e.Handled = True
            End If
        End Sub
    End Class

End Namespace
