' Stand-in for DevExpress (DevExpress.XtraSplashScreen): part of the DevExpress stand-in, written from the project's
' calls. The wait form is a small top-most window with a caption and a description, shown and closed on demand.
Imports System.ComponentModel

Namespace DevExpress.XtraSplashScreen

    Public Class SplashScreenManager
        Inherits Component
        Private WaitForm As Form, Caption As Label, Description As Label
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public ReadOnly Property IsSplashFormVisible As Boolean
            Get
                Return WaitForm IsNot Nothing AndAlso WaitForm.Visible
            End Get
        End Property
        Public Sub ShowWaitForm()
            If IsSplashFormVisible Then Return
            WaitForm = New Form With {.FormBorderStyle = FormBorderStyle.FixedSingle, .ControlBox = False, .ShowInTaskbar = False, .TopMost = True,
                .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(260, 80), .Text = ""}
            Caption = New Label With {.Dock = DockStyle.Top, .Height = 24, .Font = New Font(Control.DefaultFont, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0)}
            Description = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0)}
            WaitForm.Controls.Add(Description) : WaitForm.Controls.Add(Caption)
            ' The form runs on the calling thread and repaints only on these Refresh calls.
            ' DevExpress shows the wait form on a separate thread.
            WaitForm.Show() : WaitForm.Refresh()
        End Sub
        Public Sub SetWaitFormCaption(text As String)
            If WaitForm Is Nothing Then Return
            Caption.Text = text : WaitForm.Refresh()
        End Sub
        Public Sub SetWaitFormDescription(text As String)
            If WaitForm Is Nothing Then Return
            Description.Text = text : WaitForm.Refresh()
        End Sub
        Public Sub CloseWaitForm()
            If WaitForm Is Nothing Then Return
            WaitForm.Close() : WaitForm.Dispose() : WaitForm = Nothing
        End Sub
    End Class

End Namespace
