<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FTrigger
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FTrigger
        '
        Me.ClientSize = New System.Drawing.Size(900, 450)
        Me.Name = "FTrigger"
        Me.ResumeLayout(False)

    End Sub

End Class
