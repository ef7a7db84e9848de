' Stand-in for DevExpress (DevExpress.XtraPrinting and DevExpress.XtraPrintingLinks): part of the DevExpress
' stand-in, written from the project's calls. A link keeps the page settings and the component it prints.
Imports System.Drawing.Printing

Namespace DevExpress.XtraPrinting

    Public Class PrintingSystem
    End Class

End Namespace

Namespace DevExpress.XtraPrintingLinks

    Public Class PrintableComponentLink
        Public Sub New(ByVal printingSystem As DevExpress.XtraPrinting.PrintingSystem)
            Me.PrintingSystem = printingSystem
        End Sub

        Public ReadOnly Property PrintingSystem As DevExpress.XtraPrinting.PrintingSystem
        Public Property Margins As New Margins(100, 100, 100, 100)
        Public Property Landscape As Boolean
        Public Property PaperKind As PaperKind = PaperKind.A4
        Public Property Component As Object

        ''' <summary>Builds the pages; showing or printing them is a call of its own (ShowPreviewDialog).</summary>
        Public Sub CreateDocument(ByVal buildPagesInBackground As Boolean)
        End Sub

        ''' <summary>
        ''' Shows the component's text on a picture of an A4 page (827 x 1169 hundredths of an inch) with the
        ''' link's margins and orientation, so that no printer is needed.
        ''' </summary>
        Public Sub ShowPreviewDialog()
            Dim Controllo As System.Windows.Forms.Control = CType(Component, System.Windows.Forms.Control)
            Dim Larghezza As Integer = If(Landscape, 1169, 827), Altezza As Integer = If(Landscape, 827, 1169)
            Using Pagina As New System.Drawing.Bitmap(Larghezza, Altezza), Anteprima As New System.Windows.Forms.Form With {.AutoScroll = True, .Size = New System.Drawing.Size(900, 700)}
                Using G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Pagina)
                    G.Clear(System.Drawing.Color.White)
                    G.DrawString(Controllo.Text, Controllo.Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(Margins.Left, Margins.Top, Larghezza - Margins.Left - Margins.Right, Altezza - Margins.Top - Margins.Bottom))
                End Using
                Anteprima.Controls.Add(New System.Windows.Forms.PictureBox With {.Image = Pagina, .SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize})
                Anteprima.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace
