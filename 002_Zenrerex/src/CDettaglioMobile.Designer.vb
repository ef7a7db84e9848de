<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CDettaglioMobile
    Inherits CDettaglioBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'CDettaglioMobile
        '
        Me.Name = "CDettaglioMobile"
        Me.ResumeLayout(False)

    End Sub
End Class
