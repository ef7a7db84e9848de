' Stand-in for TX Text Control (TXTextControl.TextControl): a control that holds a text document (see
' Documento.vb), loads and saves it (as its own XML, the "XMLFormat"), appends documents, shows its pages,
' prints them and writes them as PDF. Numbers of the enums that callers cast: BinaryStreamType 2 = XMLFormat,
' MeasuringUnit 4 = Millimeter, AppendSettings 4 = StartWithNewSection (the appended text starts a new page).
Namespace TXTextControl

    ''' <summary>
    ''' Only XMLFormat exists here. TX Text Control's BinaryStreamType also has other formats, such
    ''' as its internal format and MS Word, which this stub can neither read nor write.
    ''' </summary>
    Public Enum BinaryStreamType
        XMLFormat = 2
    End Enum

    ''' <summary>File formats of Load and Save by file name.</summary>
    Public Enum StreamType
        ''' <summary>
        ''' This stub has only these three formats, while TX Text Control's StreamType also has RTF,
        ''' HTML, DOCX and others. Load here throws NotSupportedException for AdobePDF.
        ''' </summary>
        PlainText = 1
        XMLFormat = 2
        AdobePDF = 3
    End Enum

    Public Enum MeasuringUnit
        Twips = 0
        Millimeter = 4
    End Enum

    <Flags>
    Public Enum AppendSettings
        None = 0
        StartWithNewParagraph = 1
        StartWithNewSection = 4
    End Enum

    ''' <summary>The page's size in the control's PageUnit, as set (Landscape turns the page, not these).</summary>
    Public Class PageSize
        Private ReadOnly C As TextControl
        Friend Sub New(C As TextControl)
            Me.C = C
        End Sub
        Public Property Width As Single
            Get
                Return C.Doc.Larghezza / C.TwipPerUnita
            End Get
            Set(value As Single)
                C.Doc.Larghezza = value * C.TwipPerUnita
                C.Doc.Cambiato()
            End Set
        End Property
        Public Property Height As Single
            Get
                Return C.Doc.Altezza / C.TwipPerUnita
            End Get
            Set(value As Single)
                C.Doc.Altezza = value * C.TwipPerUnita
                C.Doc.Cambiato()
            End Set
        End Property
    End Class

    ''' <summary>The page's margins in the control's PageUnit.</summary>
    Public Class PageMargins
        Private ReadOnly C As TextControl
        Friend Sub New(C As TextControl)
            Me.C = C
        End Sub
        Private Property Margine(i As Integer) As Single
            Get
                Return C.Doc.Margini(i) / C.TwipPerUnita
            End Get
            Set(value As Single)
                C.Doc.Margini(i) = value * C.TwipPerUnita
                C.Doc.Cambiato()
            End Set
        End Property
        Public Property Top As Single
            Get
                Return Margine(0)
            End Get
            Set(value As Single)
                Margine(0) = value
            End Set
        End Property
        Public Property Bottom As Single
            Get
                Return Margine(1)
            End Get
            Set(value As Single)
                Margine(1) = value
            End Set
        End Property
        Public Property Left As Single
            Get
                Return Margine(2)
            End Get
            Set(value As Single)
                Margine(2) = value
            End Set
        End Property
        Public Property Right As Single
            Get
                Return Margine(3)
            End Get
            Set(value As Single)
                Margine(3) = value
            End Set
        End Property
    End Class

    ''' <summary>The selected text (Start from 0); with Length 0 it is the input position.</summary>
    Public Class Selection
        Private ReadOnly Fonte As Func(Of Documento)
        Friend Sub New(Fonte As Func(Of Documento))
            Me.Fonte = Fonte
        End Sub

        Public Property Start As Integer
            Get
                Return Fonte().Cursore
            End Get
            Set(value As Integer)
                Dim D = Fonte()
                D.Cursore = Math.Max(0, Math.Min(value, D.Testo.Length))
                D.LunghezzaSel = Math.Min(D.LunghezzaSel, D.Testo.Length - D.Cursore)
                D.FormatoInput = Nothing
            End Set
        End Property
        Public Property Length As Integer
            Get
                Return Fonte().LunghezzaSel
            End Get
            Set(value As Integer)
                Dim D = Fonte()
                D.LunghezzaSel = Math.Max(0, Math.Min(value, D.Testo.Length - D.Cursore))
            End Set
        End Property
        Public Property Text As String
            Get
                Dim D = Fonte()
                Return D.Testo.ToString(D.Cursore, D.LunghezzaSel)
            End Get
            Set(value As String)
                Dim D = Fonte()
                D.Sostituisci(D.Cursore, D.LunghezzaSel, value, Digitato:=True)
            End Set
        End Property

        Public Property FontName As String
            Get
                Return Fmt().Nome
            End Get
            Set(value As String)
                Applica(Function(f) f.Con(Nome:=value))
            End Set
        End Property
        ''' <summary>In points.</summary>
        Public Property FontSize As Single
            Get
                Return Fmt().Dimensione
            End Get
            Set(value As Single)
                Applica(Function(f) f.Con(Dimensione:=value))
            End Set
        End Property
        Public Property Bold As Boolean
            Get
                Return Fmt().Grassetto
            End Get
            Set(value As Boolean)
                Applica(Function(f) f.Con(Grassetto:=value))
            End Set
        End Property
        Public Property Italic As Boolean
            Get
                Return Fmt().Corsivo
            End Get
            Set(value As Boolean)
                Applica(Function(f) f.Con(Corsivo:=value))
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return Fmt().Colore
            End Get
            Set(value As Color)
                Applica(Function(f) f.Con(Colore:=value))
            End Set
        End Property

        ''' <summary>Puts a saved document in place of the selection.</summary>
        Public Sub Load(Dati As Byte(), Formato As BinaryStreamType)
            ' Formato is ignored, so the bytes are always read by Documento.DaByte, whatever
            ' format the caller names.
            Dim Altro = Documento.DaByte(Dati)
            Dim D = Fonte()
            D.Sostituisci(D.Cursore, D.LunghezzaSel, "", Digitato:=True)
            D.InserisciDocumento(D.Cursore, Altro)
        End Sub

        Private Function Fmt() As Formato
            Dim D = Fonte()
            If D.FormatoInput IsNot Nothing Then Return D.FormatoInput
            If D.LunghezzaSel > 0 Then Return D.Formati(D.Cursore)
            Return If(D.Cursore > 0, D.Formati(D.Cursore - 1), Formato.Base)
        End Function

        Private Sub Applica(Cambia As Func(Of Formato, Formato))
            Dim D = Fonte()
            If D.LunghezzaSel = 0 Then
                D.FormatoInput = Cambia(Fmt())
                Return
            End If
            Dim Nuovi As New Dictionary(Of Formato, Formato)
            For k As Integer = D.Cursore To D.Cursore + D.LunghezzaSel - 1
                If Not Nuovi.ContainsKey(D.Formati(k)) Then Nuovi(D.Formati(k)) = Cambia(D.Formati(k))
                D.Formati(k) = Nuovi(D.Formati(k))
            Next
            D.Cambiato()
        End Sub
    End Class

    Public Class TextControl
        Inherits ScrollableControl

        Private _Doc As Documento
        Private _Selezione As Selection
        Private _PageSize As PageSize
        Private _PageMargins As PageMargins
        Private _TextFields As TextFieldCollection
        Private _Images As ImageCollection
        Private _Tables As TableCollection
        Private _TextFrames As TextFrameCollection
        Private _Lines As LineCollection
        Public Property PageUnit As MeasuringUnit = MeasuringUnit.Millimeter

        Public Sub New()
            Doc = New Documento
            Dim Fonte As Func(Of Documento) = Function() Doc
            _Selezione = New Selection(Fonte)
            _PageSize = New PageSize(Me)
            _PageMargins = New PageMargins(Me)
            _TextFields = New TextFieldCollection(Fonte)
            _Images = New ImageCollection(Fonte)
            _Tables = New TableCollection(Fonte)
            _TextFrames = New TextFrameCollection(Fonte)
            _Lines = New LineCollection(Fonte)
            AutoScroll = True
            DoubleBuffered = True
            BackColor = Color.Gray
        End Sub

        Friend Property Doc As Documento
            Get
                Return _Doc
            End Get
            Set(value As Documento)
                _Doc = value
                _Doc.AlCambio = AddressOf Invalidate
                For Each F In _Doc.Cornici
                    F.Doc.AlCambio = AddressOf _Doc.Cambiato
                Next
                Invalidate()
            End Set
        End Property

        Friend ReadOnly Property TwipPerUnita As Single
            Get
                Return If(PageUnit = MeasuringUnit.Millimeter, 1440 / 25.4F, 1)
            End Get
        End Property

        Public Overrides Property Text As String
            Get
                Return If(_Doc Is Nothing, "", _Doc.Testo.ToString)
            End Get
            Set(value As String)
                If _Doc Is Nothing Then Return
                Clear()
                _Doc.Sostituisci(0, 0, value, Digitato:=True)
            End Set
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return _Selezione
            End Get
        End Property
        Public ReadOnly Property PageSize As PageSize
            Get
                Return _PageSize
            End Get
        End Property
        Public ReadOnly Property PageMargins As PageMargins
            Get
                Return _PageMargins
            End Get
        End Property
        Public ReadOnly Property TextFields As TextFieldCollection
            Get
                Return _TextFields
            End Get
        End Property
        Public ReadOnly Property Images As ImageCollection
            Get
                Return _Images
            End Get
        End Property
        Public ReadOnly Property Tables As TableCollection
            Get
                Return _Tables
            End Get
        End Property
        Public ReadOnly Property TextFrames As TextFrameCollection
            Get
                Return _TextFrames
            End Get
        End Property
        Public ReadOnly Property Lines As LineCollection
            Get
                Return _Lines
            End Get
        End Property

        Public Property Landscape As Boolean
            Get
                Return Doc.Orizzontale
            End Get
            Set(value As Boolean)
                Doc.Orizzontale = value
                Doc.Cambiato()
            End Set
        End Property

        ''' <summary>The number of pages.</summary>
        Public ReadOnly Property Pages As Integer
            Get
                Return Doc.Impagina().Pagine
            End Get
        End Property

        Public Function GetPages() As PageCollection
            Return New PageCollection(Doc)
        End Function

        Public Overloads Sub [Select](Start As Integer, Length As Integer)
            Selection.Start = Start
            Selection.Length = Length
        End Sub

        ''' <summary>An empty document with the default page format.</summary>
        Public Sub ResetContents()
            Doc = New Documento
        End Sub

        ''' <summary>Removes all the text and what it holds; the page format stays.</summary>
        Public Sub Clear()
            Dim Vuoto As New Documento With {.Larghezza = Doc.Larghezza, .Altezza = Doc.Altezza, .Margini = Doc.Margini, .Orizzontale = Doc.Orizzontale}
            Doc = Vuoto
        End Sub

        ''' <summary>Takes a saved document, with its page format, in place of this one.</summary>
        Public Overloads Sub Load(Dati As Byte(), Formato As BinaryStreamType)
            Doc = Documento.DaByte(Dati)
        End Sub

        Public Overloads Sub Load(Percorso As String, Formato As StreamType)
            Select Case Formato
                Case StreamType.XMLFormat
                    Load(IO.File.ReadAllBytes(Percorso), BinaryStreamType.XMLFormat)
                Case StreamType.PlainText
                    Text = IO.File.ReadAllText(Percorso)
                Case Else
                    Throw New NotSupportedException(Formato.ToString)
            End Select
        End Sub

        ''' <summary>
        ''' Formato is ignored, and the bytes are always what Documento.InByte gives, whereas TX
        ''' Text Control writes the format it is asked for.
        ''' </summary>
        Public Overloads Sub Save(ByRef Dati As Byte(), Formato As BinaryStreamType)
            Dati = Doc.InByte()
        End Sub

        Public Overloads Sub Save(Percorso As String, Formato As StreamType)
            Select Case Formato
                Case StreamType.XMLFormat
                    IO.File.WriteAllBytes(Percorso, Doc.InByte())
                Case StreamType.PlainText
                    IO.File.WriteAllText(Percorso, Text.Replace(vbFormFeed, vbLf).Replace(vbLf, vbCrLf))
                Case StreamType.AdobePDF
                    IO.File.WriteAllBytes(Percorso, ScrittorePdf.Crea(Doc))
            End Select
        End Sub

        ''' <summary>Adds a saved document at the end; the input position goes to the end.</summary>
        Public Sub Append(Dati As Byte(), Formato As BinaryStreamType, Impostazioni As AppendSettings)
            Dim Altro = Documento.DaByte(Dati)
            Dim T = Doc.Testo
            Dim Ultimo As Char = If(T.Length > 0, T(T.Length - 1), vbFormFeed(0))
            If (Impostazioni And AppendSettings.StartWithNewSection) <> 0 AndAlso T.Length > 0 AndAlso Ultimo <> vbFormFeed Then
                Doc.Sostituisci(T.Length, 0, vbFormFeed)
            ElseIf (Impostazioni And AppendSettings.StartWithNewParagraph) <> 0 AndAlso T.Length > 0 AndAlso Ultimo <> vbLf AndAlso Ultimo <> vbFormFeed Then
                Doc.Sostituisci(T.Length, 0, vbLf)
            End If
            Doc.InserisciDocumento(T.Length, Altro)
        End Sub

        ''' <summary>Prints every page on the default printer.</summary>
        Public Sub Print(DocumentName As String)
            Dim I = Doc.Impagina()
            Dim Pagina As Integer = 0
            Using Stampa As New Printing.PrintDocument
                Stampa.DocumentName = DocumentName
                Stampa.DefaultPageSettings.Landscape = Doc.Orizzontale
                AddHandler Stampa.PrintPage, Sub(s, e)
                                                 Disegna(e.Graphics, I, Pagina, -e.PageSettings.HardMarginX, -e.PageSettings.HardMarginY, 100 / 1440.0F)
                                                 Pagina += 1
                                                 e.HasMorePages = Pagina < I.Pagine
                                             End Sub
                Stampa.Print()
            End Using
        End Sub

        ''' <summary>
        ''' Pages are drawn one below another at a fixed scale of 1/15 pixel per twip, and the class
        ''' handles no keys or mouse. So, unlike TX Text Control, nothing can be typed, selected or
        ''' zoomed on screen, and the text changes only through code.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim I = Doc.Impagina()
            Dim L As Single = Doc.LarghezzaPagina / 15, A As Single = Doc.AltezzaPagina / 15
            Dim Minima As New Size(CInt(L) + 20, CInt((A + 10) * I.Pagine) + 10)
            If AutoScrollMinSize <> Minima Then AutoScrollMinSize = Minima
            For p As Integer = 0 To I.Pagine - 1
                Dim X As Single = AutoScrollPosition.X + 10, Y As Single = AutoScrollPosition.Y + 10 + p * (A + 10)
                e.Graphics.FillRectangle(Brushes.White, X, Y, L, A)
                Disegna(e.Graphics, I, p, X, Y, 1 / 15.0F)
            Next
        End Sub

        ''' <summary>Draws a page with its corner at (X0, Y0), K units of G to a twip.</summary>
        Friend Shared Sub Disegna(G As Graphics, I As Impaginazione, Pagina As Integer, X0 As Single, Y0 As Single, K As Single)
            For Each P In I.Pezzi.Where(Function(x) x.Pagina = Pagina)
                Dim R As New RectangleF(X0 + P.X * K, Y0 + P.Y * K, P.L * K, P.A * K)
                If Not P.Sfondo.IsEmpty Then
                    Using B As New SolidBrush(P.Sfondo)
                        G.FillRectangle(B, R)
                    End Using
                End If
                If P.Bordo > 0 Then
                    Using Penna As New Pen(Color.Black, P.Bordo * K)
                        G.DrawRectangle(Penna, R.X, R.Y, R.Width, R.Height)
                    End Using
                End If
                If P.Figura IsNot Nothing Then G.DrawImage(P.Figura, R)
                If P.Testo IsNot Nothing Then
                    ' the font sized in G's units, so that the text takes the place the layout gave it
                    Using B As New SolidBrush(P.Fmt.Colore), Carattere As New Font(P.Fmt.Carattere().FontFamily, P.Fmt.Dimensione * 20 * K, P.Fmt.Carattere().Style, GraphicsUnit.World)
                        G.DrawString(P.Testo, Carattere, B, R.Location, Formato.FormatoStringa)
                    End Using
                End If
            Next
        End Sub
    End Class
End Namespace
