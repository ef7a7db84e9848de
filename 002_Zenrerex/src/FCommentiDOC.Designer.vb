<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FCommentiDOC
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FCommentiDOC
        '
        Me.ClientSize = New System.Drawing.Size(700, 400)
        Me.Name = "FCommentiDOC"
        Me.ResumeLayout(False)

    End Sub

End Class
