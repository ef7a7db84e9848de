<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CDNote
    Inherits CDWidget

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.MemoEdit1 = New DevExpress.XtraEditors.MemoEdit()
        Me.SuspendLayout()
        '
        'MemoEdit1
        '
        Me.MemoEdit1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MemoEdit1.Name = "MemoEdit1"
        Me.Panel1.Controls.Add(Me.MemoEdit1)
        '
        'CDNote
        '
        Me.Name = "CDNote"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents MemoEdit1 As DevExpress.XtraEditors.MemoEdit
End Class
