<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FModificatori
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FModificatori
        '
        Me.ClientSize = New System.Drawing.Size(700, 400)
        Me.Name = "FModificatori"
        Me.ResumeLayout(False)

    End Sub

End Class
