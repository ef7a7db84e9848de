<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FFirma
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PanelBottoni = New System.Windows.Forms.FlowLayoutPanel()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton2 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton3 = New DevExpress.XtraEditors.SimpleButton()
        Me.PanelBottoni.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        '
        'PanelBottoni
        '
        Me.PanelBottoni.Controls.Add(Me.SimpleButton1)
        Me.PanelBottoni.Controls.Add(Me.SimpleButton2)
        Me.PanelBottoni.Controls.Add(Me.SimpleButton3)
        Me.PanelBottoni.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottoni.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.PanelBottoni.Name = "PanelBottoni"
        Me.PanelBottoni.Size = New System.Drawing.Size(600, 40)
        Me.PanelBottoni.TabIndex = 1
        '
        'SimpleButton1
        '
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton1.Size = New System.Drawing.Size(100, 30)
        Me.SimpleButton1.TabIndex = 0
        '
        'SimpleButton2
        '
        Me.SimpleButton2.Name = "SimpleButton2"
        Me.SimpleButton2.Size = New System.Drawing.Size(100, 30)
        Me.SimpleButton2.TabIndex = 1
        '
        'SimpleButton3
        '
        Me.SimpleButton3.Name = "SimpleButton3"
        Me.SimpleButton3.Size = New System.Drawing.Size(100, 30)
        Me.SimpleButton3.TabIndex = 2
        '
        'FFirma
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(600, 300)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.PanelBottoni)
        Me.Name = "FFirma"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.PanelBottoni.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PanelBottoni As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton2 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton3 As DevExpress.XtraEditors.SimpleButton
End Class
