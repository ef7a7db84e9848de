' Stand-in for TX Text Control (TXTextControl): the document that a TextControl or a TextFrame holds.
' Plain text in paragraphs ("\n"; a form feed "\f" also ends the page), a character format per character,
' text fields over spans of the text, images, tables (each row is a paragraph, cells are split by tabs)
' and text frames anchored at text positions, and the page format. Saved and loaded as XML. Lengths are
' in twips (1/1440 inch) inside; the layout wraps the text into lines and pages.
Imports System.Xml.Linq

Namespace TXTextControl

    ''' <summary>A character format; instances are never changed, so characters share them.</summary>
    Friend Class Formato
        Public Shared ReadOnly Base As New Formato
        Public Nome As String = "Arial"
        Public Dimensione As Single = 10
        Public Grassetto, Corsivo, Sottolineato As Boolean
        Public Colore As Color = Color.Black
        Private _Carattere As Font

        Public Function Con(Optional Nome As String = Nothing, Optional Dimensione As Single = 0, Optional Grassetto As Boolean? = Nothing, Optional Corsivo As Boolean? = Nothing, Optional Sottolineato As Boolean? = Nothing, Optional Colore As Color? = Nothing) As Formato
            Return New Formato With {.Nome = If(Nome, Me.Nome), .Dimensione = If(Dimensione > 0, Dimensione, Me.Dimensione), .Grassetto = If(Grassetto, Me.Grassetto),
                .Corsivo = If(Corsivo, Me.Corsivo), .Sottolineato = If(Sottolineato, Me.Sottolineato), .Colore = If(Colore, Me.Colore)}
        End Function

        Public ReadOnly Property Chiave As String
            Get
                Return Nome & "|" & Dimensione & "|" & Grassetto & "|" & Corsivo & "|" & Sottolineato & "|" & Colore.ToArgb
            End Get
        End Property

        Public Function Carattere() As Font
            If _Carattere Is Nothing Then _Carattere = New Font(Nome, Dimensione, If(Grassetto, FontStyle.Bold, 0) Or If(Corsivo, FontStyle.Italic, 0) Or If(Sottolineato, FontStyle.Underline, 0), GraphicsUnit.Point)
            Return _Carattere
        End Function

        ' Measures in pixels on a bitmap's graphics (libgdiplus measures in pixels whatever the page unit).
        Private Shared ReadOnly Misura As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        Friend Shared ReadOnly FormatoStringa As StringFormat = CreaFormatoStringa()
        Private Shared Function CreaFormatoStringa() As StringFormat
            Dim F = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
            F.FormatFlags = F.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
            Return F
        End Function

        Public Function Larghezza(Testo As String) As Single
            SyncLock Misura
                Return Misura.MeasureString(Testo, Carattere(), PointF.Empty, FormatoStringa).Width * 1440 / Misura.DpiX
            End SyncLock
        End Function

        Public Function Altezza() As Single
            SyncLock Misura
                Return Carattere().GetHeight(Misura) * 1440 / Misura.DpiY
            End SyncLock
        End Function
    End Class

    ''' <summary>One line of the layout: its characters, page and place (twips from the top of the page's text area).</summary>
    Friend Class Riga
        Public Inizio, Lunghezza, Pagina As Integer
        Public Y, Altezza As Single
    End Class

    ''' <summary>One thing to draw: text, an image, or a cell (background and border); twips from the page's corner.</summary>
    Friend Class Pezzo
        Public Pagina As Integer
        Public X, Y, L, A As Single
        Public Testo As String
        Public Fmt As Formato
        Public Figura As Drawing.Image
        Public Sfondo As Color
        Public Bordo As Single
    End Class

    Friend Class Impaginazione
        Public Righe As New List(Of Riga)
        Public Pezzi As New List(Of Pezzo)
        Public Pagine As Integer = 1
    End Class

    Friend Class Documento
        Public Testo As New Text.StringBuilder
        Public Formati As New List(Of Formato)
        Public Campi As New List(Of TextField)
        Public Immagini As New List(Of Image)
        Public Tabelle As New List(Of Table)
        Public Cornici As New List(Of TextFrame)
        ' Page format in twips (A4, 10 mm margins); margins are top, bottom, left, right.
        Public Larghezza As Single = 11906, Altezza As Single = 16838
        Public Margini As Single() = {567, 567, 567, 567}
        Public Orizzontale As Boolean
        ' The selection (input position) and the format that text typed there takes, if one was set.
        Public Cursore, LunghezzaSel As Integer
        Public FormatoInput As Formato
        Public Versione As Integer
        Public AlCambio As Action
        Private _Impaginazione As Impaginazione
        Private _VersioneImpaginata As Integer = -1

        Public Sub Cambiato()
            Versione += 1
            If AlCambio IsNot Nothing Then AlCambio()
        End Sub

        Public ReadOnly Property LarghezzaPagina As Single
            Get
                Return If(Orizzontale, Altezza, Larghezza)
            End Get
        End Property
        Public ReadOnly Property AltezzaPagina As Single
            Get
                Return If(Orizzontale, Larghezza, Altezza)
            End Get
        End Property

        ''' <summary>Replaces Lun characters at Pos with Nuovo (formatted as Fmt or as the text it replaces), moving what follows.</summary>
        ''' <remarks>Typed text (Digitato) takes the input format and moves the input position after it.</remarks>
        Public Sub Sostituisci(Pos As Integer, Lun As Integer, Nuovo As String, Optional Proprio As TextField = Nothing, Optional Digitato As Boolean = False)
            Nuovo = If(Nuovo, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Dim Fmt As Formato = If(Digitato, FormatoInput, Nothing)
            If Fmt Is Nothing Then Fmt = If(Lun > 0, Formati(Pos), If(Pos > 0, Formati(Pos - 1), Formato.Base))
            Inserisci(Pos, Lun, Nuovo, Enumerable.Repeat(Fmt, Nuovo.Length), Proprio, Digitato)
        End Sub

        Private Sub Inserisci(Pos As Integer, Lun As Integer, Nuovo As String, Fmts As IEnumerable(Of Formato), Proprio As TextField, MuoviCursore As Boolean)
            Testo.Remove(Pos, Lun).Insert(Pos, Nuovo)
            Formati.RemoveRange(Pos, Lun)
            Formati.InsertRange(Pos, Fmts)
            Dim D As Integer = Nuovo.Length - Lun
            For Each C As TextField In Campi
                If C Is Proprio Then
                    C.Lunghezza += D
                ElseIf C.Inizio >= Pos + Lun Then
                    C.Inizio += D
                ElseIf C.Inizio <= Pos AndAlso Pos + Lun <= C.Inizio + C.Lunghezza AndAlso (Lun > 0 OrElse Pos < C.Inizio + C.Lunghezza) Then
                    ' an edit inside the field (text put at its edges stays outside)
                    C.Lunghezza += D
                End If
            Next
            For Each I As Image In Immagini
                I.TextPosition = Sposta(I.TextPosition, Pos, Lun, D)
            Next
            For Each T As Table In Tabelle
                T.Inizio = Sposta(T.Inizio, Pos, Lun, D)
            Next
            For Each F As TextFrame In Cornici
                F.Ancora = Sposta(F.Ancora, Pos, Lun, D)
            Next
            If MuoviCursore Then
                Cursore = Pos + Nuovo.Length
                LunghezzaSel = 0
            Else
                Cursore = Sposta(Cursore, Pos, Lun, D)
            End If
            Cambiato()
        End Sub

        Private Shared Function Sposta(A As Integer, Pos As Integer, Lun As Integer, D As Integer) As Integer
            If A >= Pos + Lun AndAlso (Lun > 0 OrElse A > Pos) Then Return A + D
            Return If(A > Pos, Pos, A)
        End Function

        ''' <summary>Puts another document's whole content at Pos (its page format is not taken).</summary>
        Public Sub InserisciDocumento(Pos As Integer, Altro As Documento)
            Inserisci(Pos, 0, Altro.Testo.ToString, Altro.Formati, Nothing, True)
            For Each C In Altro.Campi : C.Inizio += Pos : C.Doc = Me : Campi.Add(C) : Next
            For Each I In Altro.Immagini : I.TextPosition += Pos : Immagini.Add(I) : Next
            For Each T In Altro.Tabelle : T.Inizio += Pos : T.Doc = Me : Tabelle.Add(T) : Next
            For Each F In Altro.Cornici : F.Ancora += Pos : Cornici.Add(F) : Next
            Ordina()
            Cursore = Pos + Altro.Testo.Length
            Cambiato()
        End Sub

        Public Sub Ordina()
            Campi = Campi.OrderBy(Function(c) c.Inizio).ToList()
            Immagini = Immagini.OrderBy(Function(i) i.TextPosition).ToList()
            Tabelle = Tabelle.OrderBy(Function(t) t.Inizio).ToList()
        End Sub

        ''' <summary>The end (exclusive) of the paragraph that starts at P: the next "\n" or "\f", or the text's end.</summary>
        Public Function FineParagrafo(P As Integer) As Integer
            While P < Testo.Length AndAlso Testo(P) <> vbLf AndAlso Testo(P) <> vbFormFeed
                P += 1
            End While
            Return P
        End Function

        ' ---- XML ----

        Public Function InXml() As XElement
            Dim X As New XElement("txdoc", New XAttribute("w", Larghezza), New XAttribute("h", Altezza), New XAttribute("m", String.Join(",", Margini.Select(Function(m) m.ToString(Globalization.CultureInfo.InvariantCulture)))), New XAttribute("landscape", Orizzontale))
            Dim T As New XElement("text")
            For Each Parte In Testo.ToString.Split(vbFormFeed(0))
                If T.Nodes.Any Then T.Add(New XElement("pb"))
                T.Add(New XText(Parte))
            Next
            X.Add(T)
            Dim i As Integer = 0
            While i < Formati.Count
                Dim j As Integer = i
                While j < Formati.Count AndAlso Formati(j).Chiave = Formati(i).Chiave
                    j += 1
                End While
                Dim F = Formati(i)
                If F.Chiave <> Formato.Base.Chiave Then X.Add(New XElement("f", New XAttribute("s", i), New XAttribute("n", j - i), New XAttribute("font", F.Nome), New XAttribute("size", F.Dimensione),
                    New XAttribute("b", F.Grassetto), New XAttribute("i", F.Corsivo), New XAttribute("u", F.Sottolineato), New XAttribute("c", F.Colore.ToArgb)))
                i = j
            End While
            For Each C In Campi
                X.Add(New XElement("field", New XAttribute("s", C.Inizio), New XAttribute("n", C.Lunghezza), New XAttribute("name", If(C.Name, ""))))
            Next
            For Each Im In Immagini
                Dim Flusso As New IO.MemoryStream
                Im.Figura.Save(Flusso, Imaging.ImageFormat.Png)
                X.Add(New XElement("img", New XAttribute("pos", Im.TextPosition), New XAttribute("mode", CInt(Im.InsertionMode)), New XAttribute("x", Im.Location.X), New XAttribute("y", Im.Location.Y),
                    New XAttribute("w", Im.Size.Width), New XAttribute("h", Im.Size.Height), New XAttribute("hs", Im.HorizontalScaling), New XAttribute("vs", Im.VerticalScaling), New XAttribute("name", If(Im.Name, "")),
                    Convert.ToBase64String(Flusso.ToArray())))
            Next
            For Each Tb In Tabelle
                Dim E As New XElement("table", New XAttribute("pos", Tb.Inizio), New XAttribute("rows", Tb.Righe), New XAttribute("cols", Tb.Colonne))
                For Each Cella As TableCell In Tb.Cells
                    If Not Cella.CellFormat.BackColor.IsEmpty Then E.Add(New XElement("cell", New XAttribute("r", Cella.Row), New XAttribute("c", Cella.Column), New XAttribute("bg", Cella.CellFormat.BackColor.ToArgb)))
                Next
                X.Add(E)
            Next
            For Each F In Cornici
                X.Add(New XElement("frame", New XAttribute("pos", F.Ancora), New XAttribute("x", F.Location.X), New XAttribute("y", F.Location.Y), New XAttribute("w", F.Size.Width), New XAttribute("h", F.Size.Height),
                    New XAttribute("border", F.BorderWidth), New XAttribute("m", String.Join(",", F.InternalMargins)), F.Doc.InXml()))
            Next
            Return X
        End Function

        Public Shared Function DaXml(X As XElement) As Documento
            Dim D As New Documento With {.Larghezza = Num(X.@w), .Altezza = Num(X.@h), .Margini = X.@m.Split(","c).Select(Function(s) Num(s)).ToArray(), .Orizzontale = CBool(X.@landscape)}
            For Each N In X.Element("text").Nodes
                D.Testo.Append(If(TypeOf N Is XText, CType(N, XText).Value, vbFormFeed))
            Next
            D.Formati.AddRange(Enumerable.Repeat(Formato.Base, D.Testo.Length))
            For Each F In X.Elements("f")
                Dim Fm = Formato.Base.Con(F.@font, Num(F.@size), CBool(F.@b), CBool(F.@i), CBool(F.@u), Color.FromArgb(CInt(F.@c)))
                For k As Integer = CInt(F.@s) To CInt(F.@s) + CInt(F.@n) - 1
                    D.Formati(k) = Fm
                Next
            Next
            For Each C In X.Elements("field")
                D.Campi.Add(New TextField With {.Name = C.@name, .Inizio = CInt(C.@s), .Lunghezza = CInt(C.@n), .Doc = D})
            Next
            For Each I In X.Elements("img")
                D.Immagini.Add(New Image(Drawing.Image.FromStream(New IO.MemoryStream(Convert.FromBase64String(I.Value)))) With {
                    .TextPosition = CInt(I.@pos), .InsertionMode = CType(CInt(I.@mode), ImageInsertionMode), .Location = New Point(CInt(I.@x), CInt(I.@y)),
                    .Size = New Size(CInt(I.@w), CInt(I.@h)), .HorizontalScaling = CInt(I.@hs), .VerticalScaling = CInt(I.@vs), .Name = I.@name})
            Next
            For Each E In X.Elements("table")
                Dim Tb As New Table(D, CInt(E.@pos), CInt(E.@rows), CInt(E.@cols))
                For Each C In E.Elements("cell")
                    Tb.Cells(CInt(C.@r), CInt(C.@c)).CellFormat.BackColor = Color.FromArgb(CInt(C.@bg))
                Next
                D.Tabelle.Add(Tb)
            Next
            For Each F In X.Elements("frame")
                Dim Tf As New TextFrame(New Size(CInt(F.@w), CInt(F.@h))) With {.Ancora = CInt(F.@pos), .Location = New Point(CInt(F.@x), CInt(F.@y)), .BorderWidth = CInt(F.@border),
                    .InternalMargins = F.@m.Split(","c).Select(Function(s) CInt(s)).ToArray(), .Doc = DaXml(F.Element("txdoc"))}
                D.Cornici.Add(Tf)
            Next
            Return D
        End Function

        Private Shared Function Num(S As String) As Single
            Return Single.Parse(S, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function InByte() As Byte()
            Return Text.Encoding.UTF8.GetBytes(InXml().ToString(SaveOptions.DisableFormatting))
        End Function

        Public Shared Function DaByte(Dati As Byte()) As Documento
            Return DaXml(XElement.Parse(Text.Encoding.UTF8.GetString(Dati), LoadOptions.PreserveWhitespace))
        End Function

        ' ---- Layout ----

        ''' <summary>Lines, pages and what to draw, for the page format; kept until the document changes.</summary>
        Public Function Impagina() As Impaginazione
            If _VersioneImpaginata = Versione Then Return _Impaginazione
            Dim I As New Impaginazione
            Dim H As Single = AltezzaPagina - Margini(0) - Margini(1)
            Componi(I, Margini(2), Margini(0), LarghezzaPagina - Margini(2) - Margini(3), H)
            ' Frames and images that are not characters are drawn over the laid-out text at their
            ' place. The text is laid out as if they were not there, so no mode makes text move
            ' aside. TX Text Control, by contrast, flows text around objects inserted with
            ' DisplaceText.
            For Each F In Cornici
                Dim Pag As Integer = PaginaDi(I, F.Ancora)
                Dim Y As Single = F.Location.Y
                While H > 0 AndAlso Y >= H
                    Y -= H
                End While
                Dim X0 As Single = Margini(2) + F.Location.X, Y0 As Single = Margini(0) + Y, M = F.InternalMargins
                If F.BorderWidth > 0 Then I.Pezzi.Add(New Pezzo With {.Pagina = Pag, .X = X0, .Y = Y0, .L = F.Size.Width, .A = F.Size.Height, .Bordo = F.BorderWidth * 20})
                Dim Interna As New Impaginazione
                F.Doc.Componi(Interna, X0 + M(3), Y0 + M(0), F.Size.Width - M(2) - M(3), 0)
                For Each P In Interna.Pezzi
                    P.Pagina = Pag
                    I.Pezzi.Add(P)
                Next
            Next
            ' Every insertion mode other than AsCharacter is drawn the same way here: on top, with
            ' no text displaced. TX Text Control instead wraps text around DisplaceText images and
            ' draws BelowTheText images behind the text.
            For Each Im In Immagini.Where(Function(x) x.InsertionMode <> ImageInsertionMode.AsCharacter)
                I.Pezzi.Add(New Pezzo With {.Pagina = PaginaDi(I, Im.TextPosition), .X = Margini(2) + Im.Location.X, .Y = Margini(0) + Im.Location.Y, .L = Im.LarghezzaVista, .A = Im.AltezzaVista, .Figura = Im.Figura})
            Next
            I.Pagine = I.Righe.Max(Function(r) r.Pagina) + 1
            _Impaginazione = I
            _VersioneImpaginata = Versione
            Return I
        End Function

        Private Shared Function PaginaDi(I As Impaginazione, Pos As Integer) As Integer
            Dim R = I.Righe.LastOrDefault(Function(x) x.Inizio <= Pos)
            Return If(R Is Nothing, 0, R.Pagina)
        End Function

        ''' <summary>
        ''' Lays the text out in a W wide area at (X0, Y0), in pages of H (0: one endless page). Every paragraph,
        ''' even an empty one, has at least one line; the last line is the document's end, at the bottom of the text.
        ''' </summary>
        Public Sub Componi(I As Impaginazione, X0 As Single, Y0 As Single, W As Single, H As Single)
            Dim RigheTabella As New Dictionary(Of Integer, Tuple(Of Table, Integer))
            For Each T In Tabelle
                Dim P As Integer = T.Inizio
                For r As Integer = 1 To T.Righe
                    If P > Testo.Length Then Exit For
                    RigheTabella(P) = Tuple.Create(T, r)
                    P = FineParagrafo(P) + 1
                Next
            Next
            Dim Pag As Integer = 0, Y As Single = 0, Inizio As Integer = 0, Fine, Term As Integer
            Do
                Fine = FineParagrafo(Inizio)
                Term = If(Fine < Testo.Length, 1, 0)
                If RigheTabella.ContainsKey(Inizio) Then
                    Dim T = RigheTabella(Inizio).Item1, r = RigheTabella(Inizio).Item2
                    Dim LC As Single = W / T.Colonne, Pad As Single = 60, AltezzaRiga As Single = 0
                    Dim Celle As New List(Of Tuple(Of Integer, List(Of Linea)))
                    Dim P As Integer = Inizio
                    For c As Integer = 1 To T.Colonne
                        Dim FC As Integer = If(c = T.Colonne, Fine, Math.Min(Fine, Testo.ToString(P, Fine - P).IndexOf(vbTab) + P))
                        If FC < P Then FC = Fine
                        Dim Linee = Avvolgi(P, FC, LC - 2 * Pad)
                        Celle.Add(Tuple.Create(c, Linee))
                        AltezzaRiga = Math.Max(AltezzaRiga, Linee.Sum(Function(l) l.Altezza) + 2 * Pad)
                        P = Math.Min(FC + 1, Fine)
                    Next
                    If H > 0 AndAlso Y > 0 AndAlso Y + AltezzaRiga > H Then Pag += 1 : Y = 0
                    For Each Cella In Celle
                        Dim X As Single = X0 + (Cella.Item1 - 1) * LC
                        I.Pezzi.Add(New Pezzo With {.Pagina = Pag, .X = X, .Y = Y0 + Y, .L = LC, .A = AltezzaRiga, .Sfondo = T.Cells(r, Cella.Item1).CellFormat.BackColor, .Bordo = 15})
                        Dim YC As Single = Y + Pad
                        For Each L In Cella.Item2
                            L.Metti(I, Pag, X + Pad, Y0 + YC)
                            YC += L.Altezza
                        Next
                    Next
                    I.Righe.Add(New Riga With {.Inizio = Inizio, .Lunghezza = Fine - Inizio + Term, .Pagina = Pag, .Y = Y, .Altezza = AltezzaRiga})
                    Y += AltezzaRiga
                Else
                    Dim Linee = Avvolgi(Inizio, Fine, W)
                    For k As Integer = 0 To Linee.Count - 1
                        Dim L = Linee(k)
                        If H > 0 AndAlso Y > 0 AndAlso Y + L.Altezza > H Then Pag += 1 : Y = 0
                        L.Metti(I, Pag, X0, Y0 + Y)
                        I.Righe.Add(New Riga With {.Inizio = L.Inizio, .Lunghezza = If(k = Linee.Count - 1, Fine + Term, Linee(k + 1).Inizio) - L.Inizio, .Pagina = Pag, .Y = Y, .Altezza = L.Altezza})
                        Y += L.Altezza
                    Next
                End If
                If Term = 1 AndAlso Testo(Fine) = vbFormFeed Then Pag += 1 : Y = 0
                Inizio = Fine + Term
            Loop While Term = 1
            I.Righe.Add(New Riga With {.Inizio = Testo.Length, .Pagina = Pag, .Y = Y})
        End Sub

        ''' <summary>A line being laid out: its first character, height, and pieces placed from its left edge.</summary>
        Private Class Linea
            Public Inizio As Integer
            Public X, Altezza As Single
            Public Pezzi As New List(Of Pezzo)
            Public Sub Metti(I As Impaginazione, Pag As Integer, X0 As Single, Y0 As Single)
                For Each P In Pezzi
                    P.Pagina = Pag
                    P.X += X0
                    P.Y = Y0 + Altezza - P.A
                    I.Pezzi.Add(P)
                Next
            End Sub
        End Class

        ''' <summary>Wraps the characters Da..A (exclusive) and the images in them into lines at most W wide.</summary>
        Private Function Avvolgi(Da As Integer, A As Integer, W As Single) As List(Of Linea)
            Dim Linee As New List(Of Linea)
            Dim L As New Linea With {.Inizio = Da}
            Dim InRiga = Immagini.Where(Function(m) m.InsertionMode = ImageInsertionMode.AsCharacter AndAlso m.TextPosition >= Da AndAlso m.TextPosition <= A).ToList()
            Dim P As Integer = Da
            While P < A OrElse InRiga.Count > 0
                Dim Parte As New List(Of Pezzo)
                Dim Fine As Integer = P
                Dim Img = InRiga.FirstOrDefault(Function(m) m.TextPosition <= P)
                If Img IsNot Nothing Then
                    InRiga.Remove(Img)
                    Parte.Add(New Pezzo With {.L = Img.LarghezzaVista, .A = Img.AltezzaVista, .Figura = Img.Figura})
                Else
                    ' a word and the spaces after it, up to an image's place
                    While Fine < A AndAlso Testo(Fine) <> " "c AndAlso Not InRiga.Any(Function(m) m.TextPosition = Fine AndAlso Fine > P)
                        Fine += 1
                    End While
                    While Fine < A AndAlso Testo(Fine) = " "c
                        Fine += 1
                    End While
                    Dim k As Integer = P
                    While k < Fine
                        Dim j As Integer = k
                        While j < Fine AndAlso Formati(j) Is Formati(k)
                            j += 1
                        End While
                        ' Tabs are drawn as four spaces, with no tab stops. TX Text Control
                        ' instead aligns tabbed text at the paragraph's tab positions.
                        Dim S As String = Testo.ToString(k, j - k).Replace(vbTab, "    ")
                        Parte.Add(New Pezzo With {.Testo = S, .Fmt = Formati(k), .L = Formati(k).Larghezza(S), .A = Formati(k).Altezza()})
                        k = j
                    End While
                End If
                Dim LP As Single = Parte.Sum(Function(x) x.L)
                If L.X + LP > W AndAlso L.Pezzi.Count > 0 Then
                    Linee.Add(L)
                    L = New Linea With {.Inizio = P}
                End If
                For Each x In Parte
                    x.X = L.X
                    L.X += x.L
                    L.Altezza = Math.Max(L.Altezza, x.A)
                    L.Pezzi.Add(x)
                Next
                P = Math.Max(Fine, P)
            End While
            If L.Altezza = 0 Then L.Altezza = If(Da < Formati.Count, Formati(Da), If(Da > 0, Formati(Da - 1), Formato.Base)).Altezza()
            Linee.Add(L)
            Return Linee
        End Function
    End Class
End Namespace
