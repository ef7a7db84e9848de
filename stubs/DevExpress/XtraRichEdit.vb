' Stand-in for DevExpress (DevExpress.XtraRichEdit and its API.Native, Commands and Services namespaces):
' part of the DevExpress stand-in, written from the project's calls. The editor is a plain RichTextBox;
' syntax highlighting colours the given ranges of its text.
Imports DevExpress.XtraRichEdit.API.Native

Namespace DevExpress.XtraRichEdit

    Public Enum RichEditCommandId
        InsertParagraph
        InsertLineBreak
        InsertColumnBreak
        InsertPageBreak
    End Enum

    Public Class RichEditControl
        Inherits RichTextBox

        Public Sub New()
            Document = New Document(Me)
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Options As New OpzioniEditor
        Public ReadOnly Property ActiveView As RichEditControl
            Get
                Return Me
            End Get
        End Property

        Public Class OpzioniEditor
            Public ReadOnly Property DocumentSaveOptions As New OpzioniSalvataggio
        End Class

        Public Class OpzioniSalvataggio
            Public Property CurrentFileName As String = ""
        End Class
    End Class

End Namespace

Namespace DevExpress.XtraRichEdit.API.Native

    ''' <summary>The text of a RichEditControl, seen as paragraphs (lines).</summary>
    Public Class Document
        Private ReadOnly _editor As RichEditControl

        Friend Sub New(ByVal editor As RichEditControl)
            _editor = editor
        End Sub

        Public ReadOnly Property Paragraphs As IList(Of Paragraph)
            Get
                Dim elenco As New List(Of Paragraph)
                Dim inizio As Integer = 0
                For Each riga As String In _editor.Text.Split(ChrW(10))
                    elenco.Add(New Paragraph(inizio))
                    inizio += riga.Length + 1
                Next
                Return elenco
            End Get
        End Property

        ''' <summary>
        ''' The properties returned here are a new object tied to no text, and EndUpdateCharacters
        ''' does nothing, so no change made through them reaches the editor, unlike DevExpress,
        ''' which applies them to the given range.
        ''' </summary>
        Public Function BeginUpdateCharacters(ByVal start As Integer, ByVal length As Integer) As CharacterProperties
            Return New CharacterProperties
        End Function

        Public Sub EndUpdateCharacters(ByVal properties As CharacterProperties)
        End Sub

        ''' <summary>Gives each token's range its fore colour; the rest of the text is left as it is.</summary>
        Public Sub ApplySyntaxHighlight(ByVal tokens As List(Of SyntaxHighlightToken))
            Dim inizio As Integer = _editor.SelectionStart, lunghezza As Integer = _editor.SelectionLength
            For Each t As SyntaxHighlightToken In tokens
                If t Is Nothing OrElse t.Start < 0 OrElse t.Start + t.Length > _editor.TextLength Then Continue For
                _editor.Select(t.Start, t.Length)
                _editor.SelectionColor = t.Properties.ForeColor
            Next
            _editor.Select(inizio, lunghezza)
        End Sub
    End Class

    Public Class Paragraph
        Friend ReadOnly Inizio As Integer
        Friend Sub New(ByVal inizio As Integer)
            Me.Inizio = inizio
        End Sub
    End Class

    Public Class CharacterProperties
    End Class

    Public Class SyntaxHighlightProperties
        Public Property ForeColor As Color
    End Class

    Public Class SyntaxHighlightToken
        Friend ReadOnly Start, Length As Integer
        Friend ReadOnly Properties As SyntaxHighlightProperties
        Public Sub New(ByVal start As Integer, ByVal length As Integer, ByVal properties As SyntaxHighlightProperties)
            Me.Start = start
            Me.Length = length
            Me.Properties = properties
        End Sub
    End Class

    ''' <summary>Not a DevExpress type: the helper that FEditorScript's highlighter calls and that the project lacks.</summary>
    Public NotInheritable Class DocumentHelper
        Public Shared Function GetParagraphStart(ByVal paragraph As Paragraph) As Integer
            Return paragraph.Inizio
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraRichEdit.Commands

    Public Class RichEditCommand
    End Class

End Namespace

Namespace DevExpress.XtraRichEdit.Services

    Public Interface IRichEditCommandFactoryService
        Function CreateCommand(ByVal id As RichEditCommandId) As Commands.RichEditCommand
    End Interface

    Public Interface ISyntaxHighlightService
        Sub Execute()
        Sub ForceExecute()
    End Interface

End Namespace
