' Stand-in for DevExpress (DevExpress.Utils): part of the DevExpress stand-in, written from the project's calls.
' Appearance, formats, image lists, tooltips and context buttons as plain classes that keep their values.
Imports System.ComponentModel

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum

    Public Enum HorzAlignment
        [Default] = 0
        Near = 1
        Center = 2
        Far = 3
    End Enum

    Public Enum VertAlignment
        [Default] = 0
        Top = 1
        Center = 2
        Bottom = 3
    End Enum

    Public Enum WordWrap
        [Default] = 0
        Wrap = 1
        NoWrap = 2
    End Enum

    Public Enum FormatType
        None = 0
        Numeric = 1
        DateTime = 2
        Custom = 3
    End Enum

    Public Enum ContextItemVisibility
        Auto = 0
        Visible = 1
        Hidden = 2
    End Enum

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseForeColor As Boolean
        Public Property UseFont As Boolean
        Public Property UseBorderColor As Boolean
        Public Property UseTextOptions As Boolean
    End Class

    Public Class TextOptions
        Public Property HAlignment As HorzAlignment
        Public Property VAlignment As VertAlignment
        Public Property WordWrap As WordWrap
    End Class

    ''' <summary>Colours and font of a part; Changed lets the owning control apply them.</summary>
    Public Class AppearanceObject
        Private _BackColor As Color = Color.Empty, _ForeColor As Color = Color.Empty, _Font As Font = Control.DefaultFont
        Friend Event Changed As EventHandler
        Public ReadOnly Property Options As New AppearanceOptions
        Public ReadOnly Property TextOptions As New TextOptions
        Public Property BorderColor As Color = Color.Empty
        ''' <summary>
        ''' Setting BackColor, ForeColor or Font leaves Options.UseBackColor, UseForeColor and
        ''' UseFont unchanged in this stub, while DevExpress turns the matching Use flag on. ApplyTo
        ''' looks only at the values themselves, never at these flags.
        ''' </summary>
        Public Property BackColor As Color
            Get
                Return _BackColor
            End Get
            Set(value As Color)
                _BackColor = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return _ForeColor
            End Get
            Set(value As Color)
                _ForeColor = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Font As Font
            Get
                Return _Font
            End Get
            Set(value As Font)
                _Font = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        ''' <summary>Copies the set colours and font onto a control.</summary>
        Friend Sub ApplyTo(c As Control)
            If Not _BackColor.IsEmpty Then c.BackColor = _BackColor
            If Not _ForeColor.IsEmpty Then c.ForeColor = _ForeColor
            If _Font IsNot Control.DefaultFont AndAlso _Font IsNot Nothing Then c.Font = _Font
        End Sub
        Friend Sub ApplyTo(c As ToolStripItem)
            If Not _BackColor.IsEmpty Then c.BackColor = _BackColor
            If Not _ForeColor.IsEmpty Then c.ForeColor = _ForeColor
            If _Font IsNot Control.DefaultFont AndAlso _Font IsNot Nothing Then c.Font = _Font
        End Sub
    End Class

    ''' <summary>The appearances of an element in its states.</summary>
    Public Class StateAppearances
        Public ReadOnly Property Normal As New AppearanceObject
        Public ReadOnly Property Hovered As New AppearanceObject
        Public ReadOnly Property Pressed As New AppearanceObject
        Public ReadOnly Property Disabled As New AppearanceObject
        Public Sub SetFont(f As Font)
            Normal.Font = f : Hovered.Font = f : Pressed.Font = f : Disabled.Font = f
        End Sub
    End Class

    Public Class FormatInfo
        Public Property FormatType As FormatType
        Public Property FormatString As String = ""
        Public Property Format As IFormatProvider
        ''' <summary>
        ''' FormatType is not checked here, so any non-empty FormatString is applied even when
        ''' FormatType is None. DevExpress applies the format string only for a FormatType other
        ''' than None.
        ''' </summary>
        Friend Function GetDisplayText(val As Object) As String
            If val Is Nothing OrElse IsDBNull(val) Then Return ""
            If FormatString <> "" AndAlso TypeOf val Is IFormattable Then
                Dim fs = FormatString
                If fs.Contains("{") Then Return String.Format(If(Format, Globalization.CultureInfo.CurrentCulture), fs, val)
                Return DirectCast(val, IFormattable).ToString(fs, If(Format, Globalization.CultureInfo.CurrentCulture))
            End If
            Return val.ToString()
        End Function
    End Class

    ''' <summary>Images with optional keys, in the order they were added.</summary>
    Public Class ImageCollection
        Inherits Component
        Implements ISupportInitialize
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public ReadOnly Property Images As New ImageCollectionImages
        ''' <summary>
        ''' Nothing is read from a streamer set here, so images a designer stored in it never reach
        ''' Images. DevExpress fills the collection from this stream.
        ''' </summary>
        Public Property ImageStream As ImageCollectionStreamer
        Public Sub AddImage(image As Image)
            Images.Add(image, "")
        End Sub
        Public Sub AddImage(image As Image, key As String)
            Images.Add(image, key)
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        Public Sub InsertGalleryImage(name As String, path As String, image As Image, index As Integer)
            Images.Pad(index) : Images.Insert(index, image, name)
        End Sub
    End Class

    Public Class ImageCollectionImages
        Implements IEnumerable
        Private ReadOnly _Images As New List(Of Image)
        Public ReadOnly Property Keys As New List(Of String)
        Public Sub Add(image As Image, key As String)
            _Images.Add(image) : Keys.Add(If(key, ""))
        End Sub
        Friend Sub Insert(index As Integer, image As Image, key As String)
            _Images.Insert(index, image) : Keys.Insert(index, If(key, ""))
        End Sub
        ''' <summary>Fills the list with blank images up to index, for keys set on images the designer stream would carry.</summary>
        Friend Sub Pad(index As Integer)
            While _Images.Count < index
                Add(New Bitmap(16, 16), "")
            End While
        End Sub
        Public Sub SetKeyName(index As Integer, key As String)
            Pad(index + 1) : Keys(index) = key
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _Images.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Image
            Get
                Return _Images(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(key As String) As Image
            Get
                Dim i = Keys.IndexOf(key)
                Return If(i < 0, Nothing, _Images(i))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Images.GetEnumerator()
        End Function
    End Class

    ''' <summary>Serialized image list of a designer; the stand-in carries no images in it.</summary>
    <Serializable>
    Public Class ImageCollectionStreamer
    End Class

    Public Class ToolTipItem
        Public Property Text As String = ""
    End Class

    Public Class ToolTipTitleItem
        Inherits ToolTipItem
    End Class

    Public Class SuperToolTip
        Public ReadOnly Property Items As New List(Of ToolTipItem)
        ''' <summary>The items' texts, one a line.</summary>
        Public Overrides Function ToString() As String
            Return String.Join(vbCrLf, Items.Select(Function(i) i.Text))
        End Function
    End Class

    ''' <summary>
    ''' In this stub the controller holds no settings and shows no tooltips, unlike the DevExpress
    ''' component.
    ''' </summary>
    Public Class ToolTipController
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
    End Class

    ''' <summary>A small button shown over a control; the control raises ContextButtonClick with it.</summary>
    Public Class ContextButton
        Private _Visibility As ContextItemVisibility
        Friend Event Changed As EventHandler
        Public Property Glyph As Image
        Public Property Id As Guid
        Public Property Name As String = ""
        Public Property Width As Integer
        Public Property Tag As Object
        Public Property Visibility As ContextItemVisibility
            Get
                Return _Visibility
            End Get
            Set(value As ContextItemVisibility)
                _Visibility = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    Public Class ContextItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of ContextButton)
        Friend Event CollectionChanged As EventHandler
        Protected Overrides Sub InsertItem(index As Integer, item As ContextButton)
            MyBase.InsertItem(index, item) : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class ContextButtonOptions
        Public Property ShowToolTips As Boolean = True
    End Class

    Public Class ContextItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As ContextButton, screenBounds As Rectangle)
            Me.Item = item : Me.ScreenBounds = screenBounds
        End Sub
        Public ReadOnly Property Item As ContextButton
        Public ReadOnly Property ScreenBounds As Rectangle
    End Class

    Public Delegate Sub ContextItemClickEventHandler(sender As Object, e As ContextItemClickEventArgs)

    ''' <summary>Creates a small button strip for context buttons over a control.</summary>
    Friend Class ContextButtonStrip
        Inherits FlowLayoutPanel
        Public Sub New()
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink : WrapContents = False
            BackColor = Color.Transparent : Margin = Padding.Empty : Padding = Padding.Empty
        End Sub
        ''' <summary>Shows one button per visible item; a click calls onClick with the item and its screen bounds.</summary>
        Public Sub Fill(items As IEnumerable(Of ContextButton), onClick As Action(Of ContextButton, Rectangle))
            Controls.Clear()
            For Each it In items
                If it.Visibility = ContextItemVisibility.Hidden Then Continue For
                Dim b As New Button With {.Image = it.Glyph, .Tag = it, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(1),
                    .Size = New Size(If(it.Width > 0, it.Width, 24), 24), .Text = If(it.Glyph Is Nothing, "…", "")}
                b.FlatAppearance.BorderSize = 0
                Dim item = it
                AddHandler b.Click, Sub(s, e) onClick(item, b.RectangleToScreen(b.ClientRectangle))
                Controls.Add(b)
            Next
        End Sub
    End Class

    Public Class DXColor
        Public Shared ReadOnly Property Black As Color = Color.Black
        Public Shared ReadOnly Property Blue As Color = Color.Blue
        Public Shared ReadOnly Property Brown As Color = Color.Brown
        Public Shared ReadOnly Property Gray As Color = Color.Gray
        Public Shared ReadOnly Property Green As Color = Color.Green
        Public Shared ReadOnly Property Red As Color = Color.Red
    End Class

    Public Class Guard
        Public Shared Sub ArgumentNotNull(value As Object, name As String)
            If value Is Nothing Then Throw New ArgumentNullException(name)
        End Sub
    End Class

    ''' <summary>A panel that pops up over its owner and hides again.</summary>
    Public Class FlyoutPanel
        Inherits Panel
        ''' <summary>
        ''' OwnerControl is only stored. ShowPopup below neither places the panel against it nor
        ''' animates, whereas DevExpress shows the flyout relative to its owner control.
        ''' </summary>
        Public Property OwnerControl As Control
        Public ReadOnly Property IsPopupOpen As Boolean
            Get
                Return Visible
            End Get
        End Property
        Public Sub ShowPopup()
            Visible = True : BringToFront()
        End Sub
        Public Sub HidePopup()
            Visible = False
        End Sub
    End Class

    Public Class FlyoutPanelControl
        Inherits Panel
    End Class

End Namespace

Namespace DevExpress.Utils.VisualEffects
    ''' <summary>Visual effects layer; it draws nothing here.</summary>
    Public Class AdornerUIManager
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
    End Class
End Namespace
