<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FRegoleFormattazione
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FRegoleFormattazione
        '
        Me.ClientSize = New System.Drawing.Size(1000, 450)
        Me.Name = "FRegoleFormattazione"
        Me.ResumeLayout(False)

    End Sub

End Class
