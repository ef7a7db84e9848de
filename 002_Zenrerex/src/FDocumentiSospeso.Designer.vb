<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FDocumentiSospeso
    Inherits FEditorRegole

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FDocumentiSospeso
        '
        Me.ClientSize = New System.Drawing.Size(1100, 450)
        Me.Name = "FDocumentiSospeso"
        Me.ResumeLayout(False)

    End Sub

End Class
