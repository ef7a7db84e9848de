<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FEditorPromemoria
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FEditorPromemoria
        '
        Me.ClientSize = New System.Drawing.Size(800, 400)
        Me.Name = "FEditorPromemoria"
        Me.ResumeLayout(False)

    End Sub

End Class
