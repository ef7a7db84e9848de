' Stand-in for DevExpress (DevExpress.XtraBars.Navigation): part of the DevExpress stand-in, written from the
' project's calls. TileNavPane is a tool strip of NavButtons (a click raises the button's ElementClick);
' AccordionControl is a scrolling list of elements and groups (a click raises the element's Click, a context
' button the control's ContextButtonClick).
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraBars.Navigation

    ''' <summary>
    ''' Imitates the navigation controls with WinForms. NavButtons wrap ToolStripButtons, and
    ''' NavButtonCollection keeps them in step with the pane's Items. Accordion elements rebuild the
    ''' AccordionControl's child row panels whenever their text, image, style, visibility, context
    ''' buttons or collections change; once the handle exists, the rebuild is deferred through
    ''' BeginInvoke.
    ''' </summary>
    Public Enum NavButtonAlignment
        [Default] = 0
        Left = 1
        Right = 2
    End Enum

    Public Enum TileBarItemSize
        [Default] = 0
        Small = 1
        Medium = 2
        Wide = 3
        Large = 4
    End Enum

    Public Enum ElementStyle
        Group = 0
        Item = 1
    End Enum

    Public Enum ImageLayoutMode
        [Default] = 0
        OriginalSize = 1
        Stretch = 2
        Squeeze = 3
    End Enum

    Public Enum ShowFilterControl
        Auto = 0
        Always = 1
        Never = 2
    End Enum

    Public Class NavElementEventArgs
        Inherits EventArgs
        Public Sub New(element As Object)
            Me.Element = element
        End Sub
        Public ReadOnly Property Element As Object
    End Class

    Public Delegate Sub NavElementClickEventHandler(sender As Object, e As NavElementEventArgs)

    ''' <summary>A button of a TileNavPane.</summary>
    Public Class NavButton
        Inherits Component
        Private _Caption As String = "", _Glyph As Image, _Visible As Boolean = True, _Enabled As Boolean = True, _SuperTip As SuperToolTip
        Friend ReadOnly Item As New ToolStripButton With {.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText}
        Public Event ElementClick As NavElementClickEventHandler
        Public Sub New()
            AddHandler Item.Click, Sub() RaiseEvent ElementClick(Me, New NavElementEventArgs(Me))
            AddHandler Appearance.Changed, Sub() Appearance.ApplyTo(Item)
        End Sub
        Public Property Tag As Object
        Public Property Name As String = ""
        Public ReadOnly Property Appearance As New AppearanceObject
        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = value : Item.Text = value
            End Set
        End Property
        Public Property Glyph As Image
            Get
                Return _Glyph
            End Get
            Set(value As Image)
                _Glyph = value : Item.Image = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(value As Boolean)
                _Visible = value : Item.Visible = value
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value : Item.Enabled = value
            End Set
        End Property
        Public Property Alignment As NavButtonAlignment
            Get
                Return If(Item.Alignment = ToolStripItemAlignment.Right, NavButtonAlignment.Right, NavButtonAlignment.Left)
            End Get
            Set(value As NavButtonAlignment)
                Item.Alignment = If(value = NavButtonAlignment.Right, ToolStripItemAlignment.Right, ToolStripItemAlignment.Left)
            End Set
        End Property
        ''' <summary>
        ''' Only the SuperToolTip's ToString reaches a plain ToolStrip tooltip in this stub, whereas
        ''' DevExpress shows the super tip itself with its own layout.
        ''' </summary>
        Public Property SuperTip As SuperToolTip
            Get
                Return _SuperTip
            End Get
            Set(value As SuperToolTip)
                _SuperTip = value : Item.ToolTipText = If(value Is Nothing, "", value.ToString())
            End Set
        End Property
    End Class

    Public Class NavButtonCollection
        Inherits Collection(Of NavButton)
        Private ReadOnly Owner As TileNavPane
        Friend Sub New(owner As TileNavPane)
            Me.Owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As NavButton)
            MyBase.InsertItem(index, item) : Owner.Items.Insert(index, item.Item)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Owner.Items.Remove(Me(index).Item) : MyBase.RemoveItem(index)
        End Sub
        Protected Overrides Sub ClearItems()
            For Each b In Me
                Owner.Items.Remove(b.Item)
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    Public Class NavButtonInfo
        Friend Sub New(button As NavButton, bounds As Rectangle)
            Me.Button = button : Me.Bounds = bounds
        End Sub
        Public ReadOnly Property Button As NavButton
        Public ReadOnly Property Bounds As Rectangle
    End Class

    Public Class TileNavPaneHitInfo
        Public Property ButtonInfo As NavButtonInfo
        Public ReadOnly Property InButton As Boolean
            Get
                Return ButtonInfo IsNot Nothing
            End Get
        End Property
    End Class

    Public Class TileNavPaneViewInfo
        Private ReadOnly Owner As TileNavPane
        Friend Sub New(owner As TileNavPane)
            Me.Owner = owner
        End Sub
        ''' <summary>The button under a point of the pane, with its bounds in the pane.</summary>
        Public Function CalcHitInfo(pt As Point) As TileNavPaneHitInfo
            Dim hi As New TileNavPaneHitInfo
            For Each b In Owner.Buttons
                If b.Item.Visible AndAlso b.Item.Bounds.Contains(pt) Then hi.ButtonInfo = New NavButtonInfo(b, b.Item.Bounds)
            Next
            Return hi
        End Function
    End Class

    Public Class TileNavDropDownOptions
        Public Property BackColor As Color
        Public Property BeakColor As Color
    End Class

    Public Class TileNavCategoryTile
        Public ReadOnly Property DropDownOptions As New TileNavDropDownOptions
        Public Property ItemSize As TileBarItemSize
    End Class

    Public Class TileNavCategory
        Public Property Name As String = ""
        Public Property OwnerCollection As Object
        Public ReadOnly Property OptionsDropDown As New TileNavDropDownOptions
        Public ReadOnly Property Tile As New TileNavCategoryTile
    End Class

    ''' <summary>A bar of NavButtons.</summary>
    Public Class TileNavPane
        Inherits ToolStrip
        ''' <summary>
        ''' Built on a WinForms ToolStrip, so it has ToolStrip's Items, layout and renderer, whereas
        ''' DevExpress's TileNavPane draws its own buttons and category tile drop-downs, none of
        ''' which appear here.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Buttons = New NavButtonCollection(Me)
            ViewInfo = New TileNavPaneViewInfo(Me)
            GripStyle = ToolStripGripStyle.Hidden : Dock = DockStyle.None : ImageScalingSize = New Size(24, 24) : Renderer = New Painter
            ' set through ToolStrip's own properties: Mono's ToolStrip keeps its colours apart from Control's
            AddHandler Appearance.Changed, Sub()
                                               If Not Appearance.BackColor.IsEmpty Then BackColor = Appearance.BackColor
                                               If Not Appearance.ForeColor.IsEmpty Then ForeColor = Appearance.ForeColor
                                               If Appearance.Font IsNot Control.DefaultFont Then Font = Appearance.Font
                                           End Sub
        End Sub
        Public ReadOnly Property Buttons As NavButtonCollection
        Public ReadOnly Property ViewInfo As TileNavPaneViewInfo
        Public ReadOnly Property Appearance As New AppearanceObject
        ''' <summary>
        ''' DefaultCategory, the two drop-down option sets and ButtonPadding are only stored and
        ''' never read in this stub, while DevExpress uses them for the category tile drop-downs and
        ''' the spacing of buttons.
        ''' </summary>
        Public ReadOnly Property DefaultCategory As New TileNavCategory
        Public ReadOnly Property OptionsPrimaryDropDown As New TileNavDropDownOptions
        Public ReadOnly Property OptionsSecondaryDropDown As New TileNavDropDownOptions
        Public Property ButtonPadding As Padding
        ''' <summary>Paints the pane in its BackColor (the status colours of the caller).</summary>
        Private Class Painter
            Inherits ToolStripProfessionalRenderer
            Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
                Using b As New SolidBrush(e.ToolStrip.BackColor)
                    e.Graphics.FillRectangle(b, e.AffectedBounds)
                End Using
            End Sub
            Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
            End Sub
        End Class
        Public Sub BeginUpdate()
            SuspendLayout()
        End Sub
        Public Sub EndUpdate()
            ResumeLayout()
        End Sub
    End Class

    ' ---------------------------------------------------------------- accordion

    Public Class AccordionContextButton
        Inherits ContextButton
    End Class

    Public Class AccordionElementCollection
        Inherits Collection(Of AccordionControlElement)
        Friend Control As AccordionControl
        Friend Parent As AccordionControlElement
        Friend Function Owner() As AccordionControl
            Return If(Control, If(Parent Is Nothing, Nothing, Parent.Control))
        End Function
        Public Overloads Function Add() As AccordionControlElement
            Dim el As New AccordionControlElement
            Add(el) : Return el
        End Function
        Protected Overrides Sub InsertItem(index As Integer, item As AccordionControlElement)
            item.OwnerCollection = Me : MyBase.InsertItem(index, item) : Changed()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).OwnerCollection = Nothing : MyBase.RemoveItem(index) : Changed()
        End Sub
        Protected Overrides Sub ClearItems()
            For Each el In Me
                el.OwnerCollection = Nothing
            Next
            MyBase.ClearItems() : Changed()
        End Sub
        Friend Sub Changed()
            Dim c = Owner()
            If c IsNot Nothing Then c.Rebuild()
        End Sub
    End Class

    ''' <summary>An entry (Style Item) or a group of entries (Style Group) of an AccordionControl.</summary>
    Public Class AccordionControlElement
        Inherits Component
        Private _Text As String = "", _Image As Image, _Expanded As Boolean, _Style As ElementStyle = ElementStyle.Group, _Visible As Boolean = True
        Friend OwnerCollection As AccordionElementCollection
        Public Event Click As EventHandler
        Public Sub New()
            Elements = New AccordionElementCollection With {.Parent = Me}
            AddHandler ContextButtons.CollectionChanged, Sub() Changed()
        End Sub
        Public ReadOnly Property Elements As AccordionElementCollection
        Public ReadOnly Property ContextButtons As New ContextItemCollection
        Public ReadOnly Property Appearance As New StateAppearances
        Public Property Tag As Object
        Public Property Height As Integer
        ''' <summary>
        ''' Stored but never read in this stub, where a row always centres the image at its own size
        ''' in a PictureBox, while DevExpress sizes the element's image by this mode.
        ''' </summary>
        Public Property ImageLayoutMode As ImageLayoutMode
        Friend ReadOnly Property Control As AccordionControl
            Get
                Return If(OwnerCollection Is Nothing, Nothing, OwnerCollection.Owner())
            End Get
        End Property
        Private Sub Changed()
            If OwnerCollection IsNot Nothing Then OwnerCollection.Changed()
        End Sub
        Public Property Text As String
            Get
                Return _Text
            End Get
            Set(value As String)
                _Text = value : Changed()
            End Set
        End Property
        Public Property Image As Image
            Get
                Return _Image
            End Get
            Set(value As Image)
                _Image = value : Changed()
            End Set
        End Property
        Public Property Expanded As Boolean
            Get
                Return _Expanded
            End Get
            Set(value As Boolean)
                _Expanded = value : Changed()
            End Set
        End Property
        Public Property Style As ElementStyle
            Get
                Return _Style
            End Get
            Set(value As ElementStyle)
                _Style = value : Changed()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(value As Boolean)
                _Visible = value : Changed()
            End Set
        End Property
        Friend Sub RaiseClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class AccordionElementInfo
        Friend Sub New(element As AccordionControlElement)
            Me.Element = element
        End Sub
        Public ReadOnly Property Element As AccordionControlElement
    End Class

    Public Class AccordionControlHitInfo
        Public Property ItemInfo As AccordionElementInfo
        Public ReadOnly Property IsInElement As Boolean
            Get
                Return ItemInfo IsNot Nothing
            End Get
        End Property
    End Class

    Public Class AccordionControlAppearances
        Public ReadOnly Property AccordionControl As New AppearanceObject
    End Class

    ''' <summary>A scrolling list of the elements: a group row toggles its entries, an entry row raises its Click.</summary>
    Public Class AccordionControl
        Inherits Panel
        Implements ISupportInitialize
        Private UpdateCount As Integer, _Selected As AccordionControlElement, Pending As Boolean
        Public Event ContextButtonClick As ContextItemClickEventHandler
        Public Sub New()
            Elements = New AccordionElementCollection With {.Control = Me}
            AutoScroll = True : BackColor = SystemColors.Window
            AddHandler Appearance.AccordionControl.Changed, Sub() Appearance.AccordionControl.ApplyTo(Me)
        End Sub
        Public ReadOnly Property Elements As AccordionElementCollection
        Public ReadOnly Property Appearance As New AccordionControlAppearances
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        ''' <summary>
        ''' Stored but never read in this stub, so no search box ever appears, whereas DevExpress
        ''' shows the accordion's filter box when this is Always.
        ''' </summary>
        Public Property ShowFilterControl As ShowFilterControl
        Public Property SelectedElement As AccordionControlElement
            Get
                Return _Selected
            End Get
            Set(value As AccordionControlElement)
                _Selected = value : Rebuild()
            End Set
        End Property
        Public Function AddGroup() As AccordionControlElement
            Dim g As New AccordionControlElement With {.Style = ElementStyle.Group}
            Elements.Add(g) : Return g
        End Function
        Public Sub BeginUpdate() Implements ISupportInitialize.BeginInit
            UpdateCount += 1
        End Sub
        Public Sub EndUpdate() Implements ISupportInitialize.EndInit
            UpdateCount = Math.Max(0, UpdateCount - 1) : Rebuild()
        End Sub
        Public Function CalcHitInfo(pt As Point) As AccordionControlHitInfo
            Dim hi As New AccordionControlHitInfo
            For Each r As Control In Controls
                If r.Bounds.Contains(pt) Then hi.ItemInfo = New AccordionElementInfo(DirectCast(r.Tag, AccordionControlElement))
            Next
            Return hi
        End Function
        ''' <summary>Lays out one row per shown element (entries of expanded groups indented), once the current
        ''' event is over (a row may be the one being clicked).</summary>
        Friend Sub Rebuild()
            If UpdateCount > 0 OrElse Pending Then Return
            If Not IsHandleCreated Then DoRebuild() : Return
            Pending = True
            BeginInvoke(New MethodInvoker(AddressOf DoRebuild))
        End Sub
        Private Sub DoRebuild()
            Pending = False
            If IsDisposed Then Return
            SuspendLayout()
            Dim old = Controls.Cast(Of Control).ToList()
            Controls.Clear()
            For Each c In old
                c.Dispose()
            Next
            Dim y = AutoScrollPosition.Y
            AddRows(Elements, 0, y)
            ResumeLayout()
        End Sub
        Private Sub AddRows(els As AccordionElementCollection, level As Integer, ByRef y As Integer)
            For Each el In els
                If Not el.Visible Then Continue For
                Dim row = MakeRow(el, level)
                row.SetBounds(0, y, ClientSize.Width, row.Height)
                Controls.Add(row) : y += row.Height
                If el.Style = ElementStyle.Group AndAlso el.Expanded Then AddRows(el.Elements, level + 1, y)
            Next
        End Sub
        Private Function MakeRow(el As AccordionControlElement, level As Integer) As Control
            Dim look = If(el Is _Selected AndAlso el.Style = ElementStyle.Item, el.Appearance.Pressed, el.Appearance.Normal)
            Dim row As New Panel With {.Tag = el, .Height = If(el.Height > 0, el.Height, 32), .Padding = New Padding(4 + 16 * level, 0, 0, 0),
                .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
            If Not look.BackColor.IsEmpty Then
                row.BackColor = look.BackColor
            ElseIf el Is _Selected Then
                row.BackColor = SystemColors.Highlight
            End If
            Dim lbl As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True,
                .Text = If(el.Style = ElementStyle.Group, If(el.Expanded, "▾ ", "▸ "), "") & el.Text}
            If Not look.ForeColor.IsEmpty Then lbl.ForeColor = look.ForeColor
            If look.Font IsNot Control.DefaultFont Then lbl.Font = look.Font
            AddHandler lbl.Click, Sub() ElementClicked(el)
            row.Controls.Add(lbl)
            If el.Image IsNot Nothing Then
                Dim pic As New PictureBox With {.Dock = DockStyle.Left, .Image = el.Image, .Width = el.Image.Width + 8, .SizeMode = PictureBoxSizeMode.CenterImage}
                AddHandler pic.Click, Sub() ElementClicked(el)
                row.Controls.Add(pic)
            End If
            If el.ContextButtons.Count > 0 Then
                Dim strip As New ContextButtonStrip With {.Dock = DockStyle.Right}
                strip.Fill(el.ContextButtons, Sub(item, bounds) RaiseEvent ContextButtonClick(Me, New ContextItemClickEventArgs(item, bounds)))
                row.Controls.Add(strip)
            End If
            Return row
        End Function
        Private Sub ElementClicked(el As AccordionControlElement)
            If el.Style = ElementStyle.Group Then
                el.Expanded = Not el.Expanded
            Else
                SelectedElement = el
            End If
            el.RaiseClick()
        End Sub
        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            For Each r As Control In Controls
                r.Width = ClientSize.Width
            Next
        End Sub
    End Class

End Namespace
