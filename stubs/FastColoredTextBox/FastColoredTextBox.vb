' Stand-in for FastColoredTextBox (FastColoredTextBoxNS): a plain code editor on a RichTextBox, with the
' members the editors use: Language, styles set on the changed range by regular expressions, find and
' replace dialogs, an autocomplete menu, a document map, SaveToFile and InsertText.
Imports System.Text.RegularExpressions

Namespace FastColoredTextBoxNS

    Public Enum Language
        Custom
        CSharp
        VB
        HTML
        XML
        SQL
        PHP
        JS
        Lua
    End Enum

    Public MustInherit Class Style
    End Class

    ''' <summary>A text colour (and font style) for the characters a style is set on.</summary>
    Public Class TextStyle
        Inherits Style
        Public ForeBrush As Brush
        Public BackgroundBrush As Brush
        Public FontStyle As FontStyle
        Public Sub New(ForeBrush As Brush, BackgroundBrush As Brush, FontStyle As FontStyle)
            Me.ForeBrush = ForeBrush
            Me.BackgroundBrush = BackgroundBrush
            Me.FontStyle = FontStyle
        End Sub
    End Class

    ''' <summary>Colours of the editor's own marks (kept; the plain editor draws none).</summary>
    <Serializable>
    Public Class ServiceColors
        Public Property CollapseMarkerForeColor As Color
        Public Property CollapseMarkerBackColor As Color
        Public Property CollapseMarkerBorderColor As Color
        Public Property ExpandMarkerForeColor As Color
        Public Property ExpandMarkerBackColor As Color
        Public Property ExpandMarkerBorderColor As Color
    End Class

    ''' <summary>A span of the editor's text (character positions).</summary>
    Public Class Range
        Private ReadOnly Editor As FastColoredTextBox
        Public ReadOnly Start, [End] As Integer
        Friend Sub New(Editor As FastColoredTextBox, Start As Integer, Fine As Integer)
            Me.Editor = Editor
            Me.Start = Start
            Me.End = Fine
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Editor.Text.Substring(Start, [End] - Start)
            End Get
        End Property

        ''' <summary>Gives the text that matches Pattern, in this range, the style's colour.</summary>
        Public Sub SetStyle(Stile As Style, Pattern As String, Optional Options As RegexOptions = RegexOptions.None)
            Dim S = TryCast(Stile, TextStyle)
            If S Is Nothing Then Return
            For Each M As Match In Regex.Matches(Text, Pattern, Options)
                Editor.Colora(Start + M.Index, M.Length, S)
            Next
        End Sub
    End Class

    Public Class TextChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property ChangedRange As Range
        Public Sub New(ChangedRange As Range)
            Me.ChangedRange = ChangedRange
        End Sub
    End Class

    Public Class FastColoredTextBox
        Inherits RichTextBox
        Implements System.ComponentModel.ISupportInitialize

        Public Shadows Event TextChanged As EventHandler(Of TextChangedEventArgs)
        Public Property Language As Language
        ''' <summary>Styles by index; a caller registers its own.</summary>
        Public ReadOnly Styles(31) As Style
        Public Property ServiceColors As ServiceColors = New ServiceColors
        Public Property AutoCompleteBracketsList As Char()
        Public Property BackBrush As Brush
        Public Property CharHeight As Integer
        Public Property CharWidth As Integer
        Public Property DisabledColor As Color
        Public Property IsReplaceMode As Boolean
        Public Property Paddings As Padding
        Public Shadows Property SelectionColor As Color
        Public Property AutoScrollMinSize As Size
        Public Property Zoom As Integer = 100
        ' The designer's brackets around the settings: nothing waits for them here.
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private Colorando As Boolean

        Public Sub New()
            AcceptsTab = True
            WordWrap = False
            DetectUrls = False
            Font = New Font(FontFamily.GenericMonospace, 9.75!)
        End Sub

        ''' <summary>The whole text is the changed range: its colours are reset, then the handlers set theirs.</summary>
        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            If Colorando Then Return
            Colora(0, TextLength, Nothing)
            RaiseEvent TextChanged(Me, New TextChangedEventArgs(New Range(Me, 0, TextLength)))
        End Sub

        Friend Sub Colora(Inizio As Integer, Lunghezza As Integer, Stile As TextStyle)
            Dim S As Integer = SelectionStart, L As Integer = SelectionLength
            Colorando = True
            Try
                MyBase.Select(Inizio, Lunghezza)
                Dim Pennello = If(Stile Is Nothing, Nothing, TryCast(Stile.ForeBrush, SolidBrush))
                MyBase.SelectionColor = If(Pennello Is Nothing, ForeColor, Pennello.Color)
                MyBase.SelectionFont = New Font(Font, If(Stile Is Nothing, FontStyle.Regular, Stile.FontStyle))
                MyBase.Select(S, L)
            Finally
                Colorando = False
            End Try
        End Sub

        ''' <summary>Puts Text at the caret, in place of the selection.</summary>
        Public Sub InsertText(Testo As String, Optional JumpToCaret As Boolean = True)
            SelectedText = Testo
            If JumpToCaret Then ScrollToCaret()
        End Sub

        Public Sub SaveToFile(Percorso As String, Codifica As Text.Encoding)
            IO.File.WriteAllText(Percorso, Text, Codifica)
        End Sub

        Public Sub ShowFindDialog()
            Dim F As New FCerca(Me, False)
            F.Show(FindForm())
        End Sub

        Public Sub ShowReplaceDialog()
            Dim F As New FCerca(Me, True)
            F.Show(FindForm())
        End Sub

        ''' <summary>Finds Cosa after the selection (from the start again at the end); False if it is nowhere.</summary>
        Friend Function TrovaSuccessivo(Cosa As String) As Boolean
            If Cosa = "" Then Return False
            Dim P As Integer = Text.IndexOf(Cosa, SelectionStart + SelectionLength, StringComparison.CurrentCultureIgnoreCase)
            If P < 0 Then P = Text.IndexOf(Cosa, StringComparison.CurrentCultureIgnoreCase)
            If P < 0 Then Return False
            MyBase.Select(P, Cosa.Length)
            ScrollToCaret()
            Return True
        End Function
    End Class

    ''' <summary>The find (and replace) dialog.</summary>
    Friend Class FCerca
        Inherits Form
        Private ReadOnly Editor As FastColoredTextBox
        Private ReadOnly Cerca As New TextBox With {.Width = 240}
        Private ReadOnly Sostituisci As New TextBox With {.Width = 240}

        Public Sub New(Editor As FastColoredTextBox, ConSostituzione As Boolean)
            Me.Editor = Editor
            Text = If(ConSostituzione, "Replace", "Find")
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            Dim Pannello As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(8)}
            Dim Trova As New Button With {.Text = "Find next", .AutoSize = True}
            AddHandler Trova.Click, Sub() If Not Editor.TrovaSuccessivo(Cerca.Text) Then MessageBox.Show(Me, "Not found: " & Cerca.Text)
            Pannello.Controls.AddRange({New Label With {.Text = "Find:", .AutoSize = True}, Cerca, Trova})
            If ConSostituzione Then
                Dim Uno As New Button With {.Text = "Replace", .AutoSize = True}
                Dim Tutti As New Button With {.Text = "Replace all", .AutoSize = True}
                AddHandler Uno.Click, Sub()
                                          If Editor.SelectedText.Equals(Cerca.Text, StringComparison.CurrentCultureIgnoreCase) AndAlso Cerca.Text <> "" Then Editor.SelectedText = Sostituisci.Text
                                          Editor.TrovaSuccessivo(Cerca.Text)
                                      End Sub
                AddHandler Tutti.Click, Sub() If Cerca.Text <> "" Then Editor.Text = Regex.Replace(Editor.Text, Regex.Escape(Cerca.Text), Sostituisci.Text.Replace("$", "$$"), RegexOptions.IgnoreCase)
                Pannello.Controls.AddRange({New Label With {.Text = "Replace with:", .AutoSize = True}, Sostituisci, Uno, Tutti})
            End If
            Controls.Add(Pannello)
            AcceptButton = Trova
        End Sub
    End Class

    ''' <summary>A small picture of the Target's whole text; a click moves the Target to that line.</summary>
    Public Class DocumentMap
        Inherits Control
        Private _Target As FastColoredTextBox

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Public Property Target As FastColoredTextBox
            Get
                Return _Target
            End Get
            Set(value As FastColoredTextBox)
                If _Target IsNot Nothing Then RemoveHandler _Target.TextChanged, AddressOf Aggiorna
                _Target = value
                If _Target IsNot Nothing Then AddHandler _Target.TextChanged, AddressOf Aggiorna
                Invalidate()
            End Set
        End Property

        Private Sub Aggiorna(sender As Object, e As TextChangedEventArgs)
            Invalidate()
        End Sub

        Private ReadOnly Property AltezzaRiga As Single
            Get
                Return Math.Max(2.0F, Math.Min(6.0F, CSng(Height) / Math.Max(1, _Target.Lines.Length)))
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _Target Is Nothing Then Return
            Using Carattere As New Font(_Target.Font.FontFamily, AltezzaRiga * 0.8F, GraphicsUnit.Pixel)
                Dim Y As Single = 0
                For Each Riga In _Target.Lines
                    e.Graphics.DrawString(Riga, Carattere, Brushes.DimGray, 0, Y)
                    Y += AltezzaRiga
                    If Y > Height Then Exit For
                Next
            End Using
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If _Target Is Nothing Then Return
            Dim Riga As Integer = Math.Min(CInt(e.Y / AltezzaRiga), _Target.Lines.Length - 1)
            If Riga < 0 Then Return
            _Target.Select(_Target.GetFirstCharIndexFromLine(Riga), 0)
            _Target.ScrollToCaret()
            _Target.Focus()
        End Sub
    End Class
End Namespace
