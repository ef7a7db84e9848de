<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CFirma
    Inherits CControlloCampo

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TextEdit1 = New DevExpress.XtraEditors.PictureEdit()
        Me.SuspendLayout()
        '
        'TextEdit1
        '
        Me.TextEdit1.Location = New System.Drawing.Point(1, 19)
        Me.TextEdit1.Name = "TextEdit1"
        Me.TextEdit1.Size = New System.Drawing.Size(298, 24)
        Me.TextEdit1.TabIndex = 1
        Me.TextEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
        Me.TextEdit1.Properties.ShowMenu = False
        Me.TextEdit1.Size = New System.Drawing.Size(298, 130)
        Me.Size = New System.Drawing.Size(300, 150)
        '
        'CFirma
        '
        Me.Controls.Add(Me.TextEdit1)
        Me.Name = "CFirma"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TextEdit1 As DevExpress.XtraEditors.PictureEdit
End Class
