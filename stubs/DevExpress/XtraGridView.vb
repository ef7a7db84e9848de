' Stand-in for DevExpress (DevExpress.XtraGrid.Views.Grid): part of the DevExpress stand-in, written from the project's calls.
' The GridView shows its control's DataSource in the control's DataGridView. Row handles are the positions of
' the shown (filtered and sorted) rows; cells are edited with the column's repository editor over the cell.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo

Namespace DevExpress.XtraGrid.Views.Grid

    Public Enum DrawFocusRectStyle
        None = 0
        CellFocus = 1
        RowFocus = 2
        RowFullFocus = 3
    End Enum

    Public Class GridOptionsView
        Public Property ShowAutoFilterRow As Boolean
        ''' <summary>
        ''' This option is never read in this file and no group panel is drawn, whereas in
        ''' DevExpress True (the default) shows the group panel above the column headers, where
        ''' users drag columns to group rows.
        ''' </summary>
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean = True
        Public Property ShowFooter As Boolean
        Public Property ShowColumnHeaders As Boolean = True
        Public Property ColumnAutoWidth As Boolean = True
        Public Property HeaderFilterButtonShowMode As DevExpress.XtraEditors.Controls.FilterButtonShowMode
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowColumnResizing As Boolean = True
        Public Property AllowFilter As Boolean = True
        Public Property AllowSort As Boolean = True
        Public Property AllowGroup As Boolean = True
    End Class

    Public Class GridOptionsSelection
        Public Property MultiSelect As Boolean
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property EnableAppearanceFocusedRow As Boolean = True
    End Class

    Public Class GridOptionsBehavior
        Public Property Editable As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property AutoPopulateColumns As Boolean = True
    End Class

    Public Class GridOptionsNavigation
        ''' <summary>
        ''' This option is never read in this file, whereas in DevExpress True makes the view focus
        ''' a row as soon as it is added to the data source.
        ''' </summary>
        Public Property AutoFocusNewRow As Boolean
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property HeaderPanel As New AppearanceObject
        Public ReadOnly Property Row As New AppearanceObject
        ''' <summary>
        ''' This file reads only the Row and HeaderPanel fonts from these appearances, in
        ''' RifaiColonne. FocusedRow, SelectedRow, EvenRow, OddRow and FooterPanel are not applied
        ''' here, unlike DevExpress, where they style those rows and the footer.
        ''' </summary>
        Public ReadOnly Property FocusedRow As New AppearanceObject
        Public ReadOnly Property SelectedRow As New AppearanceObject
        Public ReadOnly Property EvenRow As New AppearanceObject
        Public ReadOnly Property OddRow As New AppearanceObject
        Public ReadOnly Property FooterPanel As New AppearanceObject
    End Class

    Public Class RowCellStyleEventArgs
        Inherits EventArgs
        Public Sub New(rowHandle As Integer, column As GridColumn, cellValue As Object, appearance As AppearanceObject)
            Me.RowHandle = rowHandle : Me.Column = column : Me.CellValue = cellValue : Me.Appearance = appearance
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property CellValue As Object
        Public ReadOnly Property Appearance As AppearanceObject
    End Class

    Public Class RowStyleEventArgs
        Inherits EventArgs
        Public Sub New(rowHandle As Integer, appearance As AppearanceObject)
            Me.RowHandle = rowHandle : Me.Appearance = appearance
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Appearance As AppearanceObject
        ''' <summary>
        ''' This flag is never read. FormattaCella always lets the RowStyle appearance override the
        ''' column's AppearanceCell, whereas in DevExpress the row appearance takes priority over
        ''' column appearances only when HighPriority is True.
        ''' </summary>
        Public Property HighPriority As Boolean
    End Class

    Public Class GridView
        Inherits ColumnView

        Public ReadOnly Property OptionsView As New GridOptionsView
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
        Public ReadOnly Property OptionsNavigation As New GridOptionsNavigation
        Public ReadOnly Property Appearance As New GridViewAppearances
        Public Property FocusRectStyle As DrawFocusRectStyle = DrawFocusRectStyle.CellFocus
        Public Property RowHeight As Integer = -1
        Public Property ColumnPanelRowHeight As Integer = -1

        Public Event FocusedRowChanged(sender As Object, e As FocusedRowChangedEventArgs)
        Public Event FocusedColumnChanged(sender As Object, e As FocusedColumnChangedEventArgs)
        Public Event CellValueChanged(sender As Object, e As CellValueChangedEventArgs)
        ''' <summary>
        ''' This event is declared but never raised here. DevExpress raises CellValueChanging while
        ''' the user edits a cell's value in its editor, before the value is posted.
        ''' </summary>
        Public Event CellValueChanging(sender As Object, e As CellValueChangedEventArgs)
        Public Event RowCellStyle(sender As Object, e As RowCellStyleEventArgs)
        Public Event RowStyle(sender As Object, e As RowStyleEventArgs)
        Public Event ShowingEditor(sender As Object, e As CancelEventArgs)
        Public Event ShownEditor As EventHandler
        Public Event HiddenEditor As EventHandler
        ''' <summary>
        ''' This event is a plain EventHandler raised with EventArgs.Empty, whereas DevExpress
        ''' raises SelectionChanged with SelectionChangedEventArgs, which carry the action and the
        ''' row handle involved.
        ''' </summary>
        Public Event SelectionChanged As EventHandler

        Private _Dgv As DataGridView
        Private _Tabella As DataTable
        Private _Dati As DataView
        Private _FiltroBase As String = "", _OrdineBase As String = ""
        Private _ActiveFilterString As String = ""
        Private _ActiveFilterEnabled As Boolean = True
        Private ReadOnly _FiltriUtente As New Dictionary(Of String, String)
        Private _Focus As Integer
        Private ReadOnly _Selezione As New HashSet(Of Integer)
        Private _Sincronizzo As Boolean, _Legando As Boolean
        Private _ColonneDaRifare As Boolean
        Private _Editor As Control, _EditorRiga As Integer, _EditorColonna As GridColumn, _EditorIniziale As Object

        Private ReadOnly Property Griglia As DataGridView
            Get
                Return _Dgv
            End Get
        End Property

        ''' <summary>True when the DataGridView has its rows (it has them only once it lives on a form).</summary>
        Private ReadOnly Property Viva As Boolean
            Get
                Return _Dgv IsNot Nothing AndAlso _Dati IsNot Nothing AndAlso _Dgv.DataSource Is _Dati AndAlso _Dgv.Rows.Count = _Dati.Count AndAlso _Dgv.Columns.Count > 0
            End Get
        End Property

#Region "Data source"

        Friend Overrides Sub Collega()
            If GridControl Is Nothing Then Return
            If _Dgv IsNot GridControl.Tabella Then
                Scollega()
                _Dgv = GridControl.Tabella
                Aggancia(True)
            End If
            Dim prima = If(RowCount > 0, _Focus, GridControl.InvalidRowHandle)
            CloseEditor()
            Dim ds = GridControl.DataSource
            If TypeOf ds Is DataView Then
                Dim dv = CType(ds, DataView)
                _Tabella = dv.Table : _FiltroBase = dv.RowFilter : _OrdineBase = dv.Sort
            Else
                _Tabella = TryCast(ds, DataTable) : _FiltroBase = "" : _OrdineBase = ""
            End If
            If _Dati IsNot Nothing Then RemoveHandler _Dati.ListChanged, AddressOf DatiCambiati
            _Dati = If(_Tabella Is Nothing, Nothing, New DataView(_Tabella))
            If _Dati IsNot Nothing Then AddHandler _Dati.ListChanged, AddressOf DatiCambiati
            If _Tabella IsNot Nothing AndAlso Columns.Count = 0 AndAlso OptionsBehavior.AutoPopulateColumns Then
                For Each dc As DataColumn In _Tabella.Columns
                    Columns.Add(New GridColumn With {.FieldName = dc.ColumnName, .VisibleIndex = Columns.Count})
                Next
            End If
            _Selezione.Clear()
            _ColonneDaRifare = True
            _Sincronizzo = True
            Try
                ApplicaFiltroOrdine()
                _Focus = 0
                _Legando = True
                _Dgv.DataSource = _Dati
                RifaiColonne()
            Finally
                _Sincronizzo = False
            End Try
            SincronizzaFocus()
            AggiornaPiede()
            If RowCount > 0 AndAlso prima <> 0 Then RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(prima, 0))
        End Sub

        Friend Overrides Sub Scollega()
            If _Dgv Is Nothing Then Return
            CloseEditor()
            Aggancia(False)
            _Dgv = Nothing
        End Sub

        Private Sub Aggancia(su As Boolean)
            Dim g = _Dgv
            If su Then
                g.AutoGenerateColumns = False : g.ReadOnly = True : g.EditMode = DataGridViewEditMode.EditProgrammatically
                g.AllowUserToAddRows = False : g.AllowUserToDeleteRows = False : g.AllowUserToResizeRows = False
                g.SelectionMode = DataGridViewSelectionMode.FullRowSelect : g.BackgroundColor = Color.White
                AddHandler g.CellFormatting, AddressOf FormattaCella
                AddHandler g.CurrentCellChanged, AddressOf CellaCorrenteCambiata
                AddHandler g.CellMouseClick, AddressOf ClickCella
                AddHandler g.CellMouseDoubleClick, AddressOf DoppioClickCella
                AddHandler g.MouseDown, AddressOf GrigliaMouseDown
                AddHandler g.Click, AddressOf GrigliaClick
                AddHandler g.MouseUp, AddressOf GrigliaMouseUp
                AddHandler g.MouseMove, AddressOf GrigliaMouseMove
                AddHandler g.MouseLeave, AddressOf GrigliaMouseLeave
                AddHandler g.KeyDown, AddressOf GrigliaKeyDown
                AddHandler g.KeyPress, AddressOf GrigliaKeyPress
                AddHandler g.Scroll, AddressOf GrigliaScroll
                AddHandler g.ColumnHeaderMouseClick, AddressOf ClickIntestazione
                AddHandler g.ColumnWidthChanged, AddressOf LarghezzaCambiata
                AddHandler g.ColumnDisplayIndexChanged, AddressOf OrdineColonneCambiato
                AddHandler g.SelectionChanged, AddressOf SelezioneCambiata
                AddHandler g.DataError, AddressOf ErroreDati
                AddHandler g.HandleCreated, AddressOf GrigliaCreata
                AddHandler g.DataBindingComplete, AddressOf LegameFatto
            Else
                RemoveHandler g.CellFormatting, AddressOf FormattaCella
                RemoveHandler g.CurrentCellChanged, AddressOf CellaCorrenteCambiata
                RemoveHandler g.CellMouseClick, AddressOf ClickCella
                RemoveHandler g.CellMouseDoubleClick, AddressOf DoppioClickCella
                RemoveHandler g.MouseDown, AddressOf GrigliaMouseDown
                RemoveHandler g.Click, AddressOf GrigliaClick
                RemoveHandler g.MouseUp, AddressOf GrigliaMouseUp
                RemoveHandler g.MouseMove, AddressOf GrigliaMouseMove
                RemoveHandler g.MouseLeave, AddressOf GrigliaMouseLeave
                RemoveHandler g.KeyDown, AddressOf GrigliaKeyDown
                RemoveHandler g.KeyPress, AddressOf GrigliaKeyPress
                RemoveHandler g.Scroll, AddressOf GrigliaScroll
                RemoveHandler g.ColumnHeaderMouseClick, AddressOf ClickIntestazione
                RemoveHandler g.ColumnWidthChanged, AddressOf LarghezzaCambiata
                RemoveHandler g.ColumnDisplayIndexChanged, AddressOf OrdineColonneCambiato
                RemoveHandler g.SelectionChanged, AddressOf SelezioneCambiata
                RemoveHandler g.DataError, AddressOf ErroreDati
                RemoveHandler g.HandleCreated, AddressOf GrigliaCreata
                RemoveHandler g.DataBindingComplete, AddressOf LegameFatto
                g.DataSource = Nothing
            End If
        End Sub

        Private Sub GrigliaCreata(sender As Object, e As EventArgs)
            GridControl?.BeginInvoke(New MethodInvoker(AddressOf SincronizzaFocus))
        End Sub

        ''' <summary>The grid got its rows: it shows the focus the view kept meanwhile.</summary>
        Private Sub LegameFatto(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            If Not _Legando Then Return
            _Legando = False
            SincronizzaFocus()
        End Sub

        Private Sub DatiCambiati(sender As Object, e As ListChangedEventArgs)
            If AggiornamentiSospesi = 0 Then AggiornaPiede()
        End Sub

        Public Overrides Sub RefreshData()
            If AggiornamentiSospesi > 0 Then Return
            ApplicaFiltroOrdine()
            If _ColonneDaRifare Then RifaiColonne()
            SincronizzaFocus()
            _Dgv?.Invalidate()
            AggiornaPiede()
        End Sub

        Public Overrides Sub BeginDataUpdate()
            If AggiornamentiSospesi = 0 Then PostEditor()
            MyBase.BeginDataUpdate()
        End Sub

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return If(_Dati Is Nothing, 0, _Dati.Count)
            End Get
        End Property

        Public ReadOnly Property DataRowCount As Integer
            Get
                Return RowCount
            End Get
        End Property

        Public ReadOnly Property DataSource As Object
            Get
                Return GridControl?.DataSource
            End Get
        End Property

#End Region

#Region "Filter and sort"

        ''' <summary>The filter the code set, in the criteria syntax (simple forms map onto DataView filters).</summary>
        Public Property ActiveFilterString As String
            Get
                Return _ActiveFilterString
            End Get
            Set(value As String)
                _ActiveFilterString = If(value, "") : RefreshData()
            End Set
        End Property

        Public Property ActiveFilterEnabled As Boolean
            Get
                Return _ActiveFilterEnabled
            End Get
            Set(value As Boolean)
                _ActiveFilterEnabled = value : RefreshData()
            End Set
        End Property

        Public Sub ClearColumnsFilter()
            _ActiveFilterString = ""
            _FiltriUtente.Clear()
            For Each t As Control In GridControl?.Filtri.Controls
                t.Text = ""
            Next
            RefreshData()
        End Sub

        Public Sub ClearSorting()
            For Each c As GridColumn In Columns
                c.SortOrder = DevExpress.Data.ColumnSortOrder.None
            Next
        End Sub

        ''' <summary>
        ''' Only Contains, StartsWith, EndsWith and IsNull calls, plus the == operator, are
        ''' rewritten. Any other criteria-language text goes to DataView.RowFilter unchanged, and if
        ''' RowFilter rejects it, ApplicaFiltroOrdine falls back to the base filter alone.
        ''' DevExpress parses the full criteria language.
        ''' </summary>
        Private Shared Function Criterio(s As String) As String
            ' Function forms of the criteria language become LIKE patterns of the DataView filter syntax.
            Dim rx = New Text.RegularExpressions.Regex("(Contains|StartsWith|EndsWith)\(\s*(\[[^\]]+\])\s*,\s*'((?:[^']|'')*)'\s*\)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            s = rx.Replace(s, Function(m)
                                  Dim v = m.Groups(3).Value
                                  Select Case m.Groups(1).Value.ToLowerInvariant
                                      Case "contains" : v = "%" & v & "%"
                                      Case "startswith" : v = v & "%"
                                      Case Else : v = "%" & v
                                  End Select
                                  Return "CONVERT(" & m.Groups(2).Value & ", 'System.String') LIKE '" & v & "'"
                              End Function)
            s = Text.RegularExpressions.Regex.Replace(s, "IsNull\(\s*(\[[^\]]+\])\s*\)", "$1 IS NULL", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return s.Replace("==", "=").Replace("<>", "<>")
        End Function

        Private Sub ApplicaFiltroOrdine()
            If _Dati Is Nothing Then Return
            Dim parti As New List(Of String)
            If _FiltroBase <> "" Then parti.Add("(" & _FiltroBase & ")")
            If _ActiveFilterEnabled AndAlso _ActiveFilterString.Trim <> "" Then parti.Add("(" & Criterio(_ActiveFilterString) & ")")
            For Each f In _FiltriUtente
                If f.Value <> "" AndAlso _Tabella.Columns.Contains(f.Key) Then
                    parti.Add("CONVERT([" & f.Key.Replace("]", "\]") & "], 'System.String') LIKE '" & f.Value.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]") & "%'")
                End If
            Next
            Dim focusPrima = GetDataRow(FocusedRowHandle)
            Dim filtro = String.Join(" AND ", parti)
            Dim ordine = String.Join(", ", Columns.Cast(Of GridColumn).Where(Function(c) c.SortOrder <> DevExpress.Data.ColumnSortOrder.None AndAlso _Tabella.Columns.Contains(c.FieldName)).OrderBy(Function(c) c.SortIndex).Select(Function(c) "[" & c.FieldName & "]" & If(c.SortOrder = DevExpress.Data.ColumnSortOrder.Descending, " DESC", " ASC")))
            If ordine = "" Then ordine = _OrdineBase
            Dim primaF = _Sincronizzo
            _Sincronizzo = True
            Try
                If _Dati.RowFilter <> filtro Then _Dati.RowFilter = filtro
            Catch ex As Exception
                _Dati.RowFilter = _FiltroBase
            Finally
                _Sincronizzo = primaF
            End Try
            Dim prima = _Sincronizzo
            _Sincronizzo = True
            Try
                If _Dati.Sort <> ordine Then _Dati.Sort = ordine
            Catch ex As Exception
                _Dati.Sort = ""
            Finally
                _Sincronizzo = prima
            End Try
            ' The focus stays on the same data row when it is still shown.
            Dim h = If(focusPrima Is Nothing, GridControl.InvalidRowHandle, GetRowHandleOf(focusPrima))
            _Focus = Math.Max(h, 0)
            If h < 0 AndAlso focusPrima IsNot Nothing AndAlso RowCount > 0 AndAlso Not _Sincronizzo Then
                RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(GridControl.InvalidRowHandle, 0))
            End If
        End Sub

        Private Sub ClickIntestazione(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.Button <> MouseButtons.Left OrElse Not OptionsCustomization.AllowSort Then Return
            Dim c = ColonnaDi(e.ColumnIndex)
            If c Is Nothing OrElse c.OptionsColumn.AllowSort = DefaultBoolean.False Then Return
            Dim nuovo = If(c.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending, DevExpress.Data.ColumnSortOrder.Descending, DevExpress.Data.ColumnSortOrder.Ascending)
            BeginDataUpdate()
            If (Control.ModifierKeys And Keys.Shift) = 0 Then ClearSorting()
            c.SortOrder = nuovo
            EndDataUpdate()
        End Sub

#End Region

#Region "Columns"

        Friend Overrides ReadOnly Property ColonneVisibili As List(Of GridColumn)
            Get
                Return Columns.Cast(Of GridColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ThenBy(Function(c) c.AbsoluteIndex).ToList
            End Get
        End Property

        Friend Overrides Sub ColonneCambiate()
            _ColonneDaRifare = True
            If AggiornamentiSospesi = 0 AndAlso Not _Sincronizzo Then RifaiColonne()
        End Sub

        Private Function ColonnaDi(indice As Integer) As GridColumn
            If _Dgv Is Nothing OrElse indice < 0 OrElse indice >= _Dgv.Columns.Count Then Return Nothing
            Return TryCast(_Dgv.Columns(indice).Tag, GridColumn)
        End Function

        Private Function IndiceDi(c As GridColumn) As Integer
            If _Dgv Is Nothing OrElse c Is Nothing Then Return -1
            For Each dc As DataGridViewColumn In _Dgv.Columns
                If dc.Tag Is c Then Return dc.Index
            Next
            Return -1
        End Function

        Private Function ECheck(c As GridColumn) As Boolean
            If c.ColumnEdit IsNot Nothing Then Return TypeOf c.ColumnEdit Is RepositoryItemCheckEdit
            Return _Tabella IsNot Nothing AndAlso _Tabella.Columns.Contains(c.FieldName) AndAlso _Tabella.Columns(c.FieldName).DataType Is GetType(Boolean)
        End Function

        Private Function EImmagine(c As GridColumn) As Boolean
            If TypeOf c.ColumnEdit Is RepositoryItemPictureEdit Then Return True
            Return _Tabella IsNot Nothing AndAlso _Tabella.Columns.Contains(c.FieldName) AndAlso _Tabella.Columns(c.FieldName).DataType Is GetType(Byte())
        End Function

        Private Sub RifaiColonne()
            If _Dgv Is Nothing Then Return
            _ColonneDaRifare = False
            Dim h = _Focus, prima = _Sincronizzo
            _Sincronizzo = True
            Try
                HideEditor()
                _Dgv.Columns.Clear()
                _Dgv.MultiSelect = OptionsSelection.MultiSelect
                _Dgv.RowHeadersVisible = OptionsView.ShowIndicator
                _Dgv.ColumnHeadersVisible = OptionsView.ShowColumnHeaders
                _Dgv.AllowUserToOrderColumns = OptionsCustomization.AllowColumnMoving
                _Dgv.AllowUserToResizeColumns = OptionsCustomization.AllowColumnResizing
                If RowHeight > 0 Then _Dgv.RowTemplate.Height = RowHeight
                If ColumnPanelRowHeight > 0 Then
                    _Dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                    _Dgv.ColumnHeadersHeight = ColumnPanelRowHeight
                End If
                If Appearance.Row.Options.UseFont Then _Dgv.DefaultCellStyle.Font = Appearance.Row.Font
                If Appearance.HeaderPanel.Options.UseFont Then _Dgv.ColumnHeadersDefaultCellStyle.Font = Appearance.HeaderPanel.Font
                _Dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                For Each c In ColonneVisibili
                    Dim col As DataGridViewColumn
                    If ECheck(c) Then
                        Dim cb As New DataGridViewCheckBoxColumn With {.CellTemplate = New CellaCheck}
                        Dim ri = TryCast(c.ColumnEdit, RepositoryItemCheckEdit)
                        If ri IsNot Nothing Then cb.TrueValue = ri.ValueChecked : cb.FalseValue = ri.ValueUnchecked
                        col = cb
                    ElseIf EImmagine(c) Then
                        col = New DataGridViewImageColumn With {.ImageLayout = DataGridViewImageCellLayout.Zoom}
                    Else
                        col = New DataGridViewTextBoxColumn
                    End If
                    If _Tabella IsNot Nothing AndAlso _Tabella.Columns.Contains(c.FieldName) Then col.DataPropertyName = _Tabella.Columns(c.FieldName).ColumnName
                    col.HeaderText = c.GetCaption
                    col.Name = If(c.Name <> "", c.Name, c.FieldName)
                    col.Width = Math.Max(c.Width, 5)
                    col.Tag = c
                    col.ToolTipText = c.ToolTip
                    col.SortMode = If(OptionsCustomization.AllowSort, DataGridViewColumnSortMode.Programmatic, DataGridViewColumnSortMode.NotSortable)
                    col.Resizable = If(OptionsCustomization.AllowColumnResizing AndAlso c.OptionsColumn.AllowSize, DataGridViewTriState.True, DataGridViewTriState.False)
                    If OptionsView.ColumnAutoWidth AndAlso Not c.OptionsColumn.FixedWidth Then
                        col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill : col.FillWeight = Math.Max(c.Width, 5)
                    End If
                    If c.AppearanceHeader.Options.UseFont Then col.HeaderCell.Style.Font = c.AppearanceHeader.Font
                    If c.AppearanceHeader.Options.UseTextOptions AndAlso c.AppearanceHeader.TextOptions.WordWrap = WordWrap.Wrap Then col.HeaderCell.Style.WrapMode = DataGridViewTriState.True
                    _Dgv.Columns.Add(col)
                    If c.SortOrder <> DevExpress.Data.ColumnSortOrder.None Then col.HeaderCell.SortGlyphDirection = If(c.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending, SortOrder.Ascending, SortOrder.Descending)
                Next
                _Focus = h
            Finally
                _Sincronizzo = prima
            End Try
            RifaiFiltri()
            SincronizzaFocus()
            AggiornaPiede()
        End Sub

        Private Sub LarghezzaCambiata(sender As Object, e As DataGridViewColumnEventArgs)
            If _Sincronizzo Then Return
            Dim c = TryCast(e.Column.Tag, GridColumn)
            If c Is Nothing Then Return
            _Sincronizzo = True
            Try
                c.Width = e.Column.Width
            Finally
                _Sincronizzo = False
            End Try
            RifaiFiltri() : AggiornaPiede()
        End Sub

        Private Sub OrdineColonneCambiato(sender As Object, e As DataGridViewColumnEventArgs)
            If _Sincronizzo Then Return
            _Sincronizzo = True
            Try
                For Each dc As DataGridViewColumn In _Dgv.Columns
                    Dim c = TryCast(dc.Tag, GridColumn)
                    If c IsNot Nothing Then c.VisibleIndex = dc.DisplayIndex
                Next
            Finally
                _Sincronizzo = False
            End Try
            RifaiFiltri() : AggiornaPiede()
        End Sub

#End Region

#Region "Rows and focus"

        Public Function GetDataRow(rowHandle As Integer) As DataRow
            If _Dati Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= _Dati.Count Then Return Nothing
            Return _Dati(rowHandle).Row
        End Function

        Public Function GetFocusedDataRow() As DataRow
            Return GetDataRow(FocusedRowHandle)
        End Function

        Public Function GetRow(rowHandle As Integer) As Object
            If _Dati Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= _Dati.Count Then Return Nothing
            Return _Dati(rowHandle)
        End Function

        ''' <summary>The handle of the shown row that holds this data row, or InvalidRowHandle.</summary>
        Friend Function GetRowHandleOf(riga As DataRow) As Integer
            If _Dati IsNot Nothing Then
                For i = 0 To _Dati.Count - 1
                    If _Dati(i).Row Is riga Then Return i
                Next
            End If
            Return GridControl.InvalidRowHandle
        End Function

        Public Function IsFilterRow(rowHandle As Integer) As Boolean
            Return rowHandle = GridControl.AutoFilterRowHandle
        End Function

        Public Function IsNewItemRow(rowHandle As Integer) As Boolean
            Return rowHandle = GridControl.NewItemRowHandle
        End Function

        Public Function IsValidRowHandle(rowHandle As Integer) As Boolean
            Return rowHandle >= 0 AndAlso rowHandle < RowCount
        End Function

        Public Property FocusedRowHandle As Integer
            Get
                If RowCount = 0 Then Return GridControl.InvalidRowHandle
                Return Math.Max(0, Math.Min(_Focus, RowCount - 1))
            End Get
            Set(value As Integer)
                ' Negative handles are ignored, so setting GridControl.AutoFilterRowHandle or
                ' NewItemRowHandle does nothing here, whereas in DevExpress those handles move
                ' focus to the auto filter row or the new-item row.
                If RowCount = 0 OrElse value < 0 Then Return
                value = Math.Min(value, RowCount - 1)
                Dim prima = FocusedRowHandle
                If value = prima AndAlso (Not Viva OrElse (_Dgv.CurrentCell IsNot Nothing AndAlso _Dgv.CurrentCell.RowIndex = value)) Then Return
                CloseEditor()
                _Focus = value
                SincronizzaFocus()
                If prima <> value Then RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(prima, value))
            End Set
        End Property

        Public Property FocusedColumn As GridColumn
            Get
                If _Dgv IsNot Nothing AndAlso _Dgv.CurrentCell IsNot Nothing Then
                    Dim c = ColonnaDi(_Dgv.CurrentCell.ColumnIndex)
                    If c IsNot Nothing Then Return c
                End If
                Return ColonneVisibili.FirstOrDefault
            End Get
            Set(value As GridColumn)
                Dim i = IndiceDi(value)
                If i < 0 OrElse Not Viva OrElse FocusedRowHandle < 0 Then Return
                CloseEditor()
                _Dgv.CurrentCell = _Dgv(i, FocusedRowHandle)
            End Set
        End Property

        ''' <summary>Puts the DataGridView's current cell on the focused row.</summary>
        Private Sub SincronizzaFocus()
            If Not Viva OrElse RowCount = 0 Then Return
            Dim h = FocusedRowHandle
            If _Dgv.CurrentCell IsNot Nothing AndAlso _Dgv.CurrentCell.RowIndex = h Then Return
            Dim prima = _Sincronizzo
            _Sincronizzo = True
            Try
                Dim col = If(_Dgv.CurrentCell IsNot Nothing, _Dgv.CurrentCell.ColumnIndex, 0)
                If _Dgv.Columns(col).Visible Then _Dgv.CurrentCell = _Dgv(col, h)
                If Not OptionsSelection.MultiSelect OrElse _Dgv.SelectedRows.Count = 0 Then
                    _Dgv.ClearSelection() : _Dgv.Rows(h).Selected = True
                End If
            Catch ex As Exception
            Finally
                _Sincronizzo = prima
            End Try
        End Sub

        Private _ColonnaPrima As GridColumn
        Private Sub CellaCorrenteCambiata(sender As Object, e As EventArgs)
            If _Sincronizzo OrElse _Legando OrElse _Dgv.CurrentCell Is Nothing Then Return
            Dim prima = FocusedRowHandle
            Dim nuova = _Dgv.CurrentCell.RowIndex
            If nuova <> prima Then
                CloseEditor()
                _Focus = nuova
                RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(prima, nuova))
            End If
            Dim c = ColonnaDi(_Dgv.CurrentCell.ColumnIndex)
            If c IsNot _ColonnaPrima Then
                If nuova = prima Then CloseEditor()
                RaiseEvent FocusedColumnChanged(Me, New FocusedColumnChangedEventArgs(_ColonnaPrima, c))
                _ColonnaPrima = c
            End If
        End Sub

        Public Function GetSelectedRows() As Integer()
            If RowCount = 0 Then Return New Integer() {}
            Dim sel As New SortedSet(Of Integer)
            If OptionsSelection.MultiSelect Then
                If Viva Then
                    For Each r As DataGridViewRow In _Dgv.SelectedRows
                        sel.Add(r.Index)
                    Next
                Else
                    For Each r In _Selezione
                        If r < RowCount Then sel.Add(r)
                    Next
                End If
            End If
            If sel.Count = 0 Then sel.Add(FocusedRowHandle)
            Return sel.ToArray
        End Function

        Public ReadOnly Property SelectedRowsCount As Integer
            Get
                Return GetSelectedRows.Length
            End Get
        End Property

        Public Sub SelectRow(rowHandle As Integer)
            If Not IsValidRowHandle(rowHandle) Then Return
            _Selezione.Add(rowHandle)
            If Viva Then _Dgv.Rows(rowHandle).Selected = True
        End Sub

        Public Sub UnselectRow(rowHandle As Integer)
            _Selezione.Remove(rowHandle)
            If Viva AndAlso IsValidRowHandle(rowHandle) Then _Dgv.Rows(rowHandle).Selected = False
        End Sub

        Public Sub ClearSelection()
            _Selezione.Clear()
            If Viva Then _Dgv.ClearSelection()
        End Sub

        Public Sub SelectAll()
            For i = 0 To RowCount - 1
                SelectRow(i)
            Next
        End Sub

        Private Sub SelezioneCambiata(sender As Object, e As EventArgs)
            If Not _Sincronizzo Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub RefreshRow(rowHandle As Integer)
            ' An unchanged editor over a cell that the code rewrote would show the old value: it closes.
            If _Editor IsNot Nothing AndAlso _EditorRiga = rowHandle AndAlso Uguali(ValoreEditor(), _EditorIniziale) AndAlso Not Uguali(GetRowCellValue(rowHandle, _EditorColonna), _EditorIniziale) Then HideEditor()
            If Viva AndAlso IsValidRowHandle(rowHandle) Then _Dgv.InvalidateRow(rowHandle)
        End Sub

        Private Shared Function Uguali(a As Object, b As Object) As Boolean
            If a Is Nothing Then a = DBNull.Value
            If b Is Nothing Then b = DBNull.Value
            Return Object.Equals(a, b)
        End Function

        Public Sub MoveFirst()
            FocusedRowHandle = 0
        End Sub

        Public Sub MoveLast()
            FocusedRowHandle = RowCount - 1
        End Sub

        Public Sub DeleteRow(rowHandle As Integer)
            Dim r = GetDataRow(rowHandle)
            If r IsNot Nothing Then CloseEditor() : r.Delete()
        End Sub

#End Region

#Region "Cell values"

        Private Function Valore(r As DataRow, c As GridColumn) As Object
            If r Is Nothing OrElse c Is Nothing OrElse Not r.Table.Columns.Contains(c.FieldName) Then Return Nothing
            If r.RowState = DataRowState.Deleted OrElse r.RowState = DataRowState.Detached Then Return Nothing
            Return r(c.FieldName)
        End Function

        Public Overrides Function GetRowCellValue(rowHandle As Integer, column As GridColumn) As Object
            Return Valore(GetDataRow(rowHandle), column)
        End Function

        Public Overloads Function GetRowCellValue(rowHandle As Integer, fieldName As String) As Object
            Return GetRowCellValue(rowHandle, Columns.ColumnByFieldName(fieldName))
        End Function

        Public Function GetFocusedRowCellValue(column As GridColumn) As Object
            Return GetRowCellValue(FocusedRowHandle, column)
        End Function

        Public Function GetFocusedRowCellValue(fieldName As String) As Object
            Return GetRowCellValue(FocusedRowHandle, fieldName)
        End Function

        Public Sub SetRowCellValue(rowHandle As Integer, column As GridColumn, value As Object)
            ScriviCella(rowHandle, column, value)
        End Sub

        Public Sub SetRowCellValue(rowHandle As Integer, fieldName As String, value As Object)
            ScriviCella(rowHandle, Columns.ColumnByFieldName(fieldName), value)
        End Sub

        Public Sub SetFocusedRowCellValue(column As GridColumn, value As Object)
            ScriviCella(FocusedRowHandle, column, value)
        End Sub

        ''' <summary>Writes a value into the data row and raises CellValueChanged.</summary>
        Private Sub ScriviCella(h As Integer, c As GridColumn, v As Object)
            Dim r = GetDataRow(h)
            If r Is Nothing OrElse c Is Nothing OrElse Not r.Table.Columns.Contains(c.FieldName) Then Return
            Dim dc = r.Table.Columns(c.FieldName)
            If v Is Nothing Then v = DBNull.Value
            If Not IsDBNull(v) AndAlso Not dc.DataType.IsInstanceOfType(v) Then
                Try
                    v = Convert.ChangeType(v, dc.DataType)
                Catch ex As Exception
                    If TypeOf v Is String AndAlso CStr(v) = "" Then v = DBNull.Value Else Return
                End Try
            End If
            If IsDBNull(v) AndAlso Not dc.AllowDBNull Then Return
            r(c.FieldName) = v
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(h, c, v))
            RefreshRow(h)
        End Sub

        Public Overrides Function GetRowCellDisplayText(rowHandle As Integer, column As GridColumn) As String
            Return TestoCella(column, GetRowCellValue(rowHandle, column))
        End Function

        Public Overloads Function GetRowCellDisplayText(rowHandle As Integer, fieldName As String) As String
            Return GetRowCellDisplayText(rowHandle, Columns.ColumnByFieldName(fieldName))
        End Function

        ''' <summary>The text of a value as the column shows it: its DisplayFormat, else its editor's text.</summary>
        Friend Function TestoCella(c As GridColumn, v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If c IsNot Nothing Then
                If c.DisplayFormat.FormatType <> FormatType.None AndAlso c.DisplayFormat.FormatString <> "" Then
                    Try
                        Return c.DisplayFormat.GetDisplayText(v)
                    Catch ex As Exception
                    End Try
                End If
                If c.ColumnEdit IsNot Nothing Then
                    Try
                        Return c.ColumnEdit.FormatValue(v)
                    Catch ex As Exception
                    End Try
                End If
            End If
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay = TimeSpan.Zero, "d", "g"))
            If TypeOf v Is Byte() Then Return ""
            Return v.ToString
        End Function

        ''' <summary>Mono's check cell draws a Boolean value alone: this one draws a value equal to the column's TrueValue (the editor's ValueChecked) checked.</summary>
        Private Class CellaCheck
            Inherits DataGridViewCheckBoxCell
            Protected Overrides Sub Paint(g As Graphics, clip As Rectangle, b As Rectangle, riga As Integer, stato As DataGridViewElementStates, valore As Object, formattato As Object, errore As String, stile As DataGridViewCellStyle, bordi As DataGridViewAdvancedBorderStyle, parti As DataGridViewPaintParts)
                MyBase.Paint(g, clip, b, riga, stato, valore, formattato, errore, stile, bordi, parti And Not DataGridViewPaintParts.ContentForeground)
                If (parti And DataGridViewPaintParts.ContentForeground) = 0 Then Return
                Dim Segnato = valore IsNot Nothing AndAlso Not IsDBNull(valore) AndAlso (valore.ToString = If(TrueValue, "").ToString OrElse (TypeOf valore Is Boolean AndAlso CBool(valore)))
                CheckBoxRenderer.DrawCheckBox(g, New Point(b.X + (b.Width - 13) \ 2, b.Y + (b.Height - 13) \ 2), If(Segnato, VisualStyles.CheckBoxState.CheckedNormal, VisualStyles.CheckBoxState.UncheckedNormal))
            End Sub
        End Class

        Private Sub FormattaCella(sender As Object, e As DataGridViewCellFormattingEventArgs)
            Dim c = ColonnaDi(e.ColumnIndex)
            If c Is Nothing OrElse e.RowIndex < 0 OrElse e.RowIndex >= RowCount Then Return
            Dim v = GetRowCellValue(e.RowIndex, c)
            If Not ECheck(c) AndAlso Not EImmagine(c) Then
                e.Value = TestoCella(c, v) : e.FormattingApplied = True
            End If
            Dim riga As New AppearanceObject
            RaiseEvent RowStyle(Me, New RowStyleEventArgs(e.RowIndex, riga))
            Dim ap As New AppearanceObject
            Copia(c.AppearanceCell, ap) : Copia(riga, ap)
            RaiseEvent RowCellStyle(Me, New RowCellStyleEventArgs(e.RowIndex, c, v, ap))
            If Not ap.BackColor.IsEmpty Then e.CellStyle.BackColor = ap.BackColor
            If Not ap.ForeColor.IsEmpty Then e.CellStyle.ForeColor = ap.ForeColor
            If ap.Font IsNot Nothing AndAlso ap.Font IsNot Control.DefaultFont Then e.CellStyle.Font = ap.Font
            If Not OptionsSelection.EnableAppearanceFocusedRow Then
                e.CellStyle.SelectionBackColor = e.CellStyle.BackColor : e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
            ElseIf Not ap.BackColor.IsEmpty AndAlso Not riga.BackColor.IsEmpty Then
                e.CellStyle.SelectionBackColor = ControlPaint.Dark(ap.BackColor, 0.1F)
            End If
        End Sub

        Private Shared Sub Copia(da As AppearanceObject, a As AppearanceObject)
            If Not da.BackColor.IsEmpty Then a.BackColor = da.BackColor
            If Not da.ForeColor.IsEmpty Then a.ForeColor = da.ForeColor
            If da.Font IsNot Nothing AndAlso da.Font IsNot Control.DefaultFont Then a.Font = da.Font
        End Sub

        Private Sub ErroreDati(sender As Object, e As DataGridViewDataErrorEventArgs)
            e.ThrowException = False
        End Sub

#End Region

#Region "Editing"

        Public ReadOnly Property Editable As Boolean
            Get
                Return OptionsBehavior.Editable AndAlso Not OptionsBehavior.ReadOnly
            End Get
        End Property

        Private Function Modificabile(c As GridColumn) As Boolean
            Return c IsNot Nothing AndAlso Editable AndAlso c.OptionsColumn.AllowEdit AndAlso Not c.OptionsColumn.ReadOnly
        End Function

        ''' <summary>The editor open over the focused cell, or Nothing.</summary>
        Public ReadOnly Property ActiveEditor As Control
            Get
                ' The editor is typed Control and is a plain TextBox when the column has no
                ' repository editor, whereas DevExpress's ActiveEditor is always a BaseEdit.
                Return _Editor
            End Get
        End Property

        Public ReadOnly Property IsEditing As Boolean
            Get
                Return _Editor IsNot Nothing
            End Get
        End Property

        Public Sub ShowEditor()
            MostraEditor(Nothing, Nothing)
        End Sub

        ''' <summary>Opens the column's repository editor over the focused cell (a text box when it has none).</summary>
        Private Sub MostraEditor(click As MouseEventArgs, carattere As String)
            CloseEditor()
            Dim h = FocusedRowHandle, c = FocusedColumn
            If Not Viva OrElse h < 0 OrElse Not Modificabile(c) OrElse _Dgv.CurrentCell Is Nothing Then Return
            Dim r = GetDataRow(h)
            If r Is Nothing OrElse Not r.Table.Columns.Contains(c.FieldName) Then Return
            Dim ce As New CancelEventArgs
            RaiseEvent ShowingEditor(Me, ce)
            If ce.Cancel Then Return
            Dim v = r(c.FieldName)
            Dim ed As Control = Nothing
            If c.ColumnEdit IsNot Nothing Then ed = c.ColumnEdit.CreateEditor()
            If ed Is Nothing AndAlso ECheck(c) Then
                ' A check column with no repository editor is toggled at once and no editor opens,
                ' so ShownEditor is not raised and ActiveEditor stays Nothing. In DevExpress a
                ' Boolean column gets a CheckEdit as its default in-place editor.
                ScriviCella(h, c, Not (Not IsDBNull(v) AndAlso CBool(v)))
                Return
            End If
            If ed Is Nothing Then
                If EImmagine(c) Then Return
                ed = New TextBox With {.Text = If(carattere, TestoModifica(v)), .BorderStyle = BorderStyle.FixedSingle}
            Else
                CType(ed, BaseEdit).EditValue = v
            End If
            _Editor = ed : _EditorRiga = h : _EditorColonna = c : _EditorIniziale = ValoreEditor()
            Dim rc = _Dgv.GetCellDisplayRectangle(_Dgv.CurrentCell.ColumnIndex, h, False)
            rc.Offset(_Dgv.Location)
            ed.Bounds = rc
            ed.Font = _Dgv.Font
            GridControl.Controls.Add(ed)
            ed.BringToFront()
            AddHandler ed.Leave, AddressOf EditorLasciato
            AddHandler ed.KeyDown, AddressOf EditorTasto
            ed.Focus()
            If TypeOf ed Is TextBox AndAlso carattere IsNot Nothing Then CType(ed, TextBox).SelectionStart = ed.Text.Length
            RaiseEvent ShownEditor(Me, EventArgs.Empty)
            If click IsNot Nothing AndAlso Not TypeOf ed Is TextBox Then
                ' The click that opened the editor reaches it, as with editors opened on mouse down.
                If TypeOf ed Is CheckEdit Then
                    CType(ed, CheckEdit).Checked = Not CType(ed, CheckEdit).Checked
                Else
                    Dim m = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    m.Invoke(ed, New Object() {New MouseEventArgs(click.Button, 1, click.X - rc.X, click.Y - rc.Y, 0)})
                End If
            End If
        End Sub

        Private Function TestoModifica(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay = TimeSpan.Zero, "d", "g"))
            Return v.ToString
        End Function

        Private Function ValoreEditor() As Object
            If _Editor Is Nothing Then Return Nothing
            If TypeOf _Editor Is TextBox Then
                Dim t = _Editor.Text
                Dim dc = _Tabella.Columns(_EditorColonna.FieldName)
                If dc.DataType Is GetType(String) Then Return t
                If t.Trim = "" Then Return DBNull.Value
                Try
                    Return Convert.ChangeType(t, dc.DataType)
                Catch ex As Exception
                    Return _EditorIniziale
                End Try
            End If
            Return CType(_Editor, BaseEdit).EditValue
        End Function

        ''' <summary>Writes the open editor's value into the cell when it was changed.</summary>
        Public Function PostEditor() As Boolean
            ' PostEditor returns True on every path here, with no editor validation step, whereas
            ' in DevExpress PostEditor returns False when the editor's value fails validation.
            If _Editor Is Nothing Then Return True
            Dim v = ValoreEditor()
            If Uguali(v, _EditorIniziale) Then Return True
            _EditorIniziale = v
            ScriviCella(_EditorRiga, _EditorColonna, v)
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
            _Editor = Nothing : _EditorColonna = Nothing
            RemoveHandler ed.Leave, AddressOf EditorLasciato
            RemoveHandler ed.KeyDown, AddressOf EditorTasto
            Dim aveva = ed.ContainsFocus
            ed.Parent?.Controls.Remove(ed)
            If GridControl IsNot Nothing AndAlso GridControl.IsHandleCreated Then
                GridControl.BeginInvoke(New MethodInvoker(AddressOf ed.Dispose))
            End If
            If aveva AndAlso _Dgv IsNot Nothing AndAlso _Dgv.CanFocus Then _Dgv.Focus()
            RaiseEvent HiddenEditor(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Nothing to close: this grid edits in place, with no separate edit form.</summary>
        Public Function CloseEditForm() As Boolean
            Return False
        End Function

        Public Function UpdateCurrentRow() As Boolean
            ' Only the open editor is posted. DevExpress's UpdateCurrentRow also validates the
            ' focused row, raising ValidateRow, and saves it to the data source, returning False
            ' when validation fails.
            Return PostEditor()
        End Function

        Private Sub EditorLasciato(sender As Object, e As EventArgs)
            If sender Is _Editor AndAlso GridControl IsNot Nothing Then
                GridControl.BeginInvoke(New MethodInvoker(Sub() If _Editor Is sender AndAlso Not _Editor.ContainsFocus Then CloseEditor()))
            End If
        End Sub

        Private Sub EditorTasto(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                HideEditor() : e.Handled = True
            ElseIf e.KeyCode = Keys.Enter AndAlso Not (TypeOf sender Is TextBoxBase AndAlso CType(sender, TextBoxBase).Multiline) Then
                CloseEditor() : e.Handled = True
            End If
        End Sub

#End Region

#Region "Mouse and keys"

        Private Function NellaVista(p As Point) As Point
            Return New Point(p.X + _Dgv.Left, p.Y + _Dgv.Top)
        End Function

        Private Sub ClickCella(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.Button = MouseButtons.Left AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                Dim rc = _Dgv.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False)
                MostraEditor(New MouseEventArgs(e.Button, 1, rc.X + e.X + _Dgv.Left, rc.Y + e.Y + _Dgv.Top, 0), Nothing)
            End If
        End Sub

        Private Sub DoppioClickCella(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.RowIndex >= 0 Then AlzaDoubleClick(New MouseEventArgs(e.Button, 2, e.X, e.Y, 0))
        End Sub

        Private Sub GrigliaMouseDown(sender As Object, e As MouseEventArgs)
            Dim p = NellaVista(e.Location)
            AlzaMouseDown(New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta))
        End Sub

        Private Sub GrigliaClick(sender As Object, e As EventArgs)
            AlzaClick(e)
        End Sub

        Private Sub GrigliaMouseUp(sender As Object, e As MouseEventArgs)
            Dim p = NellaVista(e.Location)
            AlzaMouseUp(New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta))
        End Sub

        Private Sub GrigliaMouseMove(sender As Object, e As MouseEventArgs)
            Dim p = NellaVista(e.Location)
            AlzaMouseMove(New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta))
        End Sub

        Private Sub GrigliaMouseLeave(sender As Object, e As EventArgs)
            AlzaMouseLeave(e)
        End Sub

        Private Sub GrigliaKeyDown(sender As Object, e As KeyEventArgs)
            AlzaKeyDown(e)
            If e.Handled Then Return
            If e.KeyCode = Keys.F2 OrElse (e.KeyCode = Keys.Enter AndAlso e.Modifiers = Keys.None) Then
                MostraEditor(Nothing, Nothing) : e.Handled = True
            End If
        End Sub

        Private Sub GrigliaKeyPress(sender As Object, e As KeyPressEventArgs)
            If Char.IsControl(e.KeyChar) OrElse _Editor IsNot Nothing Then Return
            Dim c = FocusedColumn
            If c IsNot Nothing AndAlso c.ColumnEdit Is Nothing AndAlso Not ECheck(c) Then
                MostraEditor(Nothing, e.KeyChar.ToString) : e.Handled = True
            End If
        End Sub

        Private Sub GrigliaScroll(sender As Object, e As ScrollEventArgs)
            CloseEditor()
            If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then RifaiFiltri() : AggiornaPiede()
        End Sub

        ''' <summary>What lies under a point given in the control's coordinates.</summary>
        Public Function CalcHitInfo(pt As Point) As GridHitInfo
            Dim hi As New GridHitInfo With {.HitPoint = pt}
            If _Dgv Is Nothing Then Return hi
            If GridControl.Filtri.Visible AndAlso GridControl.Filtri.Bounds.Contains(pt) Then
                hi.RowHandle = GridControl.AutoFilterRowHandle : hi.InRow = True : hi.InRowCell = True
                Return hi
            End If
            Dim ht = _Dgv.HitTest(pt.X - _Dgv.Left, pt.Y - _Dgv.Top)
            If ht.RowIndex >= 0 Then hi.RowHandle = ht.RowIndex : hi.InRow = True
            hi.Column = ColonnaDi(ht.ColumnIndex)
            hi.InRowCell = ht.Type = DataGridViewHitTestType.Cell
            hi.InColumnPanel = ht.Type = DataGridViewHitTestType.ColumnHeader
            Return hi
        End Function

        Public Function CalcHitInfo(x As Integer, y As Integer) As GridHitInfo
            Return CalcHitInfo(New Point(x, y))
        End Function

        Public Function GetViewInfo() As GridViewInfo
            Return New GridViewInfo(Me)
        End Function

        Friend Function Rettangolo(rowHandle As Integer, column As GridColumn) As Rectangle
            Dim i = IndiceDi(column)
            If Not Viva OrElse i < 0 OrElse Not IsValidRowHandle(rowHandle) Then Return Rectangle.Empty
            Dim rc = _Dgv.GetCellDisplayRectangle(i, rowHandle, False)
            rc.Offset(_Dgv.Location)
            Return rc
        End Function

