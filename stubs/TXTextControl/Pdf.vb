' Stand-in for TX Text Control's PDF export (TXTextControl.DocumentServer.PDF): writes the laid-out pages of a
' document as a PDF 1.4 file, text in the standard PDF fonts (Helvetica, Times, Courier; Windows-1252),
' cells as rectangles, images as JPEG.
Namespace TXTextControl

    Friend Class ScrittorePdf
        Private ReadOnly Oggetti As New List(Of Byte())
        Private ReadOnly Caratteri As New Dictionary(Of String, String)
        Private ReadOnly Figure As New Dictionary(Of Drawing.Image, String)
        Private ReadOnly Win As Text.Encoding = Text.Encoding.GetEncoding(1252)

        Public Shared Function Crea(D As Documento) As Byte()
            Return New ScrittorePdf().Scrivi(D)
        End Function

        Private Function Nuovo(Contenuto As Byte()) As Integer
            Oggetti.Add(Contenuto)
            Return Oggetti.Count
        End Function
        Private Function Nuovo(Contenuto As String) As Integer
            Return Nuovo(Win.GetBytes(Contenuto))
        End Function
        Private Function Flusso(Dati As Byte(), Dizionario As String) As Integer
            Return Nuovo(Win.GetBytes("<< " & Dizionario & " /Length " & Dati.Length & " >>" & vbLf & "stream" & vbLf).Concat(Dati).Concat(Win.GetBytes(vbLf & "endstream")).ToArray())
        End Function
        Private Shared Function N(x As Single) As String
            Return x.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        End Function
        Private Shared Function Rgb(C As Color) As String
            Return N(C.R / 255.0F) & " " & N(C.G / 255.0F) & " " & N(C.B / 255.0F)
        End Function

        ''' <summary>
        ''' Every font name falls to one of the three standard PDF families, and none of them is
        ''' embedded. Names with "courier" or "mono" become Courier, names with "times", or with
        ''' "serif" but not "sans", become Times, and all others become Helvetica. TX Text Control's
        ''' PDF export shows the document's own fonts instead.
        ''' </summary>
        Private Function Carattere(F As Formato) As String
            Dim Nome As String = LCase(F.Nome)
            Dim Base As String
            If Nome.Contains("courier") OrElse Nome.Contains("mono") Then
                Base = "Courier" & If(F.Grassetto OrElse F.Corsivo, "-" & If(F.Grassetto, "Bold", "") & If(F.Corsivo, "Oblique", ""), "")
            ElseIf Nome.Contains("times") OrElse Nome.Contains("serif") AndAlso Not Nome.Contains("sans") Then
                Base = "Times-" & If(F.Grassetto OrElse F.Corsivo, If(F.Grassetto, "Bold", "") & If(F.Corsivo, "Italic", ""), "Roman")
            Else
                Base = "Helvetica" & If(F.Grassetto OrElse F.Corsivo, "-" & If(F.Grassetto, "Bold", "") & If(F.Corsivo, "Oblique", ""), "")
            End If
            If Not Caratteri.ContainsKey(Base) Then Caratteri(Base) = "/F" & Caratteri.Count & " " & Nuovo("<< /Type /Font /Subtype /Type1 /BaseFont /" & Base & " /Encoding /WinAnsiEncoding >>") & " 0 R"
            Return Caratteri(Base).Split(" "c)(0)
        End Function

        Private Function Figura(Im As Drawing.Image) As String
            If Not Figure.ContainsKey(Im) Then
                Dim Bianco As New Bitmap(Math.Max(1, Im.Width), Math.Max(1, Im.Height))
                Using G = Graphics.FromImage(Bianco)
                    G.Clear(Color.White)
                    G.DrawImage(Im, 0, 0, Bianco.Width, Bianco.Height)
                End Using
                Dim Jpeg As New IO.MemoryStream
                Bianco.Save(Jpeg, Imaging.ImageFormat.Jpeg)
                Figure(Im) = "/Im" & Figure.Count & " " & Flusso(Jpeg.ToArray(), "/Type /XObject /Subtype /Image /Width " & Bianco.Width & " /Height " & Bianco.Height & " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode") & " 0 R"
            End If
            Return Figure(Im).Split(" "c)(0)
        End Function

        Private Function Scrivi(D As Documento) As Byte()
            Dim I = D.Impagina()
            Nuovo("")  ' 1: the page tree, written at the end
            Nuovo("<< /Type /Catalog /Pages 1 0 R >>")
            Nuovo("")  ' 3: the resources, written at the end
            Dim W As Single = D.LarghezzaPagina / 20, H As Single = D.AltezzaPagina / 20
            Dim Pagine As New List(Of Integer)
            For p As Integer = 0 To I.Pagine - 1
                Dim C As New Text.StringBuilder
                For Each Pz In I.Pezzi.Where(Function(x) x.Pagina = p)
                    Dim X As String = N(Pz.X / 20), Y As String = N(H - (Pz.Y + Pz.A) / 20), L As String = N(Pz.L / 20), A As String = N(Pz.A / 20)
                    If Not Pz.Sfondo.IsEmpty Then C.AppendLine(Rgb(Pz.Sfondo) & " rg " & X & " " & Y & " " & L & " " & A & " re f")
                    If Pz.Bordo > 0 Then C.AppendLine(N(Pz.Bordo / 20) & " w 0 0 0 RG " & X & " " & Y & " " & L & " " & A & " re S")
                    If Pz.Figura IsNot Nothing Then C.AppendLine("q " & L & " 0 0 " & A & " " & X & " " & Y & " cm " & Figura(Pz.Figura) & " Do Q")
                    If Pz.Testo IsNot Nothing Then
                        Dim Base As Single = H - (Pz.Y + Pz.A * 0.8F) / 20
                        Dim Testo As String = Pz.Testo.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
                        C.AppendLine("BT " & Rgb(Pz.Fmt.Colore) & " rg " & Carattere(Pz.Fmt) & " " & N(Pz.Fmt.Dimensione) & " Tf " & X & " " & N(Base) & " Td (" & Testo & ") Tj ET")
                        If Pz.Fmt.Sottolineato Then C.AppendLine(Rgb(Pz.Fmt.Colore) & " RG 0.5 w " & X & " " & N(Base - 1.5F) & " m " & N((Pz.X + Pz.L) / 20) & " " & N(Base - 1.5F) & " l S")
                    End If
                Next
                Dim Contenuto = Flusso(Win.GetBytes(C.ToString), "")
                Pagine.Add(Nuovo("<< /Type /Page /Parent 1 0 R /MediaBox [0 0 " & N(W) & " " & N(H) & "] /Resources 3 0 R /Contents " & Contenuto & " 0 R >>"))
            Next
            Oggetti(0) = Win.GetBytes("<< /Type /Pages /Kids [" & String.Join(" ", Pagine.Select(Function(x) x & " 0 R")) & "] /Count " & Pagine.Count & " >>")
            Oggetti(2) = Win.GetBytes("<< /Font << " & String.Join(" ", Caratteri.Values) & " >> /XObject << " & String.Join(" ", Figure.Values) & " >> >>")
            Dim Uscita As New IO.MemoryStream
            Dim Metti As Action(Of String) = Sub(s) Uscita.Write(Win.GetBytes(s), 0, Win.GetByteCount(s))
            Metti("%PDF-1.4" & vbLf)
            Dim Posizioni As New List(Of Long)
            For k As Integer = 0 To Oggetti.Count - 1
                Posizioni.Add(Uscita.Position)
                Metti((k + 1) & " 0 obj" & vbLf)
                Uscita.Write(Oggetti(k), 0, Oggetti(k).Length)
                Metti(vbLf & "endobj" & vbLf)
            Next
            Dim Xref As Long = Uscita.Position
            Metti("xref" & vbLf & "0 " & (Oggetti.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each Pos In Posizioni
                Metti(Pos.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            Metti("trailer" & vbLf & "<< /Size " & (Oggetti.Count + 1) & " /Root 2 0 R >>" & vbLf & "startxref" & vbLf & Xref & vbLf & "%%EOF" & vbLf)
            Return Uscita.ToArray()
        End Function
    End Class
End Namespace
