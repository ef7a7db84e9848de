<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CDettaglio
    Inherits CDettaglioBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'CDettaglio
        '
        Me.Name = "CDettaglio"
        Me.ResumeLayout(False)

    End Sub
End Class
