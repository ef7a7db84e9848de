' Stand-in for FastColoredTextBox's autocomplete (FastColoredTextBoxNS.AutocompleteMenu): while the user types,
' a list under the caret offers the items that begin with the word being typed (the fragment, made of
' characters that match SearchPattern); Enter, a double click or (AllowTabKey) Tab puts the chosen item's
' text in place of the fragment, Esc closes the list.
Imports System.Text.RegularExpressions

Namespace FastColoredTextBoxNS

    Public Enum CompareResult
        Hidden
        Visible
        VisibleAndSelected
    End Enum

    Public Class AutocompleteItem
        Public Text As String
        Public MenuText As String
        Public ToolTipTitle As String
        Public ToolTipText As String
        Public ImageIndex As Integer = -1
        Public Tag As Object

        Public Sub New()
        End Sub
        Public Sub New(Text As String)
            Me.Text = Text
        End Sub
        Public Sub New(Text As String, ImageIndex As Integer, MenuText As String, ToolTipTitle As String, ToolTipText As String)
            Me.Text = Text
            Me.ImageIndex = ImageIndex
            Me.MenuText = MenuText
            Me.ToolTipTitle = ToolTipTitle
            Me.ToolTipText = ToolTipText
        End Sub

        ''' <summary>Whether the item is offered for the fragment typed.</summary>
        Public Overridable Function Compare(FragmentText As String) As CompareResult
            If Text.StartsWith(FragmentText, StringComparison.InvariantCultureIgnoreCase) AndAlso Text <> FragmentText Then Return CompareResult.VisibleAndSelected
            Return CompareResult.Hidden
        End Function

        Public Overridable Function GetTextForReplace() As String
            Return Text
        End Function

        Public Overrides Function ToString() As String
            Return If(MenuText, Text)
        End Function
    End Class

    ''' <summary>The menu's list; its items are read again each time the menu opens.</summary>
    Public Class AutocompleteListView
        Inherits ListBox
        Friend Sorgente As IEnumerable(Of AutocompleteItem) = New List(Of AutocompleteItem)

        Public Sub SetAutocompleteItems(Items As IEnumerable(Of AutocompleteItem))
            Sorgente = Items
        End Sub

        Public Sub SetAutocompleteItems(Items As ICollection(Of String))
            Sorgente = Items.Select(Function(s) New AutocompleteItem(s)).ToList()
        End Sub
    End Class

    Public Class AutocompleteMenu
        Inherits ToolStripDropDown
        Private ReadOnly Editor As FastColoredTextBox
        Private ReadOnly Suggerimento As New ToolTip
        Public Property SearchPattern As String = "[\w\.]"
        Public Property MinFragmentLength As Integer = 2
        Public Property AllowTabKey As Boolean
        Public Shadows Property ShowItemToolTips As Boolean
        Public Shadows ReadOnly Property Items As New AutocompleteListView With {.Width = 260, .Height = 160, .IntegralHeight = False}
        ''' <summary>The fragment being completed.</summary>
        Public Property Fragment As Range

        Public Sub New(Editor As FastColoredTextBox)
            Me.Editor = Editor
            AutoClose = False
            Margin = Padding.Empty
            Padding = Padding.Empty
            Dim Ospite As New ToolStripControlHost(Items) With {.Margin = Padding.Empty, .Padding = Padding.Empty, .AutoSize = False, .Size = Items.Size}
            MyBase.Items.Add(Ospite)
            AddHandler Editor.KeyUp, AddressOf TastoRilasciato
            AddHandler Editor.KeyDown, AddressOf TastoPremuto
            AddHandler Editor.LostFocus, Sub() If Not Items.Focused Then Close()
            AddHandler Items.DoubleClick, Sub() Scegli()
            AddHandler Items.SelectedIndexChanged, AddressOf MostraSuggerimento
            AddHandler Closed, Sub() Suggerimento.Hide(Editor)
        End Sub

        Private Sub TastoPremuto(sender As Object, e As KeyEventArgs)
            If Not Visible Then Return
            Select Case e.KeyCode
                Case Keys.Down, Keys.Up
                    Items.SelectedIndex = Math.Max(0, Math.Min(Items.Items.Count - 1, Items.SelectedIndex + If(e.KeyCode = Keys.Down, 1, -1)))
                Case Keys.Enter
                    Scegli()
                Case Keys.Tab
                    If Not AllowTabKey Then Return
                    Scegli()
                Case Keys.Escape
                    Close()
                Case Else
                    Return
            End Select
            e.Handled = True
            e.SuppressKeyPress = True
        End Sub

        Private Sub TastoRilasciato(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Tab Then Return
            Dim Testo As String = Editor.Text
            Dim Fine As Integer = Editor.SelectionStart, Inizio As Integer = Fine
            While Inizio > 0 AndAlso Regex.IsMatch(Testo(Inizio - 1).ToString, SearchPattern)
                Inizio -= 1
            End While
            Fragment = New Range(Editor, Inizio, Fine)
            Dim Pezzo As String = Fragment.Text
            Items.Items.Clear()
            If Pezzo.Length >= MinFragmentLength Then
                For Each Voce In Items.Sorgente
                    If Voce.Compare(Pezzo) <> CompareResult.Hidden Then Items.Items.Add(Voce)
                Next
            End If
            If Items.Items.Count = 0 Then
                Close()
                Return
            End If
            ' Shown without ToolStripDropDown.Show, under which Mono sends every key to the drop-down and
            ' none to the editor.
            If Not Visible Then
                Location = Editor.PointToScreen(Editor.GetPositionFromCharIndex(Fine) + New Size(0, Editor.Font.Height + 2))
                Visible = True
            End If
            Items.SelectedIndex = 0
        End Sub

        Private Sub Scegli()
            Dim Voce = TryCast(Items.SelectedItem, AutocompleteItem)
            Close()
            If Voce Is Nothing OrElse Fragment Is Nothing Then Return
            Editor.Select(Fragment.Start, Fragment.End - Fragment.Start)
            Editor.SelectedText = Voce.GetTextForReplace()
            Editor.Focus()
        End Sub

        ''' <summary>The selected item's tool tip beside the shown list. Mono's ToolTip takes only a control
        ''' whose top-level window is a form, which the drop-down is not: the tip is placed over the editor.</summary>
        Private Sub MostraSuggerimento(sender As Object, e As EventArgs)
            Dim Voce = TryCast(Items.SelectedItem, AutocompleteItem)
            If Not ShowItemToolTips OrElse Voce Is Nothing OrElse String.IsNullOrEmpty(Voce.ToolTipText) Then
                Suggerimento.Hide(Editor)
                Return
            End If
            Suggerimento.ToolTipTitle = If(Voce.ToolTipTitle, "")
            Suggerimento.Show(Voce.ToolTipText, Editor, Editor.PointToClient(Items.PointToScreen(New Point(Items.Width + 4, 0))), 4000)
        End Sub
    End Class
End Namespace
