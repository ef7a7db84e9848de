' Stand-in for DevExpress (DevExpress.XtraBars): part of the DevExpress stand-in, written from the project's calls.
' Bar items raise ItemClick with themselves in the arguments. A BarManager shows its bars as tool strips in its
' dock controls; a PopupMenu shows its items as a context menu; clicking an entry raises the item's ItemClick.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always = 0
        Never = 1
        OnlyInCustomizing = 2
        OnlyInRuntime = 3
    End Enum

    Public Enum BarItemLinkAlignment
        [Default] = 0
        Left = 1
        Right = 2
    End Enum

    Public Enum BarItemPaintStyle
        Standard = 0
        Caption = 1
        CaptionInMenu = 2
        CaptionGlyph = 3
    End Enum

    Public Enum BarLinkUserDefines
        None = 0
        Caption = 1
        Glyph = 2
        PaintStyle = 4
        Width = 8
    End Enum

    Public Enum BarDockStyle
        None = 0
        Left = 1
        Top = 2
        Right = 3
        Bottom = 4
        Standalone = 5
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As BarItem, link As Object)
            Me.Item = item : Me.Link = link
        End Sub
        Public ReadOnly Property Item As BarItem
        Public ReadOnly Property Link As Object
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    ''' <summary>A command of bars and menus; its ItemClick carries it in e.Item.</summary>
    Public Class BarItem
        Inherits Component
        Private _Caption As String = "", _Glyph As Image, _Visibility As BarItemVisibility, _Enabled As Boolean = True
        Friend Manager As BarManager
        Public Event ItemClick As ItemClickEventHandler
        ''' <summary>Raised when what the item shows changes.</summary>
        Friend Event Changed As EventHandler
        Public Property Tag As Object
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Alignment As BarItemLinkAlignment
        Public Property SuperTip As SuperToolTip
        Public ReadOnly Property ItemAppearance As New StateAppearances
        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Glyph As Image
            Get
                Return _Glyph
            End Get
            Set(value As Image)
                _Glyph = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Visibility As BarItemVisibility
            Get
                Return _Visibility
            End Get
            Set(value As BarItemVisibility)
                _Visibility = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Friend Sub PerformClick()
            ' The arguments carry no link here, since Link is Nothing, unlike DevExpress, where
            ' e.Link is the link that was clicked. The sender is the manager when the item has
            ' one, else the item itself.
            RaiseEvent ItemClick(If(CObj(Manager), Me), New ItemClickEventArgs(Me, Nothing))
        End Sub
        Friend ReadOnly Property IsShown As Boolean
            Get
                Return _Visibility <> BarItemVisibility.Never AndAlso _Visibility <> BarItemVisibility.OnlyInCustomizing
            End Get
        End Property
        ''' <summary>An entry for a tool strip or menu; on a bar (live) it follows later changes of the item.</summary>
        Friend Overridable Function CreateStripItem(inMenu As Boolean, live As Boolean) As ToolStripItem
            Dim ti As ToolStripItem = If(inMenu, CType(New ToolStripMenuItem, ToolStripItem), New ToolStripButton With {.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText})
            Dim show = Sub()
                           ti.Text = _Caption : ti.Image = _Glyph : ti.Visible = IsShown : ti.Enabled = _Enabled
                           ti.Alignment = If(Alignment = BarItemLinkAlignment.Right, ToolStripItemAlignment.Right, ToolStripItemAlignment.Left)
                           If ItemAppearance.Normal.Font IsNot Control.DefaultFont Then ti.Font = ItemAppearance.Normal.Font
                       End Sub
            show()
            If live Then AddHandler Changed, Sub() show()
            AddHandler ti.Click, Sub() PerformClick()
            Return ti
        End Function
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    ''' <summary>A caption line of a menu; it is not clicked.</summary>
    Public Class BarStaticItem
        Inherits BarItem
        Public ReadOnly Property ItemInMenuAppearance As New StateAppearances
        Friend Overrides Function CreateStripItem(inMenu As Boolean, live As Boolean) As ToolStripItem
            Dim l As New ToolStripLabel(Caption, Glyph) With {.Font = ItemAppearance.Normal.Font, .Visible = IsShown}
            If Not ItemInMenuAppearance.Normal.BackColor.IsEmpty Then l.BackColor = ItemInMenuAppearance.Normal.BackColor
            Return l
        End Function
    End Class

    ''' <summary>An item that opens a submenu of its links.</summary>
    Public Class BarSubItem
        Inherits BarItem
        Public ReadOnly Property LinksPersistInfo As New LinkPersistInfoCollection
        Friend Overrides Function CreateStripItem(inMenu As Boolean, live As Boolean) As ToolStripItem
            Dim ti As ToolStripDropDownItem = If(inMenu, CType(New ToolStripMenuItem(Caption, Glyph), ToolStripDropDownItem), New ToolStripDropDownButton(Caption, Glyph))
            ti.Visible = IsShown
            If live Then AddHandler Changed, Sub()
                                                 ti.Text = Caption : ti.Image = Glyph : ti.Visible = IsShown
                                             End Sub
            ti.DropDownItems.Add(New ToolStripSeparator)
            AddHandler ti.DropDownOpening, Sub()
                                               ti.DropDownItems.Clear()
                                               For Each l In LinksPersistInfo
                                                   If l.Item IsNot Nothing Then ti.DropDownItems.Add(l.Item.CreateStripItem(True, False))
                                               Next
                                           End Sub
            Return ti
        End Function
    End Class

    Public Class LinkPersistInfo
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
        ''' <summary>
        ''' userDefines and paintStyle are ignored in this stub.
        ''' </summary>
        Public Sub New(userDefines As BarLinkUserDefines, item As BarItem, paintStyle As BarItemPaintStyle)
            Me.Item = item
        End Sub
        ''' <summary>
        ''' Only item and beginGroup are kept. The caption, glyph, width, visibility and paint style
        ''' given here never reach the shown entry, unlike DevExpress, where the values flagged in
        ''' userDefines override the item's own.
        ''' </summary>
        Public Sub New(userDefines As BarLinkUserDefines, item As BarItem, caption As String, beginGroup As Boolean, mostRecentlyUsed As Boolean, visible As Boolean, width As Integer, glyph As Image, paintStyle As BarItemPaintStyle)
            Me.Item = item : Me.BeginGroup = beginGroup
        End Sub
        Public ReadOnly Property Item As BarItem
        Friend ReadOnly Property BeginGroup As Boolean
    End Class

    Public Class LinkPersistInfoCollection
        Inherits Collection(Of LinkPersistInfo)
        Public Sub AddRange(links As LinkPersistInfo())
            For Each l In links
                Add(l)
            Next
        End Sub
    End Class

    Public Class BarOptions
        Public Property AllowQuickCustomization As Boolean = True
        Public Property DisableClose As Boolean
        Public Property DisableCustomization As Boolean
        Public Property DrawDragBorder As Boolean = True
        Public Property MultiLine As Boolean
        Public Property UseWholeRow As Boolean
    End Class

    ''' <summary>A toolbar: its links become a tool strip in the manager's dock control of its side.</summary>
    Public Class Bar
        Public ReadOnly Property BarAppearance As New StateAppearances
        Public ReadOnly Property LinksPersistInfo As New LinkPersistInfoCollection
        Public ReadOnly Property OptionsBar As New BarOptions
        Public Property BarName As String = ""
        Public Property Text As String = ""
        Public Property DockCol As Integer
        Public Property DockRow As Integer
        Public Property DockStyle As BarDockStyle = BarDockStyle.Top
        Friend Function CreateStrip() As ToolStrip
            Dim ts As New ToolStrip With {.Dock = Windows.Forms.DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .ImageScalingSize = New Size(24, 24)}
            If BarAppearance.Normal.Font IsNot Control.DefaultFont Then ts.Font = BarAppearance.Normal.Font
            For Each l In LinksPersistInfo
                If l.Item Is Nothing Then Continue For
                If l.BeginGroup Then ts.Items.Add(New ToolStripSeparator)
                ts.Items.Add(l.Item.CreateStripItem(False, True))
            Next
            Return ts
        End Function
    End Class

    Public Class Bars
        Inherits Collection(Of Bar)
        Public Sub AddRange(bars As Bar())
            For Each b In bars
                Add(b)
            Next
        End Sub
    End Class

    Public Class BarDockControl
        Inherits Panel
    End Class

    Public Class BarPropertiesBar
        Public Property AllowLinkLighting As Boolean = True
        Public Property DefaultGlyphSize As Size
        Public Property DefaultLargeGlyphSize As Size
    End Class

    Public Class BarAndDockingController
        Inherits Component
        Implements ISupportInitialize
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        Public ReadOnly Property PropertiesBar As New BarPropertiesBar
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>The items of a manager: CreateButton/CreateMenu make and keep new ones.</summary>
    Public Class BarManagerItems
        Inherits Collection(Of BarItem)
        Private ReadOnly Owner As BarManager
        Friend Sub New(owner As BarManager)
            Me.Owner = owner
        End Sub
        Public Sub AddRange(items As BarItem())
            For Each i In items
                Add(i)
            Next
        End Sub
        Public Function CreateButton(caption As String) As BarButtonItem
            Dim b As New BarButtonItem With {.Caption = caption}
            Add(b) : Return b
        End Function
        Public Function CreateMenu(caption As String, items As BarItem()) As BarSubItem
            Dim m As New BarSubItem With {.Caption = caption}
            For Each i In items
                m.LinksPersistInfo.Add(New LinkPersistInfo(i))
            Next
            Add(m) : Return m
        End Function
        Protected Overrides Sub InsertItem(index As Integer, item As BarItem)
            item.Manager = Owner : MyBase.InsertItem(index, item)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Manager = Nothing : MyBase.RemoveItem(index)
        End Sub
    End Class

    Public Class BarManager
        Inherits Component
        Implements ISupportInitialize
        Public Sub New()
            Items = New BarManagerItems(Me)
        End Sub
        Public Sub New(container As IContainer)
            Me.New()
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public ReadOnly Property Items As BarManagerItems
        Public ReadOnly Property Bars As New Bars
        Public ReadOnly Property DockControls As New List(Of BarDockControl)
        Public Property Controller As BarAndDockingController
        Public Property Form As Control
        Public Property MainMenu As Bar
        Public Property MaxItemId As Integer
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        ''' <summary>Shows each bar as a tool strip in the dock control of its side (or on the form).</summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            For Each b In Bars
                Dim side = {DockStyle.None, DockStyle.Left, DockStyle.Top, DockStyle.Right, DockStyle.Bottom, DockStyle.None}(b.DockStyle)
                Dim host As Control = DockControls.FirstOrDefault(Function(d) d.Dock = side)
                Dim ts = b.CreateStrip()
                If host Is Nothing Then
                    If Form Is Nothing Then Continue For
                    ts.Dock = DockStyle.Top : Form.Controls.Add(ts)
                Else
                    host.Controls.Add(ts)
                    If host.Height < ts.PreferredSize.Height AndAlso (side = DockStyle.Top OrElse side = DockStyle.Bottom) Then host.Height = ts.PreferredSize.Height
                End If
            Next
        End Sub
    End Class

    ''' <summary>A context menu of bar items. Items removed from the manager leave the menu.</summary>
    Public Class PopupMenuBase
        Inherits Component
        Private ReadOnly Links As New List(Of BarItem)
        Private Shown As ContextMenuStrip
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public Property Manager As BarManager
        Public Sub AddItems(items As BarItem())
            For Each i In items
                AddItem(i)
            Next
        End Sub
        Private Sub AddItem(item As BarItem)
            If Manager IsNot Nothing AndAlso item.Manager Is Nothing Then Manager.Items.Add(item)
            Links.Add(item)
        End Sub
        Public Sub ShowPopup(screenPoint As Point)
            If Manager IsNot Nothing Then Links.RemoveAll(Function(i) i.Manager IsNot Manager)
            If Links.Count = 0 Then Return
            Dim menu As New ContextMenuStrip
            For Each i In Links
                menu.Items.Add(i.CreateStripItem(True, False))
            Next
            AddHandler menu.Closed, Sub()
                                        ' disposed once the click that closed it has been handled
                                        Dim later As EventHandler = Nothing
                                        later = Sub()
                                                    RemoveHandler Application.Idle, later
                                                    menu.Dispose()
                                                End Sub
                                        AddHandler Application.Idle, later
                                    End Sub
            If Shown IsNot Nothing AndAlso Not Shown.IsDisposed Then Shown.Close()
            Shown = menu : menu.Show(screenPoint)
        End Sub
    End Class

    Public Class PopupMenu
        Inherits PopupMenuBase
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

End Namespace
