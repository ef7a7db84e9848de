<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FTriggerW
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FTriggerW
        '
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Name = "FTriggerW"
        Me.ResumeLayout(False)

    End Sub

End Class
