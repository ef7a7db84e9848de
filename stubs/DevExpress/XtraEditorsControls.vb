' Stand-in for DevExpress (DevExpress.XtraEditors.Controls, .Mask): part of the DevExpress stand-in, written from
' the project's calls. Editor buttons, items, event arguments and the enums the editors take.
Imports System.Collections.ObjectModel

Namespace DevExpress.XtraEditors.Controls

    ''' <summary>
    ''' These are the editor buttons, item types, event arguments and enums that the editors take.
    ''' An EditorButton reports a change of Kind, Visible or Image to its owning
    ''' EditorButtonCollection, which raises CollectionChanged so that a button editor can rebuild
    ''' its strip. The collection sets and clears each button's Owner as the button is added or
    ''' removed, and Index is derived from that owner.
    ''' </summary>
    Public Enum ButtonPredefines
        Ellipsis = 0
        Combo = 1
        Glyph = 2
        Plus = 3
        Minus = 4
        Delete = 5
        Clear = 6
        OK = 7
        Close = 8
        SpinLeft = 9
        SpinRight = 10
        SpinUp = 11
        SpinDown = 12
        DropDown = 13
        Search = 14
    End Enum

    Public Enum BorderStyles
        [Default] = 0
        NoBorder = 1
        Simple = 2
        Flat = 3
        HotFlat = 4
        UltraFlat = 5
        Style3D = 6
        Office2003 = 7
    End Enum

    Public Enum TextEditStyles
        Standard = 0
        DisableTextEditor = 1
        HideTextEditor = 2
    End Enum

    Public Enum PictureSizeMode
        Clip = 0
        Stretch = 1
        Zoom = 2
        StretchHorizontal = 3
        StretchVertical = 4
        Squeeze = 5
    End Enum

    Public Enum PictureStoreMode
        [Default] = 0
        Image = 1
        ByteArray = 2
    End Enum

    Public Enum StyleIndeterminate
        Checked = 0
        Unchecked = 1
        Grayed = 2
        Inactive = 3
    End Enum

    Public Enum CameraMenuItemVisibility
        Auto = 0
        Always = 1
        Never = 2
    End Enum

    Public Enum FilterButtonShowMode
        [Default] = 0
        SmartTag = 1
        Button = 2
    End Enum

    ''' <summary>A button of a button editor; the editor raises ButtonClick/ButtonPressed with it.</summary>
    Public Class EditorButton
        Private _Kind As ButtonPredefines = ButtonPredefines.Ellipsis, _Visible As Boolean = True, _Image As Image
        Friend Owner As EditorButtonCollection
        Public Sub New()
        End Sub
        Public Sub New(kind As ButtonPredefines)
            _Kind = kind
        End Sub
        Public Property Tag As Object
        Public ReadOnly Property Index As Integer
            Get
                Return If(Owner Is Nothing, -1, Owner.IndexOf(Me))
            End Get
        End Property
        Public Property Kind As ButtonPredefines
            Get
                Return _Kind
            End Get
            Set(value As ButtonPredefines)
                _Kind = value : OnChanged()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(value As Boolean)
                _Visible = value : OnChanged()
            End Set
        End Property
        Public Property Image As Image
            Get
                Return _Image
            End Get
            Set(value As Image)
                _Image = value : OnChanged()
            End Set
        End Property
        Private Sub OnChanged()
            If Owner IsNot Nothing Then Owner.OnChanged()
        End Sub
        ''' <summary>The text shown on the button when it has no image.</summary>
        Friend Function DisplayText() As String
            Select Case _Kind
                Case ButtonPredefines.Combo, ButtonPredefines.DropDown : Return "▼"
                Case ButtonPredefines.Plus : Return "+"
                Case ButtonPredefines.Minus : Return "-"
                Case ButtonPredefines.Delete, ButtonPredefines.Clear, ButtonPredefines.Close : Return "×"
                Case ButtonPredefines.OK : Return "OK"
                Case ButtonPredefines.SpinLeft : Return "<"
                Case ButtonPredefines.SpinRight : Return ">"
                Case ButtonPredefines.SpinUp : Return "+"
                Case ButtonPredefines.SpinDown : Return "-"
                Case ButtonPredefines.Search : Return "?"
                Case ButtonPredefines.Glyph : Return ""
                Case Else : Return "…"
            End Select
        End Function
    End Class

    Public Class EditorButtonCollection
        Inherits Collection(Of EditorButton)
        Friend Event CollectionChanged As EventHandler
        Friend Sub OnChanged()
            RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Public Sub AddRange(buttons As EditorButton())
            For Each b In buttons
                Add(b)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As EditorButton)
            item.Owner = Me : MyBase.InsertItem(index, item) : OnChanged()
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As EditorButton)
            item.Owner = Me : MyBase.SetItem(index, item) : OnChanged()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Owner = Nothing : MyBase.RemoveItem(index) : OnChanged()
        End Sub
        Protected Overrides Sub ClearItems()
            For Each b In Me
                b.Owner = Nothing
            Next
            MyBase.ClearItems() : OnChanged()
        End Sub
    End Class

    Public Class ButtonPressedEventArgs
        Inherits EventArgs
        Public Sub New(button As EditorButton)
            Me.Button = button
        End Sub
        Public ReadOnly Property Button As EditorButton
    End Class

    Public Delegate Sub ButtonPressedEventHandler(sender As Object, e As ButtonPressedEventArgs)

    Public Class ChangingEventArgs
        Inherits System.ComponentModel.CancelEventArgs
        Public Sub New(newValue As Object)
            Me.NewValue = newValue
        End Sub
        Public Property NewValue As Object
    End Class

    Public Delegate Sub ChangingEventHandler(sender As Object, e As ChangingEventArgs)

    ''' <summary>An item of an image combo: its Description is shown and its Value is the edit value.</summary>
    Public Class ImageComboBoxItem
        Public Property Description As String = ""
        Public Property Value As Object
        Public Property ImageIndex As Integer = -1
        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    Public Class ImageComboBoxItemCollection
        Inherits Collection(Of ImageComboBoxItem)
        ''' <summary>The first item whose Value equals value, or Nothing.</summary>
        Friend Function GetItem(value As Object) As ImageComboBoxItem
            Return Me.FirstOrDefault(Function(i) Object.Equals(i.Value, value) OrElse (i.Value IsNot Nothing AndAlso value IsNot Nothing AndAlso i.Value.ToString() = value.ToString()))
        End Function
    End Class

    Public Class ComboBoxItemCollection
        Inherits Collection(Of Object)
    End Class

    ''' <summary>An item of a checked list (checked combo).</summary>
    Public Class CheckedListBoxItem
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Property Value As Object
        ''' <summary>
        ''' This property is Friend here, so project code cannot read or set it, whereas DevExpress
        ''' exposes CheckedListBoxItem.CheckState publicly.
        ''' </summary>
        Friend Property CheckState As CheckState
        Public Overrides Function ToString() As String
            Return If(Value, "").ToString()
        End Function
    End Class

    Public Class CheckedListBoxItemCollection
        Inherits Collection(Of CheckedListBoxItem)
        Public Overloads Sub Add(value As Object)
            MyBase.Add(If(TryCast(value, CheckedListBoxItem), New CheckedListBoxItem(value)))
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Mask
    Public Enum MaskType
        None = 0
        DateTime = 1
        DateTimeAdvancingCaret = 2
        Numeric = 3
        RegEx = 4
        Regular = 5
        Simple = 6
    End Enum

    Public Class MaskProperties
        Public Property MaskType As MaskType
        Public Property EditMask As String = ""
        Public Property UseMaskAsDisplayFormat As Boolean
    End Class
End Namespace
