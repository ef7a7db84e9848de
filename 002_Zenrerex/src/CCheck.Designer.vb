<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CCheck
    Inherits CControlloCampo

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TextEdit1 = New DevExpress.XtraEditors.CheckEdit()
        Me.SuspendLayout()
        '
        'TextEdit1
        '
        Me.TextEdit1.Location = New System.Drawing.Point(1, 19)
        Me.TextEdit1.Name = "TextEdit1"
        Me.TextEdit1.Size = New System.Drawing.Size(298, 24)
        Me.TextEdit1.TabIndex = 1
        '
        'CCheck
        '
        Me.Controls.Add(Me.TextEdit1)
        Me.Name = "CCheck"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TextEdit1 As DevExpress.XtraEditors.CheckEdit
End Class
