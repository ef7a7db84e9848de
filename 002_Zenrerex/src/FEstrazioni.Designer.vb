<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FEstrazioni
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FEstrazioni
        '
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Name = "FEstrazioni"
        Me.ResumeLayout(False)

    End Sub

End Class
