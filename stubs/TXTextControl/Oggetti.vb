' Stand-in for TX Text Control (TXTextControl): the things a document holds (text fields, images, tables,
' text frames), its lines and pages, and their collections. Positions given to and read from callers
' count characters: TextField.Start and Page.Start from 1, TextPosition and Selection.Start from 0.
' Sizes and places are in twips.
Namespace TXTextControl

    Public Enum ImageInsertionMode
        AsCharacter = 1
        DisplaceText = 2
        AboveTheText = 4
        BelowTheText = 8
    End Enum

    Public Enum TextFrameInsertionMode
        AsCharacter = 1
        DisplaceText = 2
        AboveTheText = 4
        BelowTheText = 8
    End Enum

    ''' <summary>A named span of the text; setting Text replaces the span's characters.</summary>
    Public Class TextField
        Public Property Name As String = ""
        Public Property ID As Integer
        Friend Doc As Documento
        Friend Inizio, Lunghezza As Integer
        Private _Testo As String = ""

        Public Sub New()
        End Sub
        Public Sub New(Text As String)
            _Testo = Text
        End Sub

        Public Property Text As String
            Get
                Return If(Doc Is Nothing, _Testo, Doc.Testo.ToString(Inizio, Lunghezza))
            End Get
            Set(value As String)
                If Doc Is Nothing Then _Testo = value Else Doc.Sostituisci(Inizio, Lunghezza, value, Me)
            End Set
        End Property
        Public ReadOnly Property Start As Integer
            Get
                Return Inizio + 1
            End Get
        End Property
        Public ReadOnly Property Length As Integer
            Get
                Return If(Doc Is Nothing, _Testo.Length, Lunghezza)
            End Get
        End Property
    End Class

    Public Class TextFieldCollection
        Implements IEnumerable
        Private ReadOnly Fonte As Func(Of Documento)
        Friend Sub New(Fonte As Func(Of Documento))
            Me.Fonte = Fonte
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Fonte().Campi.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As TextField
            Get
                Return Fonte().Campi(Index)
            End Get
        End Property

        ''' <summary>Puts the field, with its text, at the input position, as typed text.</summary>
        Public Function Add(Campo As TextField) As Boolean
            Dim D = Fonte()
            Dim T As String = Campo.Text
            Campo.Inizio = D.Cursore
            Campo.Lunghezza = 0
            Campo.Doc = D
            D.Campi.Add(Campo)
            D.Ordina()
            D.Sostituisci(Campo.Inizio, 0, T, Campo, Digitato:=True)
            Return True
        End Function

        ''' <summary>Removes the field; its text stays in the document only with KeepText.</summary>
        Public Function Remove(Campo As TextField, Optional KeepText As Boolean = False) As Boolean
            Dim D = Fonte()
            If Not D.Campi.Remove(Campo) Then Return False
            Dim T As String = Campo.Text
            If Not KeepText Then D.Sostituisci(Campo.Inizio, Campo.Lunghezza, "")
            Campo.Doc = Nothing
            Campo.Text = T
            D.Cambiato()
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Fonte().Campi.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Image
        Public Property Name As String = ""
        ''' <summary>The picture's size (twips) before scaling; scalings are percent.</summary>
        Public Property Size As Size
        Public Property HorizontalScaling As Integer = 100
        Public Property VerticalScaling As Integer = 100
        ''' <summary>Place of an image that is not a character, from the corner of the page's text area.</summary>
        Public Property Location As Point
        Public Property TextPosition As Integer
        Public Property InsertionMode As ImageInsertionMode = ImageInsertionMode.AsCharacter
        Friend Figura As Drawing.Image

        Public Sub New(Figura As Drawing.Image)
            Me.Figura = Figura
            Size = New Size(Figura.Width * 15, Figura.Height * 15)
        End Sub

        Friend ReadOnly Property LarghezzaVista As Single
            Get
                Return Size.Width * HorizontalScaling / 100.0F
            End Get
        End Property
        Friend ReadOnly Property AltezzaVista As Single
            Get
                Return Size.Height * VerticalScaling / 100.0F
            End Get
        End Property
    End Class

    Public Class ImageCollection
        Implements IEnumerable
        Private ReadOnly Fonte As Func(Of Documento)
        Friend Sub New(Fonte As Func(Of Documento))
            Me.Fonte = Fonte
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Fonte().Immagini.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As Image
            Get
                Return Fonte().Immagini(Index)
            End Get
        End Property

        ''' <summary>Puts the image in the text, as a character at TextPosition (-1: the input position).</summary>
        Public Function Add(Immagine As Image, TextPosition As Integer) As Boolean
            Immagine.InsertionMode = ImageInsertionMode.AsCharacter
            Return Metti(Immagine, TextPosition)
        End Function

        ''' <summary>Puts the image at Location on the page of the input position.</summary>
        Public Function Add(Immagine As Image, Location As Point, InsertionMode As ImageInsertionMode) As Boolean
            Immagine.Location = Location
            Immagine.InsertionMode = InsertionMode
            Return Metti(Immagine, -1)
        End Function

        Private Function Metti(Immagine As Image, Posizione As Integer) As Boolean
            Dim D = Fonte()
            Immagine.TextPosition = If(Posizione < 0, D.Cursore, Math.Min(Posizione, D.Testo.Length))
            D.Immagini.Add(Immagine)
            D.Ordina()
            D.Cambiato()
            Return True
        End Function

        Public Function Remove(Immagine As Image) As Boolean
            Dim D = Fonte()
            Dim Tolta As Boolean = D.Immagini.Remove(Immagine)
            D.Cambiato()
            Return Tolta
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Fonte().Immagini.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A table: Rows paragraphs from its start, each split into Columns cells by tabs.</summary>
    Public Class Table
        Friend Doc As Documento
        Friend Inizio, Righe, Colonne As Integer
        Private ReadOnly _Celle As TableCellCollection

        Friend Sub New(Doc As Documento, Inizio As Integer, Righe As Integer, Colonne As Integer)
            Me.Doc = Doc
            Me.Inizio = Inizio
            Me.Righe = Righe
            Me.Colonne = Colonne
            _Celle = New TableCellCollection(Me)
        End Sub

        Public ReadOnly Property Cells As TableCellCollection
            Get
                Return _Celle
            End Get
        End Property

        ''' <summary>Start and length of a cell's text (row and column from 1).</summary>
        Friend Function Campo(Riga As Integer, Colonna As Integer) As Integer()
            Dim P As Integer = Inizio
            For r As Integer = 2 To Riga
                P = Doc.FineParagrafo(P) + 1
            Next
            Dim Fine As Integer = Doc.FineParagrafo(P)
            For c As Integer = 2 To Colonna
                Dim Tab As Integer = Doc.Testo.ToString(P, Fine - P).IndexOf(vbTab)
                P = If(Tab < 0, Fine, P + Tab + 1)
            Next
            Dim Dopo As Integer = Doc.Testo.ToString(P, Fine - P).IndexOf(vbTab)
            Return {P, If(Dopo < 0 OrElse Colonna = Colonne, Fine, P + Dopo) - P}
        End Function
    End Class

    Public Class TableCellCollection
        Implements IEnumerable
        Private ReadOnly Celle As New List(Of TableCell)
        Friend Sub New(Tabella As Table)
            For r As Integer = 1 To Tabella.Righe
                For c As Integer = 1 To Tabella.Colonne
                    Celle.Add(New TableCell With {.Tabella = Tabella, .Row = r, .Column = c})
                Next
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Celle.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Row As Integer, Column As Integer) As TableCell
            Get
                Return Celle.First(Function(c) c.Row = Row AndAlso c.Column = Column)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Celle.GetEnumerator()
        End Function
    End Class

    Public Class TableCell
        Friend Tabella As Table
        Public Property Row As Integer
        Public Property Column As Integer
        Public ReadOnly Property CellFormat As New TableCellFormat

        Public Property Text As String
            Get
                Dim C = Tabella.Campo(Row, Column)
                Return Tabella.Doc.Testo.ToString(C(0), C(1))
            End Get
            Set(value As String)
                Dim C = Tabella.Campo(Row, Column)
                ' Tabs and line feeds in the new text become spaces, so a cell here always holds a
                ' single line of one paragraph. TX Text Control table cells can hold several
                ' paragraphs.
                Tabella.Doc.Sostituisci(C(0), C(1), Replace(Replace(value, vbTab, " "), vbLf, " "))
            End Set
        End Property
    End Class

    Public Class TableCellFormat
        Public Property BackColor As Color
    End Class

    Public Class TableCollection
        Implements IEnumerable
        Private ReadOnly Fonte As Func(Of Documento)
        Friend Sub New(Fonte As Func(Of Documento))
            Me.Fonte = Fonte
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Fonte().Tabelle.Count
            End Get
        End Property

        ''' <summary>Puts an empty table in a new paragraph at the input position; input goes on in the paragraph after it.</summary>
        Public Function Add(Rows As Integer, Columns As Integer) As Boolean
            Dim D = Fonte()
            Dim P As Integer = D.Cursore
            If P > 0 AndAlso D.Testo(P - 1) <> vbLf AndAlso D.Testo(P - 1) <> vbFormFeed Then
                D.Sostituisci(P, 0, vbLf)
                P += 1
            End If
            Dim Riga As String = New String(CChar(vbTab), Columns - 1)
            Dim Righe As String = String.Join(vbLf, Enumerable.Repeat(Riga, Rows)) & vbLf
            D.Sostituisci(P, 0, Righe)
            D.Tabelle.Add(New Table(D, P, Rows, Columns))
            D.Ordina()
            D.Cursore = P + Righe.Length
            D.Cambiato()
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Fonte().Tabelle.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A box of text placed on the page of its anchor; it holds a document of its own.</summary>
    Public Class TextFrame
        Public Property Size As Size
        Public Property Location As Point
        Public Property BorderWidth As Integer = 1
        ''' <summary>Margins inside the frame, in the order top, bottom, right, left.</summary>
        Public Property InternalMargins As Integer() = {0, 0, 0, 0}
        Friend Doc As New Documento
        Friend Ancora As Integer
        Private ReadOnly _Selezione As Selection

        Public Sub New(Size As Size)
            Me.Size = Size
            _Selezione = New Selection(Function() Doc)
        End Sub

        Public ReadOnly Property Selection As Selection
            Get
                Return _Selezione
            End Get
        End Property
    End Class

    Public Class TextFrameCollection
        Implements IEnumerable
        Private ReadOnly Fonte As Func(Of Documento)
        Friend Sub New(Fonte As Func(Of Documento))
            Me.Fonte = Fonte
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Fonte().Cornici.Count
            End Get
        End Property

        ''' <summary>Puts the frame at Location on the page of TextPosition (-1: the input position).</summary>
        Public Function Add(Cornice As TextFrame, Location As Point, TextPosition As Integer, InsertionMode As TextFrameInsertionMode) As Boolean
            Dim D = Fonte()
            Cornice.Location = Location
            ' The InsertionMode argument is ignored: every frame is drawn over the text at
            ' Location on its anchor's page. TX Text Control places and wraps the frame according
            ' to the mode it is given.
            Cornice.Ancora = If(TextPosition < 0, D.Cursore, TextPosition)
            D.Cornici.Add(Cornice)
            Cornice.Doc.AlCambio = AddressOf D.Cambiato
            D.Cambiato()
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Fonte().Cornici.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Line
        Public ReadOnly Property Number As Integer
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer
        ''' <summary>The line's box in twips; Y counts from the top of the text, pages laid end to end.</summary>
        Public ReadOnly Property TextBounds As Rectangle
        Friend Sub New(Numero As Integer, Inizio As Integer, Lunghezza As Integer, Riquadro As Rectangle)
            Number = Numero
            Start = Inizio
            Length = Lunghezza
            TextBounds = Riquadro
        End Sub
    End Class

    ''' <summary>The lines of the layout, from 1; the last one is the document's end, below the text.</summary>
    Public Class LineCollection
        Private ReadOnly Fonte As Func(Of Documento)
        Friend Sub New(Fonte As Func(Of Documento))
            Me.Fonte = Fonte
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Fonte().Impagina().Righe.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Number As Integer) As Line
            Get
                Dim D = Fonte()
                Dim R = D.Impagina().Righe(Number - 1)
                Dim H As Single = D.AltezzaPagina - D.Margini(0) - D.Margini(1)
                Return New Line(Number, R.Inizio + 1, R.Lunghezza, New Rectangle(CInt(D.Margini(2)), CInt(R.Pagina * H + R.Y), CInt(D.LarghezzaPagina - D.Margini(2) - D.Margini(3)), CInt(R.Altezza)))
            End Get
        End Property
    End Class

    Public Class Page
        Public ReadOnly Property Number As Integer
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer
        Friend Sub New(Numero As Integer, Inizio As Integer, Lunghezza As Integer)
            Number = Numero
            Start = Inizio
            Length = Lunghezza
        End Sub
    End Class

    ''' <summary>The pages as laid out when GetPages was called.</summary>
    Public Class PageCollection
        Implements IEnumerable
        Private ReadOnly Pagine As New List(Of Page)

        Friend Sub New(D As Documento)
            Dim I = D.Impagina()
            For p As Integer = 0 To I.Pagine - 1
                Dim Righe = I.Righe.Where(Function(r) r.Pagina = p).ToList()
                Pagine.Add(New Page(p + 1, If(Righe.Count = 0, D.Testo.Length, Righe(0).Inizio) + 1, Righe.Sum(Function(r) r.Lunghezza)))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Pagine.Count
            End Get
        End Property

        Public Function GetEnumerator() As PageEnumerator
            Return New PageEnumerator(Pagine)
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Class PageEnumerator
            Implements IEnumerator
            Private ReadOnly Pagine As List(Of Page)
            Private Indice As Integer = -1
            Friend Sub New(Pagine As List(Of Page))
                Me.Pagine = Pagine
            End Sub
            Public ReadOnly Property Current As Page
                Get
                    Return Pagine(Indice)
                End Get
            End Property
            Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If Indice < Pagine.Count - 1 Then Indice += 1 : Return True
                Return False
            End Function
            Public Sub Reset() Implements IEnumerator.Reset
                Indice = -1
            End Sub
        End Class
    End Class
End Namespace
