' Stand-in for DevExpress (DevExpress.XtraTreeList): part of the DevExpress stand-in, written from the project's calls.
' A TreeList shows its nodes in a plain TreeView, each node as the values of its visible columns. Nodes are added
' by code (AppendNode) or built from a DataSource with KeyFieldName/ParentFieldName; the first column's value is
' edited in place (label edit) and raises CellValueChanged.
Imports System.ComponentModel
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes

Namespace DevExpress.XtraTreeList.Columns

    Public Class TreeListOptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property [ReadOnly] As Boolean
    End Class

    Public Class TreeListColumn
        Public Property Caption As String = ""
        Public Property FieldName As String = ""
        Public Property Name As String = ""
        Public Property Width As Integer = 100
        Public Property VisibleIndex As Integer = -1
        ''' <summary>
        ''' ColumnEdit, Format and Width are stored but never used for drawing or display text here.
        ''' In DevExpress they set the cell editor, the value formatting and the column width.
        ''' </summary>
        Public Property ColumnEdit As DevExpress.XtraEditors.Repository.RepositoryItem
        Public ReadOnly Property OptionsColumn As New TreeListOptionsColumn
        Public ReadOnly Property Format As New DevExpress.Utils.FormatInfo
        Public Property TreeList As TreeList
        Public Property Visible As Boolean
            Get
                Return VisibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value <> Visible Then VisibleIndex = If(value, If(TreeList Is Nothing, 0, TreeList.Columns.Cast(Of TreeListColumn).Count(Function(c) c.Visible)), -1)
            End Set
        End Property
        Public ReadOnly Property AbsoluteIndex As Integer
            Get
                Return If(TreeList Is Nothing, -1, TreeList.Columns.IndexOf(Me))
            End Get
        End Property
    End Class

    Public Class TreeListColumnCollection
        Inherits CollectionBase
        Private ReadOnly _Albero As TreeList
        Friend Sub New(albero As TreeList)
            _Albero = albero
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As TreeListColumn
            Get
                Return CType(List(index), TreeListColumn)
            End Get
        End Property
        Default Public ReadOnly Property Item(fieldName As String) As TreeListColumn
            Get
                Return ColumnByFieldName(fieldName)
            End Get
        End Property
        Public Function ColumnByFieldName(fieldName As String) As TreeListColumn
            Return InnerList.Cast(Of TreeListColumn).FirstOrDefault(Function(c) String.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Add() As TreeListColumn
            Return Add(New TreeListColumn)
        End Function
        Public Function Add(column As TreeListColumn) As TreeListColumn
            If Not List.Contains(column) Then List.Add(column)
            Return column
        End Function
        Public Function AddField(fieldName As String) As TreeListColumn
            Return Add(New TreeListColumn With {.FieldName = fieldName, .Caption = fieldName})
        End Function
        Public Sub AddRange(columns As TreeListColumn())
            For Each c In columns
                Add(c)
            Next
        End Sub
        Public Function IndexOf(column As TreeListColumn) As Integer
            Return List.IndexOf(column)
        End Function
        Protected Overrides Sub OnInsertComplete(index As Integer, value As Object)
            CType(value, TreeListColumn).TreeList = _Albero
            _Albero.Ridisegna()
        End Sub
        Protected Overrides Sub OnRemoveComplete(index As Integer, value As Object)
            _Albero.Ridisegna()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTreeList.Nodes

    Public Class TreeListNode
        Private ReadOnly _Valori As New Dictionary(Of Integer, Object)
        Friend Voce As TreeNode
        Friend Record As DataRow
        Private _Expanded As Boolean

        Friend Sub New(albero As TreeList, padre As TreeListNode)
            TreeList = albero : ParentNode = padre
            Nodes = New TreeListNodes(albero, Me)
        End Sub

        Public ReadOnly Property TreeList As TreeList
        Public ReadOnly Property ParentNode As TreeListNode
        Public ReadOnly Property Nodes As TreeListNodes
        Public Property Tag As Object
        Public Property Id As Integer
        Public Property Checked As Boolean

        Public ReadOnly Property Level As Integer
            Get
                Return If(ParentNode Is Nothing, 0, ParentNode.Level + 1)
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Nodes.Count > 0
            End Get
        End Property

        Public ReadOnly Property RootNode As TreeListNode
            Get
                Return If(ParentNode Is Nothing, Me, ParentNode.RootNode)
            End Get
        End Property

        Public Property Expanded As Boolean
            Get
                Return If(Voce IsNot Nothing, Voce.IsExpanded, _Expanded)
            End Get
            Set(value As Boolean)
                _Expanded = value
                If Voce IsNot Nothing Then If value Then Voce.Expand() Else Voce.Collapse()
            End Set
        End Property

        Private Function Indice(column As Object) As Integer
            If TypeOf column Is TreeListColumn Then Return CType(column, TreeListColumn).AbsoluteIndex
            If TypeOf column Is String Then
                Dim c = TreeList.Columns.ColumnByFieldName(CStr(column))
                Return If(c Is Nothing, -1, c.AbsoluteIndex)
            End If
            Return CInt(column)
        End Function

        ''' <summary>The node's value in a column (given as column, field name or index).</summary>
        Public Function GetValue(column As Object) As Object
            Dim i = Indice(column)
            If Record IsNot Nothing AndAlso i >= 0 AndAlso i < TreeList.Columns.Count Then
                Dim f = TreeList.Columns(i).FieldName
                If Record.Table.Columns.Contains(f) AndAlso Record.RowState <> DataRowState.Deleted Then Return Record(f)
            End If
            Dim v As Object = Nothing
            _Valori.TryGetValue(i, v)
            Return v
        End Function

        Public Sub SetValue(column As Object, value As Object)
            Dim i = Indice(column)
            If Record IsNot Nothing AndAlso i >= 0 AndAlso i < TreeList.Columns.Count AndAlso Record.Table.Columns.Contains(TreeList.Columns(i).FieldName) Then
                Record(TreeList.Columns(i).FieldName) = If(value, DBNull.Value)
            Else
                _Valori(i) = value
            End If
            TreeList?.AggiornaVoce(Me)
        End Sub

        Default Public Property Item(column As Object) As Object
            Get
                Return GetValue(column)
            End Get
            Set(value As Object)
                SetValue(column, value)
            End Set
        End Property

        Public Function GetDisplayText(column As Object) As String
            Dim v = GetValue(column)
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString)
        End Function
    End Class

    Public Class TreeListNodes
        Implements IEnumerable(Of TreeListNode)
        Private ReadOnly _Lista As New List(Of TreeListNode)
        Private ReadOnly _Albero As TreeList, _Padre As TreeListNode

        Friend Sub New(albero As TreeList, padre As TreeListNode)
            _Albero = albero : _Padre = padre
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As TreeListNode
            Get
                Return _Lista(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _Lista.Count
            End Get
        End Property

        Public ReadOnly Property ParentNode As TreeListNode
            Get
                Return _Padre
            End Get
        End Property

        ''' <summary>Adds a node with these values (one per column).</summary>
        Public Function Add(nodeData As Object) As TreeListNode
            Return _Albero.AppendNode(nodeData, _Padre)
        End Function

        Friend Sub Inserisci(n As TreeListNode)
            _Lista.Add(n)
        End Sub

        Friend Sub Togli(n As TreeListNode)
            _Lista.Remove(n)
        End Sub

        Public Sub Remove(node As TreeListNode)
            _Albero.DeleteNode(node)
        End Sub

        Public Sub Clear()
            If _Padre Is Nothing Then
                _Albero.ClearNodes()
            Else
                For Each n In _Lista.ToList
                    _Albero.DeleteNode(n)
                Next
            End If
        End Sub

        Friend Sub Svuota()
            _Lista.Clear()
        End Sub

        Public Function IndexOf(node As TreeListNode) As Integer
            Return _Lista.IndexOf(node)
        End Function

        Public ReadOnly Property FirstNode As TreeListNode
            Get
                Return _Lista.FirstOrDefault
            End Get
        End Property

        Public ReadOnly Property LastNode As TreeListNode
            Get
                Return _Lista.LastOrDefault
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of TreeListNode) Implements IEnumerable(Of TreeListNode).GetEnumerator
            Return _Lista.ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraTreeList

    Public Class FocusedNodeChangedEventArgs
        Inherits EventArgs
        Public Sub New(oldNode As TreeListNode, node As TreeListNode)
            Me.OldNode = oldNode : Me.Node = node
        End Sub
        Public ReadOnly Property OldNode As TreeListNode
        Public ReadOnly Property Node As TreeListNode
    End Class

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public Sub New(node As TreeListNode, column As TreeListColumn, value As Object)
            Me.Node = node : Me.Column = column : Me.Value = value
        End Sub
        Public ReadOnly Property Node As TreeListNode
        Public ReadOnly Property Column As TreeListColumn
        Public ReadOnly Property Value As Object
    End Class

    Public Class NodeEventArgs
        Inherits EventArgs
        Public Sub New(node As TreeListNode)
            Me.Node = node
        End Sub
        Public ReadOnly Property Node As TreeListNode
    End Class

    Public Class TreeListOptionsBehavior
        Public Property Editable As Boolean = True
    End Class

    Public Class TreeList
        Inherits DevExpress.XtraEditors.Container.EditorContainer
        Implements ISupportInitialize

        Private ReadOnly _Vista As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
        Private _DataSource As Object, _Sospeso As Integer, _Sincronizzo As Boolean, _ProssimoId As Integer

        Public Event FocusedNodeChanged(sender As Object, e As FocusedNodeChangedEventArgs)
        Public Event CellValueChanged(sender As Object, e As CellValueChangedEventArgs)
        Public Event AfterExpand(sender As Object, e As NodeEventArgs)
        Public Event AfterCollapse(sender As Object, e As NodeEventArgs)

        Public Sub New()
            Columns = New TreeListColumnCollection(Me)
            Nodes = New TreeListNodes(Me, Nothing)
            Controls.Add(_Vista)
            AddHandler _Vista.AfterSelect, AddressOf VoceScelta
            AddHandler _Vista.BeforeLabelEdit, Sub(s, e) e.CancelEdit = Not Modificabile()
            AddHandler _Vista.AfterLabelEdit, AddressOf EtichettaCambiata
            AddHandler _Vista.AfterExpand, Sub(s, e) RaiseEvent AfterExpand(Me, New NodeEventArgs(TryCast(e.Node.Tag, TreeListNode)))
            AddHandler _Vista.AfterCollapse, Sub(s, e) RaiseEvent AfterCollapse(Me, New NodeEventArgs(TryCast(e.Node.Tag, TreeListNode)))
            AddHandler _Vista.NodeMouseClick, Sub(s, e) _Vista.SelectedNode = e.Node
            AddHandler _Vista.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler _Vista.MouseUp, Sub(s, e) OnMouseUp(e)
            AddHandler _Vista.DoubleClick, Sub(s, e) OnDoubleClick(e)
            AddHandler _Vista.KeyDown, Sub(s, e) OnKeyDown(e)
            _Vista.LabelEdit = True
        End Sub

        Public ReadOnly Property Columns As TreeListColumnCollection
        Public ReadOnly Property Nodes As TreeListNodes
        Public ReadOnly Property OptionsBehavior As New TreeListOptionsBehavior
        Public Property KeyFieldName As String = "ID"
        Public Property ParentFieldName As String = "ParentID"

        Private Function Modificabile() As Boolean
            Dim c = Columns.Cast(Of TreeListColumn).FirstOrDefault(Function(k) k.Visible)
            Return OptionsBehavior.Editable AndAlso c IsNot Nothing AndAlso c.OptionsColumn.AllowEdit AndAlso Not c.OptionsColumn.ReadOnly
        End Function

        Public Function AppendNode(nodeData As Object, parentNode As TreeListNode) As TreeListNode
            Return AppendNode(nodeData, parentNode, Nothing)
        End Function

        Public Function AppendNode(nodeData As Object, parentNode As TreeListNode, tag As Object) As TreeListNode
            Dim n As New TreeListNode(Me, parentNode) With {.Tag = tag, .Id = _ProssimoId}
            _ProssimoId += 1
            If TypeOf nodeData Is DataRow Then
                n.Record = CType(nodeData, DataRow)
            ElseIf TypeOf nodeData Is Array Then
                Dim valori = CType(nodeData, Array)
                For i = 0 To valori.Length - 1
                    n.SetValue(i, valori.GetValue(i))
                Next
            ElseIf nodeData IsNot Nothing Then
                n.SetValue(0, nodeData)
            End If
            If parentNode Is Nothing Then Nodes.Inserisci(n) Else parentNode.Nodes.Inserisci(n)
            Dim voce As New TreeNode With {.Tag = n}
            n.Voce = voce
            If parentNode Is Nothing OrElse parentNode.Voce Is Nothing Then _Vista.Nodes.Add(voce) Else parentNode.Voce.Nodes.Add(voce)
            AggiornaVoce(n)
            Return n
        End Function

        Public Sub DeleteNode(node As TreeListNode)
            If node Is Nothing Then Return
            If node.ParentNode Is Nothing Then Nodes.Togli(node) Else node.ParentNode.Nodes.Togli(node)
            ' The node's DataRow, if it has one, stays in its table here. In DevExpress, deleting
            ' a node in bound mode deletes its record from the data source.
            node.Voce?.Remove()
        End Sub

        Public Sub ClearNodes()
            Nodes.Svuota()
            _Vista.Nodes.Clear()
        End Sub

        Friend Sub AggiornaVoce(n As TreeListNode)
            If n.Voce Is Nothing Then Return
            Dim visibili = Columns.Cast(Of TreeListColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList
            ' All visible columns are joined into one label, in VisibleIndex order. DevExpress
            ' draws each column in its own cell. With no visible column, the text is the value at
            ' index 0.
            n.Voce.Text = If(visibili.Count = 0, n.GetDisplayText(0), String.Join("  |  ", visibili.Select(Function(c) n.GetDisplayText(c))))
        End Sub

        Friend Sub Ridisegna()
            For Each n In TuttiINodi()
                AggiornaVoce(n)
            Next
        End Sub

        Private Iterator Function TuttiINodi(Optional elenco As TreeListNodes = Nothing) As IEnumerable(Of TreeListNode)
            For Each n In If(elenco, Nodes)
                Yield n
                For Each f In TuttiINodi(n.Nodes)
                    Yield f
                Next
            Next
        End Function

        Public Function FindNodeByFieldValue(fieldName As String, value As Object) As TreeListNode
            Return TuttiINodi().FirstOrDefault(Function(n) Object.Equals(n.GetValue(fieldName), value))
        End Function

        Public Function FindNodeByID(id As Integer) As TreeListNode
            Return TuttiINodi().FirstOrDefault(Function(n) n.Id = id)
        End Function

        Public Property FocusedNode As TreeListNode
            Get
                Return TryCast(_Vista.SelectedNode?.Tag, TreeListNode)
            End Get
            Set(value As TreeListNode)
                _Vista.SelectedNode = value?.Voce
            End Set
        End Property

        Public ReadOnly Property FocusedColumn As TreeListColumn
            Get
                Return Columns.Cast(Of TreeListColumn).FirstOrDefault(Function(c) c.Visible)
            End Get
        End Property

        Private _NodoPrima As TreeListNode
        Private Sub VoceScelta(sender As Object, e As TreeViewEventArgs)
            Dim n = TryCast(e.Node.Tag, TreeListNode)
            If n Is _NodoPrima Then Return
            Dim prima = _NodoPrima
            _NodoPrima = n
            RaiseEvent FocusedNodeChanged(Me, New FocusedNodeChangedEventArgs(prima, n))
        End Sub

        Private Sub EtichettaCambiata(sender As Object, e As NodeLabelEditEventArgs)
            Dim n = TryCast(e.Node.Tag, TreeListNode)
            If e.Label Is Nothing OrElse n Is Nothing Then Return
            e.CancelEdit = True
            Dim c = FocusedColumn
            ' The edited label text always goes to the first visible column, because FocusedColumn
            ' never follows the user. In DevExpress the focused column is the cell actually being
            ' edited.
            n.SetValue(If(c, CObj(0)), e.Label)
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(n, c, e.Label))
        End Sub

        ''' <summary>Starts editing the focused node's value.</summary>
        Public Sub ShowEditor()
            If Modificabile() Then _Vista.SelectedNode?.BeginEdit()
        End Sub

        Public Sub CloseEditor()
            _Vista.SelectedNode?.EndEdit(False)
        End Sub

        Public Sub PostEditor()
            CloseEditor()
        End Sub

        Public Sub ExpandAll()
            _Vista.ExpandAll()
        End Sub

        Public Sub CollapseAll()
            _Vista.CollapseAll()
        End Sub

        Public Sub BeginUpdate()
            _Sospeso += 1 : _Vista.BeginUpdate()
        End Sub

        Public Sub EndUpdate()
            If _Sospeso > 0 Then _Sospeso -= 1 : _Vista.EndUpdate()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>A DataTable or DataView; its rows become nodes, nested by KeyFieldName and ParentFieldName.</summary>
        Public Property DataSource As Object
            Get
                Return _DataSource
            End Get
            Set(value As Object)
                _DataSource = value
                ' The source is read once here. Later changes to the rows of the DataTable or
                ' DataView appear only after RefreshDataSource. DevExpress follows the source's
                ' list change notifications.
                RefreshDataSource()
            End Set
        End Property

        Public Sub RefreshDataSource()
            ClearNodes()
            Dim t = If(TypeOf _DataSource Is DataView, CType(_DataSource, DataView).Table, TryCast(_DataSource, DataTable))
            ' Any source other than a DataTable or DataView gives an empty tree here. DevExpress
            ' also binds lists and other IList sources.
            If t Is Nothing Then Return
            Dim righe = If(TypeOf _DataSource Is DataView, CType(_DataSource, DataView), t.DefaultView).Cast(Of DataRowView).Select(Function(r) r.Row).ToList
            If Columns.Count = 0 Then
                For Each dc As DataColumn In t.Columns
                    If dc.ColumnName <> KeyFieldName AndAlso dc.ColumnName <> ParentFieldName Then Columns.Add(New TreeListColumn With {.FieldName = dc.ColumnName, .Caption = dc.ColumnName, .VisibleIndex = Columns.Count})
                Next
            End If
            Dim chiavi = If(t.Columns.Contains(KeyFieldName), New HashSet(Of Object)(righe.Select(Function(r) r(KeyFieldName))), New HashSet(Of Object))
            Dim figli = righe.ToLookup(Function(r) If(t.Columns.Contains(ParentFieldName), r(ParentFieldName), DBNull.Value))
            BeginUpdate()
            Try
                Dim aggiungi As Action(Of Object, TreeListNode) = Nothing
                aggiungi = Sub(chiave, padre)
                               For Each r In figli(chiave)
                                   Dim n = AppendNode(r, padre)
                                   If t.Columns.Contains(KeyFieldName) AndAlso Not Object.Equals(r(KeyFieldName), chiave) Then aggiungi(r(KeyFieldName), n)
                               Next
                           End Sub
                For Each radice In figli.Select(Function(g) g.Key).Where(Function(k) Not chiavi.Contains(k)).ToList
                    aggiungi(radice, Nothing)
                Next
            Finally
                EndUpdate()
            End Try
        End Sub

        Public Function GetDataRecordByNode(node As TreeListNode) As Object
            If node?.Record Is Nothing Then Return Nothing
            Dim dv = If(TypeOf _DataSource Is DataView, CType(_DataSource, DataView), node.Record.Table.DefaultView)
            Return dv.Cast(Of DataRowView).FirstOrDefault(Function(r) r.Row Is node.Record)
        End Function
    End Class

End Namespace