#End Region

#Region "Filter row and footer"

        Private Sub RifaiFiltri()
            If GridControl Is Nothing OrElse _Dgv Is Nothing Then Return
            Dim pannello = GridControl.Filtri
            Dim mostra = OptionsView.ShowAutoFilterRow AndAlso OptionsCustomization.AllowFilter
            pannello.Visible = mostra
            If Not mostra Then Return
            pannello.SuspendLayout()
            For Each t As Control In pannello.Controls.Cast(Of Control).ToList
                RemoveHandler t.TextChanged, AddressOf FiltroScritto
                t.Dispose()
            Next
            Dim x = If(_Dgv.RowHeadersVisible, _Dgv.RowHeadersWidth, 0) - _Dgv.HorizontalScrollingOffset
            For Each dc As DataGridViewColumn In _Dgv.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(k) k.DisplayIndex)
                Dim c = CType(dc.Tag, GridColumn)
                Dim t As New TextBox With {.Left = x, .Top = 1, .Width = dc.Width, .Tag = c.FieldName}
                Dim testo As String = Nothing
                If _FiltriUtente.TryGetValue(c.FieldName, testo) Then t.Text = testo
                t.BackColor = Color.FromArgb(255, 255, 230)
                AddHandler t.TextChanged, AddressOf FiltroScritto
                pannello.Controls.Add(t)
                x += dc.Width
            Next
            pannello.ResumeLayout()
        End Sub

        Private Sub FiltroScritto(sender As Object, e As EventArgs)
            Dim t = CType(sender, TextBox)
            _FiltriUtente(CStr(t.Tag)) = t.Text
            CloseEditor()
            ApplicaFiltroOrdine()
            SincronizzaFocus()
            AggiornaPiede()
        End Sub

        Public Sub UpdateSummary()
            AggiornaPiede()
        End Sub

        Private Sub AggiornaPiede()
            If GridControl Is Nothing OrElse _Dgv Is Nothing Then Return
            Dim piede = GridControl.Piede
            piede.Visible = OptionsView.ShowFooter
            If Not OptionsView.ShowFooter Then Return
            piede.Controls.Clear()
            Dim x = If(_Dgv.RowHeadersVisible, _Dgv.RowHeadersWidth, 0) - _Dgv.HorizontalScrollingOffset
            For Each dc As DataGridViewColumn In _Dgv.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(k) k.DisplayIndex)
                Dim c = CType(dc.Tag, GridColumn)
                If c.SummaryItem.SummaryType <> DevExpress.Data.SummaryItemType.None Then
                    Dim testo = ""
                    Try
                        testo = String.Format(c.DisplayFormat.Format, If(c.SummaryItem.DisplayFormat = "", "{0}", c.SummaryItem.DisplayFormat), Somma(c))
                    Catch ex As Exception
                    End Try
                    piede.Controls.Add(New Label With {.Left = x, .Top = 3, .Width = dc.Width, .Text = testo, .TextAlign = ContentAlignment.MiddleRight, .AutoEllipsis = True})
                End If
                x += dc.Width
            Next
        End Sub

        ''' <summary>The summary of a column over the shown rows.</summary>
        Private Function Somma(c As GridColumn) As Object
            Dim campo = If(c.SummaryItem.FieldName <> "", c.SummaryItem.FieldName, c.FieldName)
            If c.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Count Then Return RowCount
            If _Tabella Is Nothing OrElse Not _Tabella.Columns.Contains(campo) Then Return 0
            ' Values are converted to Double, so Min or Max over a date or text column throws. The
            ' catch in AggiornaPiede then leaves that footer cell empty, whereas DevExpress also
            ' computes Min and Max for date and other comparable columns.
            Dim valori = (From i In Enumerable.Range(0, RowCount) Let v = _Dati(i).Row(campo) Where Not IsDBNull(v) Select Convert.ToDouble(v)).ToList
            Select Case c.SummaryItem.SummaryType
                Case DevExpress.Data.SummaryItemType.Sum : Return valori.Sum
                Case DevExpress.Data.SummaryItemType.Average : Return If(valori.Count = 0, 0, valori.Average)
                Case DevExpress.Data.SummaryItemType.Min : Return If(valori.Count = 0, 0, valori.Min)
                Case DevExpress.Data.SummaryItemType.Max : Return If(valori.Count = 0, 0, valori.Max)
            End Select
            ' SummaryItemType.Custom ends here as 0, and no event is raised to compute it.
            ' DevExpress computes a Custom summary through the CustomSummaryCalculate event.
            Return 0
        End Function

#End Region

    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo

    Public Class GridHitInfo
        Public Property HitPoint As Point
        Public Property RowHandle As Integer = GridControl.InvalidRowHandle
        Public Property Column As GridColumn
        Public Property InRow As Boolean
        Public Property InRowCell As Boolean
        Public Property InColumnPanel As Boolean
        Public ReadOnly Property InColumn As Boolean
            Get
                Return InColumnPanel AndAlso Column IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return InRow OrElse InColumnPanel
            End Get
        End Property
    End Class

    Public Class GridCellInfo
        Public Property RowHandle As Integer
        Public Property Column As GridColumn
        Public Property Bounds As Rectangle
    End Class

    ''' <summary>Where the rows and cells of a GridView lie in its control.</summary>
    Public Class GridViewInfo
        Private ReadOnly _Vista As GridView
        Friend Sub New(vista As GridView)
            _Vista = vista
        End Sub
        Public ReadOnly Property View As GridView
            Get
                Return _Vista
            End Get
        End Property
        Public Function GetGridCellInfo(rowHandle As Integer, column As GridColumn) As GridCellInfo
            Return New GridCellInfo With {.RowHandle = rowHandle, .Column = column, .Bounds = _Vista.Rettangolo(rowHandle, column)}
        End Function
        Public Function CalcHitInfo(pt As Point) As GridHitInfo
            Return _Vista.CalcHitInfo(pt)
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Card
    ''' <summary>Cards are shown as the rows of the plain grid.</summary>
    Public Class CardView
        Inherits DevExpress.XtraGrid.Views.Grid.GridView
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Tile
    ''' <summary>Tiles are shown as the rows of the plain grid.</summary>
    Public Class TileView
        Inherits DevExpress.XtraGrid.Views.Grid.GridView
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.WinExplorer
    ''' <summary>Explorer items are shown as the rows of the plain grid.</summary>
    Public Class WinExplorerView
        Inherits DevExpress.XtraGrid.Views.Grid.GridView
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.BandedGrid
    ''' <summary>Bands are not drawn; the columns are shown as in the plain grid.</summary>
    Public Class BandedGridView
        Inherits DevExpress.XtraGrid.Views.Grid.GridView
    End Class

    Public Class BandedGridColumn
        Inherits DevExpress.XtraGrid.Columns.GridColumn
    End Class
End Namespace
