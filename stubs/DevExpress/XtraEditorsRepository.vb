' Stand-in for DevExpress (DevExpress.XtraEditors.Repository): part of the DevExpress stand-in, written from the
' project's calls. A repository item holds an editor's settings and events; grids share one item among their cells.
' An editor made by CreateEditor uses the item itself as its Properties, so the item's events reach the handlers
' with the editor as sender (the grid places the editor on itself, so sender.Parent is the grid).
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Mask

Namespace DevExpress.XtraEditors.Repository

    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Public Event EditValueChanged As EventHandler
        Public Event EditValueChanging As ChangingEventHandler
        Public Event Click As EventHandler
        Public Event DoubleClick As EventHandler
        ''' <summary>Raised when a setting that the editor shows changes (buttons, items, read-only...).</summary>
        Friend Event PropertiesChanged As EventHandler

        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property AutoHeight As Boolean = True
        Public Property NullText As String = ""
        Public Property AllowMouseWheel As Boolean = True
        Public Property BorderStyle As BorderStyles
        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property AppearanceFocused As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        Public ReadOnly Property DisplayFormat As New FormatInfo
        Private _ReadOnly As Boolean
        Public Property [ReadOnly] As Boolean
            Get
                Return _ReadOnly
            End Get
            Set(value As Boolean)
                _ReadOnly = value : OnPropertiesChanged()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Friend Sub OnPropertiesChanged()
            RaiseEvent PropertiesChanged(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseEditValueChanged(editor As Object, e As EventArgs)
            RaiseEvent EditValueChanged(editor, e)
        End Sub
        Friend Sub RaiseEditValueChanging(editor As Object, e As ChangingEventArgs)
            RaiseEvent EditValueChanging(editor, e)
        End Sub
        Friend Sub RaiseClick(editor As Object, e As EventArgs)
            RaiseEvent Click(editor, e)
        End Sub
        Friend Sub RaiseDoubleClick(editor As Object, e As EventArgs)
            RaiseEvent DoubleClick(editor, e)
        End Sub

        ''' <summary>A new editor control that works with this item as its Properties (for in-place editing).</summary>
        Public Overridable Function CreateEditor() As BaseEdit
            Return Attach(New TextEdit)
        End Function
        Protected Function Attach(editor As BaseEdit) As BaseEdit
            editor.SetProperties(Me) : Return editor
        End Function
        ''' <summary>The value an editor of this item takes from typed text.</summary>
        Friend Overridable Function ParseText(text As String) As Object
            Return text
        End Function
        ''' <summary>The text an editor of this item shows for a value.</summary>
        Friend Overridable Function FormatValue(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString()
        End Function
    End Class

    Public Class RepositoryItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of RepositoryItem)
        Public Sub AddRange(items As RepositoryItem())
            For Each i In items
                Add(i)
            Next
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Public ReadOnly Property Mask As New MaskProperties
        Public Property MaxLength As Integer
        Friend Overrides Function ParseText(text As String) As Object
            If Mask.MaskType = MaskType.Numeric Then
                Dim d As Decimal
                If text = "" Then Return Nothing
                If Decimal.TryParse(text, d) Then Return d
            ElseIf Mask.MaskType = MaskType.DateTime Then
                Dim d As Date
                If text = "" Then Return Nothing
                If Date.TryParse(text, d) Then Return d
            End If
            Return text
        End Function
        Friend Overrides Function FormatValue(value As Object) As String
            If Mask.UseMaskAsDisplayFormat AndAlso Mask.EditMask <> "" AndAlso TypeOf value Is IFormattable Then
                Try
                    Return DirectCast(value, IFormattable).ToString(Mask.EditMask, Nothing)
                Catch ex As FormatException
                End Try
            End If
            If DisplayFormat.FormatString <> "" Then Return DisplayFormat.GetDisplayText(value)
            Return MyBase.FormatValue(value)
        End Function
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New MemoEdit)
        End Function
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit
        Public Event ButtonClick As ButtonPressedEventHandler
        Public Event ButtonPressed As ButtonPressedEventHandler
        Private _TextEditStyle As TextEditStyles
        Public Sub New()
            AddHandler Buttons.CollectionChanged, Sub() OnPropertiesChanged()
            AddDefaultButtons()
        End Sub
        Public ReadOnly Property Buttons As New EditorButtonCollection
        Public Property TextEditStyle As TextEditStyles
            Get
                Return _TextEditStyle
            End Get
            Set(value As TextEditStyles)
                _TextEditStyle = value : OnPropertiesChanged()
            End Set
        End Property
        ''' <summary>The buttons a new item starts with.</summary>
        Protected Overridable Sub AddDefaultButtons()
            Buttons.Add(New EditorButton(ButtonPredefines.Ellipsis))
        End Sub
        Friend Sub RaiseButtonPressed(editor As Object, e As ButtonPressedEventArgs)
            RaiseEvent ButtonPressed(editor, e)
        End Sub
        Friend Sub RaiseButtonClick(editor As Object, e As ButtonPressedEventArgs)
            RaiseEvent ButtonClick(editor, e)
        End Sub
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New ButtonEdit)
        End Function
    End Class

    Public Class RepositoryItemHyperLinkEdit
        Inherits RepositoryItemButtonEdit
        Protected Overrides Sub AddDefaultButtons()
        End Sub
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New HyperLinkEdit)
        End Function
    End Class

    Public Class RepositoryItemSpinEdit
        Inherits RepositoryItemButtonEdit
        Public Property MinValue As Decimal
        Public Property MaxValue As Decimal
        Public Property IsFloatValue As Boolean = True
        ''' <summary>
        ''' A spin item starts with no buttons, and its editor is the inherited plain ButtonEdit, so
        ''' there are no up and down arrows as on a DevExpress SpinEdit. MinValue, MaxValue and
        ''' IsFloatValue act only when typed text is parsed.
        ''' </summary>
        Protected Overrides Sub AddDefaultButtons()
        End Sub
        Friend Overrides Function ParseText(text As String) As Object
            Dim d As Decimal
            If Not Decimal.TryParse(text, d) Then Return If(text = "", Nothing, text)
            If Not IsFloatValue Then d = Math.Truncate(d)
            If MinValue <> 0 OrElse MaxValue <> 0 Then d = Math.Min(Math.Max(d, MinValue), MaxValue)
            Return d
        End Function
    End Class

    ''' <summary>An editor whose Combo button drops down a list (of ListItems; a calendar for dates).</summary>
    Public Class RepositoryItemPopupBase
        Inherits RepositoryItemButtonEdit
        Protected Overrides Sub AddDefaultButtons()
            Buttons.Add(New EditorButton(ButtonPredefines.Combo))
        End Sub
        ''' <summary>The entries the drop-down offers, or Nothing for none.</summary>
        Friend Overridable Function ListItems() As IList
            Return Nothing
        End Function
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New ComboBoxEdit)
        End Function
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemPopupBase
        Public ReadOnly Property Items As New ComboBoxItemCollection
        Friend Overrides Function ListItems() As IList
            Return Items
        End Function
    End Class

    Public Class RepositoryItemImageComboBox
        Inherits RepositoryItemComboBox
        Public Shadows ReadOnly Property Items As New ImageComboBoxItemCollection
        Public Property LargeImages As Object
        Public Property SmallImages As Object
        Friend Overrides Function ListItems() As IList
            Return Items
        End Function
        Friend Overrides Function FormatValue(value As Object) As String
            Dim it = Items.GetItem(value)
            Return If(it Is Nothing, MyBase.FormatValue(value), it.Description)
        End Function
    End Class

    ''' <summary>A drop-down of checked entries; the value is the checked values joined by ", ".</summary>
    Public Class RepositoryItemCheckedComboBoxEdit
        Inherits RepositoryItemPopupBase
        Public ReadOnly Property Items As New CheckedListBoxItemCollection
        Friend Overrides Function ListItems() As IList
            Return Items
        End Function
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New CheckedComboBoxEdit)
        End Function
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemPopupBase
        Friend Overrides Function ParseText(text As String) As Object
            Dim d As Date
            If Date.TryParse(text, d) Then Return d
            Return If(text = "", Nothing, text)
        End Function
        Friend Overrides Function FormatValue(value As Object) As String
            If TypeOf value Is Date AndAlso DisplayFormat.FormatString <> "" Then Return DisplayFormat.GetDisplayText(value)
            Return MyBase.FormatValue(value)
        End Function
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New DateEdit)
        End Function
    End Class

    ''' <summary>
    ''' A time item here is only a button edit. It keeps the ellipsis button and parses typed text
    ''' as the TextEdit item does, where a DevExpress TimeEdit is a spin editor holding a DateTime
    ''' value.
    ''' </summary>
    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
    End Class

    ''' <summary>
    ''' No calculator drops down here. The editor is the popup item's combo box with an empty list,
    ''' and typed numbers are only rounded to Precision places, e.g. 1.23456789 with Precision 6
    ''' gives 1.234568.
    ''' </summary>
    Public Class RepositoryItemCalcEdit
        Inherits RepositoryItemPopupBase
        Public Property Precision As Integer = 6
        Friend Overrides Function ParseText(text As String) As Object
            Dim d As Decimal
            If Decimal.TryParse(text, d) Then Return Math.Round(d, Precision)
            Return If(text = "", Nothing, text)
        End Function
    End Class

    ''' <summary>
    ''' The editor is a multi-line MemoEdit in the cell itself, not the one-line box whose button
    ''' opens a memo popup as in DevExpress. The Combo button added by the popup item still stays in
    ''' Buttons.
    ''' </summary>
    Public Class RepositoryItemMemoExEdit
        Inherits RepositoryItemPopupBase
        Public Property ShowIcon As Boolean = True
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New MemoEdit)
        End Function
    End Class

    ''' <summary>
    ''' No colour palette drops down, and StoreColorAsInteger changes nothing here. The editor is
    ''' the popup item's combo box with an empty list, and typed text is parsed only as the TextEdit
    ''' item does, where a DevExpress ColorEdit holds a Color or an integer.
    ''' </summary>
    Public Class RepositoryItemColorEdit
        Inherits RepositoryItemPopupBase
        Public Property StoreColorAsInteger As Boolean
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
        Public Event CheckStateChanged As EventHandler
        Public Property NullStyle As StyleIndeterminate
        Public Property ValueChecked As Object = True
        Public Property ValueUnchecked As Object = False
        Friend Sub RaiseCheckStateChanged(editor As Object, e As EventArgs)
            RaiseEvent CheckStateChanged(editor, e)
        End Sub
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New CheckEdit)
        End Function
    End Class

    Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem
        Public Property SizeMode As PictureSizeMode
        Public Property PictureStoreMode As PictureStoreMode
        Public Property ShowMenu As Boolean = True
        Public Property ShowCameraMenuItem As CameraMenuItemVisibility
        Public Property CustomHeight As Integer
        Public ReadOnly Property ContextButtons As New ContextItemCollection
        Public ReadOnly Property ContextButtonOptions As New ContextButtonOptions
        Public Overrides Function CreateEditor() As BaseEdit
            Return Attach(New PictureEdit)
        End Function
    End Class

End Namespace
