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

        ''' <summary>Builds the pages; showing or printing them is a call of its own, which the project does not make.</summary>
        Public Sub CreateDocument(ByVal buildPagesInBackground As Boolean)
        End Sub
    End Class

End Namespace
