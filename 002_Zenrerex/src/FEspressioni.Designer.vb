<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FEspressioni
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FEspressioni
        '
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Name = "FEspressioni"
        Me.ResumeLayout(False)

    End Sub

End Class
