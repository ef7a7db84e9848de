' Stand-in for DevExpress (DevExpress.XtraEditors): part of the DevExpress stand-in, written from the project's
' calls. Forms, buttons, labels, panels and value editors as plain WinForms controls. An editor (BaseEdit) is a
' control around an inner WinForms control; it holds EditValue, shows it, takes it back from the user and raises
' its events (and those of its Properties, the repository item) with itself as sender.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors

    ''' <summary>
    ''' Editors here keep their value in BaseEdit. Each subclass makes its repository item in
    ''' CreateProperties, places an inner WinForms control with SetInner, and overrides ShowValue to
    ''' copy EditValue into that control. Input from the user comes back through ChangeFromUser, or
    ''' through ChooseValue for a pick from a popup, and raises EditValueChanging and then
    ''' EditValueChanged. The Updating flag is set while ShowValue writes, so the inner control's
    ''' change events are not taken back as user input. The base constructor calls CreateProperties
    ''' before a subclass's field initializers run, so OnPropertiesChanged overrides check their
    ''' inner control for Nothing and the subclass constructors call it again. Popup editors fill a
    ''' ContextMenuStrip or a drop-down when a Combo or DropDown button is pressed.
    ''' </summary>
    Public Enum ImageLocation
        [Default] = 0
        TopCenter = 1
        TopLeft = 2
        TopRight = 3
        MiddleCenter = 4
        MiddleLeft = 5
        MiddleRight = 6
        BottomCenter = 7
        BottomLeft = 8
        BottomRight = 9
    End Enum

    Public Enum LabelAutoSizeMode
        [Default] = 0
        None = 1
        Horizontal = 2
        Vertical = 3
    End Enum

    Public Class XtraForm
        Inherits Form
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
    End Class

    Public Class XtraUserControl
        Inherits UserControl
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
    End Class

    Public Class XtraScrollableControl
        Inherits Panel
        Public Sub New()
            AutoScroll = True
        End Sub
    End Class

    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize
        Public Sub New()
            AddHandler Appearance.Changed, Sub() Appearance.ApplyTo(Me)
        End Sub
        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        ''' <summary>
        ''' This property is only stored and no border is painted from it, whereas DevExpress
        ''' PanelControl draws its border by this style.
        ''' </summary>
        Public Shadows Property BorderStyle As BorderStyles
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class SimpleButton
        Inherits Button
        Public Sub New()
            AddHandler Appearance.Changed, Sub() Appearance.ApplyTo(Me)
        End Sub
        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        ''' <summary>
        ''' This property is stored but never read, so the button still takes focus, whereas in
        ''' DevExpress a False value keeps a SimpleButton from getting focus.
        ''' </summary>
        Public Property AllowFocus As Boolean = True
        ''' <summary>
        ''' This property is only stored and the Button places its image by its own ImageAlign,
        ''' whereas DevExpress positions the image from this setting.
        ''' </summary>
        Public Property ImageLocation As ImageLocation
    End Class

    Public Class LabelControl
        Inherits Label
        Private Shared ReadOnly Tips As New System.Windows.Forms.ToolTip
        Private _ToolTip As String = ""
        Public Sub New()
            AddHandler Appearance.Changed, Sub() Appearance.ApplyTo(Me)
        End Sub
        Public ReadOnly Property Appearance As New AppearanceObject
        ''' <summary>
        ''' This property is only stored and sizing follows the inherited Label.AutoSize, whereas
        ''' DevExpress LabelControl sizes itself horizontally or vertically by this mode.
        ''' </summary>
        Public Shadows Property AutoSizeMode As LabelAutoSizeMode
        Public Property ToolTip As String
            Get
                Return _ToolTip
            End Get
            Set(value As String)
                _ToolTip = value : Tips.SetToolTip(Me, value)
            End Set
        End Property
    End Class

    ''' <summary>Base of the value editors: a control around an inner WinForms control.</summary>
    <DefaultEvent("EditValueChanged")>
    Public Class BaseEdit
        Inherits Control
        Private _Properties As RepositoryItem
        Private _EditValue As Object
        ''' <summary>True while the editor writes its value into the inner control.</summary>
        Protected Updating As Boolean
        Protected Inner As Control
        Public Event EditValueChanged As EventHandler
        Public Event EditValueChanging As ChangingEventHandler

        Public Sub New()
            SetStyle(ControlStyles.Selectable, False)
            _Properties = CreateProperties()
            AddHandler _Properties.PropertiesChanged, AddressOf PropertiesChanged
            Size = New Size(100, 20)
        End Sub
        Protected Overridable Function CreateProperties() As RepositoryItem
            Return New RepositoryItem
        End Function
        Public ReadOnly Property Properties As RepositoryItem
            Get
                Return _Properties
            End Get
        End Property
        ''' <summary>Makes the editor work with a shared repository item (in-place editing in a grid).</summary>
        Friend Sub SetProperties(item As RepositoryItem)
            RemoveHandler _Properties.PropertiesChanged, AddressOf PropertiesChanged
            _Properties = item
            AddHandler _Properties.PropertiesChanged, AddressOf PropertiesChanged
            OnPropertiesChanged()
        End Sub
        Private Sub PropertiesChanged(sender As Object, e As EventArgs)
            OnPropertiesChanged()
        End Sub
        ''' <summary>Shows the settings of Properties (read-only, buttons...) in the inner control.</summary>
        Protected Overridable Sub OnPropertiesChanged()
        End Sub
        ''' <summary>Places the inner control and forwards its input events as the editor's own.</summary>
        Protected Sub SetInner(c As Control)
            Inner = c : c.Dock = DockStyle.Fill : Controls.Add(c)
            AddHandler c.Click, Sub(s, e) OnClick(e)
            AddHandler c.DoubleClick, Sub(s, e) OnDoubleClick(e)
            AddHandler c.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler c.MouseUp, Sub(s, e) OnMouseUp(e)
            AddHandler c.KeyDown, Sub(s, e) OnKeyDown(e)
            AddHandler c.KeyUp, Sub(s, e) OnKeyUp(e)
            AddHandler c.KeyPress, Sub(s, e) OnKeyPress(e)
            AddHandler c.GotFocus, Sub(s, e) OnGotFocus(e)
            AddHandler c.LostFocus, Sub(s, e) OnLostFocus(e)
        End Sub

        <Browsable(False)>
        Public Property EditValue As Object
            Get
                Return _EditValue
            End Get
            Set(value As Object)
                If SameValue(value, _EditValue) Then Return
                _EditValue = value : ShowValue()
                OnEditValueChanged(EventArgs.Empty)
            End Set
        End Property
        Private Shared Function SameValue(a As Object, b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Equals(b)
        End Function
        ''' <summary>Puts EditValue into the inner control.</summary>
        Protected Overridable Sub ShowValue()
        End Sub
        ''' <summary>A value the user entered: EditValueChanging may cancel or change it; then it is taken.</summary>
        Protected Sub ChangeFromUser(newValue As Object)
            If SameValue(newValue, _EditValue) Then Return
            Dim e As New ChangingEventArgs(newValue)
            OnEditValueChanging(e)
            If e.Cancel Then ShowValue() : Return
            _EditValue = e.NewValue
            If Not SameValue(e.NewValue, newValue) Then ShowValue()
            OnEditValueChanged(EventArgs.Empty)
        End Sub
        ''' <summary>A value the user picked from a list: taken as entered, then shown.</summary>
        Protected Sub ChooseValue(newValue As Object)
            ChangeFromUser(newValue) : ShowValue()
        End Sub
        Protected Overridable Sub OnEditValueChanging(e As ChangingEventArgs)
            RaiseEvent EditValueChanging(Me, e)
            _Properties.RaiseEditValueChanging(Me, e)
        End Sub
        Protected Overridable Sub OnEditValueChanged(e As EventArgs)
            RaiseEvent EditValueChanged(Me, e)
            _Properties.RaiseEditValueChanged(Me, e)
        End Sub
        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e) : _Properties.RaiseClick(Me, e)
        End Sub
        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            MyBase.OnDoubleClick(e) : _Properties.RaiseDoubleClick(Me, e)
        End Sub

        Public ReadOnly Property LookAndFeel As LookAndFeel.UserLookAndFeel
            Get
                Return _Properties.LookAndFeel
            End Get
        End Property
        Public Property BorderStyle As BorderStyles
            Get
                Return _Properties.BorderStyle
            End Get
            Set(value As BorderStyles)
                _Properties.BorderStyle = value
            End Set
        End Property
        ''' <summary>Focuses the inner control, or the editor itself where the inner one takes no focus.</summary>
        Public Shadows Function Focus() As Boolean
            If Inner IsNot Nothing AndAlso Inner.CanSelect Then Return Inner.Focus()
            Return MyBase.Focus()
        End Function
        Public Overrides Property BackColor As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(value As Color)
                MyBase.BackColor = value
                If Inner IsNot Nothing Then Inner.BackColor = value
            End Set
        End Property
        Public Overrides Property ForeColor As Color
            Get
                Return MyBase.ForeColor
            End Get
            Set(value As Color)
                MyBase.ForeColor = value
                If Inner IsNot Nothing Then Inner.ForeColor = value
            End Set
        End Property
    End Class

    ''' <summary>A one-line text editor; the typed text becomes EditValue (parsed by the item's mask).</summary>
    Public Class TextEdit
        Inherits BaseEdit
        Protected ReadOnly Box As New TextBox
        Public Sub New()
            SetInner(Box)
            AddHandler Box.TextChanged, AddressOf BoxTextChanged
            OnPropertiesChanged()
        End Sub
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemTextEdit
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemTextEdit)
            End Get
        End Property
        Private Sub BoxTextChanged(sender As Object, e As EventArgs)
            If Updating Then Return
            ChangeFromUser(MyBase.Properties.ParseText(Box.Text))
            OnTextChanged(e)
        End Sub
        Protected Overrides Sub ShowValue()
            Updating = True
            Box.Text = MyBase.Properties.FormatValue(EditValue)
            Updating = False
            OnTextChanged(EventArgs.Empty)
        End Sub
        ''' <summary>Whether the user may type into the box.</summary>
        Protected Overridable ReadOnly Property TextEditable As Boolean
            Get
                Return Not MyBase.Properties.ReadOnly
            End Get
        End Property
        Protected Overrides Sub OnPropertiesChanged()
            MyBase.OnPropertiesChanged()
            If Box Is Nothing Then Return
            Box.ReadOnly = Not TextEditable
            Dim t = TryCast(MyBase.Properties, RepositoryItemTextEdit)
            ' A MaxLength of 0 sets the TextBox to 32767 characters here, whereas DevExpress takes
            ' 0 as no limit.
            If t IsNot Nothing Then Box.MaxLength = If(t.MaxLength > 0, t.MaxLength, 32767)
        End Sub
        Public Overrides Property Text As String
            Get
                Return If(Box Is Nothing, "", Box.Text)
            End Get
            Set(value As String)
                EditValue = value
            End Set
        End Property
        Public Property SelectionStart As Integer
            Get
                Return Box.SelectionStart
            End Get
            Set(value As Integer)
                Box.SelectionStart = value
            End Set
        End Property
    End Class

    Public Class MemoEdit
        Inherits TextEdit
        Public Sub New()
            Box.Multiline = True : Box.AcceptsReturn = True : Box.ScrollBars = ScrollBars.Vertical
        End Sub
        Public Sub ScrollToCaret()
            Box.ScrollToCaret()
        End Sub
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemMemoEdit
        End Function
    End Class

    ''' <summary>A text editor with buttons on its right; a button raises ButtonPressed and ButtonClick.</summary>
    Public Class ButtonEdit
        Inherits TextEdit
        Private ReadOnly Strip As New FlowLayoutPanel With {.Dock = DockStyle.Right, .AutoSize = True, .WrapContents = False,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = Padding.Empty, .Padding = Padding.Empty}
        Public Event ButtonClick As ButtonPressedEventHandler
        Public Event ButtonPressed As ButtonPressedEventHandler
        Public Sub New()
            Controls.Add(Strip) : Strip.SendToBack()
            OnPropertiesChanged()
        End Sub
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemButtonEdit
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemButtonEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemButtonEdit)
            End Get
        End Property
        Protected Overrides ReadOnly Property TextEditable As Boolean
            Get
                ' HideTextEditor is handled like DisableTextEditor here: the box stays visible and
                ' only becomes read-only, whereas DevExpress hides the text area for
                ' HideTextEditor.
                Return MyBase.TextEditable AndAlso Properties.TextEditStyle = TextEditStyles.Standard
            End Get
        End Property
        Protected Overrides Sub OnPropertiesChanged()
            MyBase.OnPropertiesChanged()
            If Strip Is Nothing Then Return
            Strip.Controls.Clear()
            For Each eb In Properties.Buttons
                If Not eb.Visible Then Continue For
                Dim b As New Button With {.Image = eb.Image, .Text = If(eb.Image Is Nothing, eb.DisplayText(), ""),
                    .Width = 24, .Height = Math.Max(22, Height), .Margin = Padding.Empty, .Padding = Padding.Empty, .TabStop = False}
                Dim pressed = eb
                AddHandler b.Click, Sub() PerformButtonClick(pressed)
                Strip.Controls.Add(b)
            Next
        End Sub
        ''' <summary>Presses a button: ButtonPressed, then ButtonClick (the editor's and its Properties').</summary>
        Friend Sub PerformButtonClick(button As EditorButton)
            Dim e As New ButtonPressedEventArgs(button)
            RaiseEvent ButtonPressed(Me, e) : Properties.RaiseButtonPressed(Me, e)
            RaiseEvent ButtonClick(Me, e) : Properties.RaiseButtonClick(Me, e)
            OnButtonPressed(button)
        End Sub
        Protected Overridable Sub OnButtonPressed(button As EditorButton)
        End Sub
    End Class

    Public Class HyperLinkEdit
        Inherits ButtonEdit
        Public Sub New()
            Box.ForeColor = Color.Blue : Box.Font = New Font(Box.Font, FontStyle.Underline) : Box.Cursor = Cursors.Hand
        End Sub
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemHyperLinkEdit
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemHyperLinkEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemHyperLinkEdit)
            End Get
        End Property
    End Class

    ''' <summary>A button editor whose Combo button drops down the item's list.</summary>
    Public Class PopupBaseEdit
        Inherits ButtonEdit
        Protected ReadOnly Popup As New ContextMenuStrip
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemPopupBase
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemPopupBase
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemPopupBase)
            End Get
        End Property
        Protected Overrides Sub OnButtonPressed(button As EditorButton)
            If button.Kind = ButtonPredefines.Combo OrElse button.Kind = ButtonPredefines.DropDown Then ShowPopup()
        End Sub
        Public Overridable Sub ShowPopup()
            Dim list = Properties.ListItems()
            If list Is Nothing OrElse MyBase.Properties.ReadOnly Then Return
            Popup.Items.Clear()
            For Each it In list
                Dim mi As New ToolStripMenuItem(If(it, "").ToString())
                Dim chosen = it
                AddHandler mi.Click, Sub() ChooseValue(If(TypeOf chosen Is ImageComboBoxItem, DirectCast(chosen, ImageComboBoxItem).Value, chosen))
                Popup.Items.Add(mi)
            Next
            Popup.Show(Me, New Point(0, Height))
        End Sub
    End Class

    Public Class ComboBoxEdit
        Inherits PopupBaseEdit
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemComboBox
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemComboBox
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemComboBox)
            End Get
        End Property
    End Class

    ''' <summary>A drop-down of checked entries; EditValue is the checked values joined by ", ".</summary>
    Public Class CheckedComboBoxEdit
        Inherits PopupBaseEdit
        Public Sub New()
            AddHandler Popup.Closing, Sub(s, e) e.Cancel = (e.CloseReason = ToolStripDropDownCloseReason.ItemClicked)
        End Sub
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemCheckedComboBoxEdit
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemCheckedComboBoxEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemCheckedComboBoxEdit)
            End Get
        End Property
        Public Overrides Sub ShowPopup()
            If MyBase.Properties.ReadOnly Then Return
            Dim chosen = If(EditValue, "").ToString().Split(","c).Select(Function(v) v.Trim()).ToList()
            Popup.Items.Clear()
            For Each it In Properties.Items
                it.CheckState = If(chosen.Contains(it.ToString()), CheckState.Checked, CheckState.Unchecked)
                Dim mi As New ToolStripMenuItem(it.ToString()) With {.Checked = (it.CheckState = CheckState.Checked)}
                Dim item = it
                ' Each click ticks or unticks its entry and sets the value at once (Mono closes the drop-down on an item's click).
                AddHandler mi.Click, Sub()
                                         mi.Checked = Not mi.Checked
                                         item.CheckState = If(mi.Checked, CheckState.Checked, CheckState.Unchecked)
                                         ChooseValue(String.Join(", ", Properties.Items.Where(Function(i) i.CheckState = CheckState.Checked).Select(Function(i) i.ToString())))
                                     End Sub
                Popup.Items.Add(mi)
            Next
            Popup.Show(Me, New Point(0, Height))
        End Sub
    End Class

    ''' <summary>A date editor; its Combo button drops down a calendar.</summary>
    Public Class DateEdit
        Inherits PopupBaseEdit
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemDateEdit
        End Function
        Public Overrides Sub ShowPopup()
            If MyBase.Properties.ReadOnly Then Return
            Dim cal As New MonthCalendar With {.MaxSelectionCount = 1}
            If TypeOf EditValue Is Date Then cal.SetDate(CDate(EditValue))
            Dim host As New ToolStripControlHost(cal)
            Dim dd As New ToolStripDropDown
            dd.Items.Add(host)
            AddHandler cal.DateSelected, Sub(s, e)
                                             ChooseValue(e.Start) : dd.Close()
                                         End Sub
            AddHandler dd.Closed, Sub() dd.Dispose()
            dd.Show(Me, New Point(0, Height))
        End Sub
    End Class

    ''' <summary>A check box; EditValue is the item's ValueChecked/ValueUnchecked.</summary>
    Public Class CheckEdit
        Inherits BaseEdit
        Private ReadOnly Box As New CheckBox
        Public Sub New()
            SetInner(Box)
            AddHandler Box.CheckedChanged, AddressOf BoxChanged
        End Sub
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemCheckEdit
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemCheckEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemCheckEdit)
            End Get
        End Property
        Public Property Checked As Boolean
            Get
                Return Box.Checked
            End Get
            Set(value As Boolean)
                EditValue = If(value, Properties.ValueChecked, Properties.ValueUnchecked)
            End Set
        End Property
        Private Sub BoxChanged(sender As Object, e As EventArgs)
            If Updating Then Return
            ChangeFromUser(If(Box.Checked, Properties.ValueChecked, Properties.ValueUnchecked))
            RaiseChecked()
        End Sub
        Private Sub RaiseChecked()
            Properties.RaiseCheckStateChanged(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ShowValue()
            Updating = True
            Dim v = EditValue
            ' The box is only ever checked or unchecked, because ThreeState is never set;
            ' DevExpress CheckEdit can also show an indeterminate state when its item allows a
            ' grayed state.
            Box.Checked = v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso (Object.Equals(v, Properties.ValueChecked) OrElse v.ToString() = If(Properties.ValueChecked, "").ToString() OrElse (TypeOf v Is Boolean AndAlso CBool(v)))
            Updating = False
            RaiseChecked()
        End Sub
        Protected Overrides Sub OnPropertiesChanged()
            MyBase.OnPropertiesChanged()
            If Box IsNot Nothing Then Box.AutoCheck = Not Properties.ReadOnly
        End Sub
    End Class

    ''' <summary>A picture box; EditValue is the image, or its bytes with PictureStoreMode.ByteArray.
    ''' The item's ContextButtons show over its top right corner and raise ContextButtonClick.</summary>
    Public Class PictureEdit
        Inherits BaseEdit
        Private ReadOnly Box As New PictureBox With {.SizeMode = PictureBoxSizeMode.Zoom}
        Private ReadOnly Strip As New ContextButtonStrip With {.Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Public Event ContextButtonClick As ContextItemClickEventHandler
        Public Sub New()
            Controls.Add(Strip)
            SetInner(Box)
            SetStyle(ControlStyles.Selectable, True) : TabStop = True
            AddHandler Box.MouseDown, Sub() Focus()
            AddHandler Properties.ContextButtons.CollectionChanged, Sub() ShowButtons()
            AddHandler Resize, Sub() Strip.Left = Width - Strip.Width
        End Sub
        Protected Overrides Function CreateProperties() As RepositoryItem
            Return New RepositoryItemPictureEdit
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemPictureEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemPictureEdit)
            End Get
        End Property
        Private Sub ShowButtons()
            For Each b In Properties.ContextButtons
                RemoveHandler b.Changed, AddressOf ButtonChanged
                AddHandler b.Changed, AddressOf ButtonChanged
            Next
            Strip.Fill(Properties.ContextButtons, Sub(item, bounds) RaiseEvent ContextButtonClick(Me, New ContextItemClickEventArgs(item, bounds)))
            Strip.Left = Width - Strip.Width : Strip.BringToFront()
        End Sub
        Private Sub ButtonChanged(sender As Object, e As EventArgs)
            ShowButtons()
        End Sub
        Public Property Image As Image
            Get
                Return Box.Image
            End Get
            Set(value As Image)
                If Properties.PictureStoreMode = PictureStoreMode.ByteArray AndAlso value IsNot Nothing Then
                    Using ms As New IO.MemoryStream
                        value.Save(ms, Imaging.ImageFormat.Png) : EditValue = ms.ToArray()
                    End Using
                Else
                    EditValue = value
                End If
            End Set
        End Property
        Protected Overrides Sub ShowValue()
            Dim v = EditValue
            If TypeOf v Is Byte() Then
                Try
                    Box.Image = Drawing.Image.FromStream(New IO.MemoryStream(DirectCast(v, Byte())))
                Catch ex As ArgumentException
                    Box.Image = Nothing ' bytes that are no image show nothing
                End Try
            Else
                Box.Image = TryCast(v, Image)
            End If
        End Sub
        Protected Overrides Sub OnPropertiesChanged()
            MyBase.OnPropertiesChanged()
            ' Only Clip and Stretch map to their own PictureBox modes, and StretchHorizontal,
            ' StretchVertical and Squeeze all fall back to Zoom, whereas DevExpress draws each of
            ' those modes differently.
            If Box IsNot Nothing Then Box.SizeMode = If(Properties.SizeMode = PictureSizeMode.Clip, PictureBoxSizeMode.Normal, If(Properties.SizeMode = PictureSizeMode.Stretch, PictureBoxSizeMode.StretchImage, PictureBoxSizeMode.Zoom))
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Container
    ''' <summary>A control that keeps the repository items its editors use (grids derive from it).</summary>
    Public Class EditorContainer
        Inherits Panel
        Public ReadOnly Property RepositoryItems As New RepositoryItemCollection
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Controls
    ''' <summary>A month calendar with a time box and a Today button; EditValue is the chosen date and time.</summary>
    Public Class CalendarControl
        Inherits Panel
        Private ReadOnly Cal As New MonthCalendar With {.MaxSelectionCount = 1, .Dock = DockStyle.Top}
        Private ReadOnly Time As New DateTimePicker With {.Format = DateTimePickerFormat.Time, .ShowUpDown = True, .Dock = DockStyle.Top}
        Private ReadOnly Today As New Button With {.Text = "Today", .Dock = DockStyle.Top}
        Private _EditValue As Object, _TimeEditing As Utils.DefaultBoolean = Utils.DefaultBoolean.Default, Updating As Boolean
        Public Event TodayClick As EventHandler
        Public Event EditValueChanged As EventHandler
        Public Sub New()
            Controls.Add(Today) : Controls.Add(Time) : Controls.Add(Cal)
            AddHandler Cal.DateChanged, Sub() TakeValue()
            AddHandler Time.ValueChanged, Sub() TakeValue()
            AddHandler Today.Click, Sub(s, e) RaiseEvent TodayClick(Me, e)
            AddHandler Cal.MouseDown, Sub(s, e) If e.Clicks = 2 Then OnDoubleClick(e)
            Time.Visible = False
        End Sub
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        Public ReadOnly Property CalendarTimeProperties As New Repository.RepositoryItemTimeEdit
        Public Property ShowWeekNumbers As Boolean
            Get
                Return Cal.ShowWeekNumbers
            End Get
            Set(value As Boolean)
                Cal.ShowWeekNumbers = value
            End Set
        End Property
        Public Property CalendarDateEditing As Boolean
            Get
                Return Cal.Enabled
            End Get
            Set(value As Boolean)
                Cal.Enabled = value : Today.Enabled = value
            End Set
        End Property
        Public Property CalendarTimeEditing As Utils.DefaultBoolean
            Get
                Return _TimeEditing
            End Get
            Set(value As Utils.DefaultBoolean)
                _TimeEditing = value : Time.Visible = (value = Utils.DefaultBoolean.True)
            End Set
        End Property
        Public Property EditValue As Object
            Get
                Return _EditValue
            End Get
            Set(value As Object)
                _EditValue = value
                If value IsNot Nothing AndAlso IsDate(value) Then
                    Updating = True
                    Dim d = CDate(value)
                    If d >= Cal.MinDate AndAlso d <= Cal.MaxDate Then Cal.SetDate(d) : Time.Value = d
                    Updating = False
                End If
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
            End Set
        End Property
        Private Sub TakeValue()
            If Updating Then Return
            Dim d = Cal.SelectionStart.Date
            If Time.Visible Then
                d = d.Add(Time.Value.TimeOfDay)
            ElseIf TypeOf _EditValue Is Date Then
                d = d.Add(CDate(_EditValue).TimeOfDay)
            End If
            _EditValue = d
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
