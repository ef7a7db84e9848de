<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FRipartitori
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FRipartitori
        '
        Me.ClientSize = New System.Drawing.Size(1100, 450)
        Me.Name = "FRipartitori"
        Me.ResumeLayout(False)

    End Sub

End Class
