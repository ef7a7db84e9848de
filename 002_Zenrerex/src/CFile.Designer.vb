<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CFile
    Inherits CControlloCampo

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TextEdit1 = New DevExpress.XtraEditors.ButtonEdit()
        Me.SuspendLayout()
        '
        'TextEdit1
        '
        Me.TextEdit1.Location = New System.Drawing.Point(1, 19)
        Me.TextEdit1.Name = "TextEdit1"
        Me.TextEdit1.Size = New System.Drawing.Size(298, 24)
        Me.TextEdit1.TabIndex = 1
        Me.TextEdit1.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        '
        'CFile
        '
        Me.Controls.Add(Me.TextEdit1)
        Me.Name = "CFile"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TextEdit1 As DevExpress.XtraEditors.ButtonEdit
End Class
