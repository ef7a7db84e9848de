<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FVendita
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.XtraTabPage1 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage2 = New DevExpress.XtraTab.XtraTabPage()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton2 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton3 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton4 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton5 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton6 = New DevExpress.XtraEditors.SimpleButton()
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.Label24 = New DevExpress.XtraEditors.LabelControl()
        Me.SimpleButton7 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton8 = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControl1.SuspendLayout()
        Me.XtraTabPage1.SuspendLayout()
        Me.XtraTabPage2.SuspendLayout()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'XtraTabControl1: the offers, and the first start's welcome
        '
        Me.XtraTabControl1.Controls.Add(Me.XtraTabPage1)
        Me.XtraTabControl1.Controls.Add(Me.XtraTabPage2)
        Me.XtraTabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False
        '
        'XtraTabPage1
        '
        Me.XtraTabPage1.BackColor = System.Drawing.Color.White
        Me.XtraTabPage1.Controls.Add(Me.LabelControl1)
        Me.XtraTabPage1.Controls.Add(Me.LabelControl2)
        Me.XtraTabPage1.Controls.Add(Me.SimpleButton1)
        Me.XtraTabPage1.Controls.Add(Me.SimpleButton2)
        Me.XtraTabPage1.Controls.Add(Me.LabelControl3)
        Me.XtraTabPage1.Controls.Add(Me.SimpleButton3)
        Me.XtraTabPage1.Controls.Add(Me.SimpleButton4)
        Me.XtraTabPage1.Controls.Add(Me.SimpleButton5)
        Me.XtraTabPage1.Controls.Add(Me.SimpleButton6)
        Me.XtraTabPage1.Name = "XtraTabPage1"
        '
        'XtraTabPage2
        '
        Me.XtraTabPage2.BackColor = System.Drawing.Color.White
        Me.XtraTabPage2.Controls.Add(Me.PictureBox7)
        Me.XtraTabPage2.Controls.Add(Me.Label24)
        Me.XtraTabPage2.Controls.Add(Me.SimpleButton7)
        Me.XtraTabPage2.Controls.Add(Me.SimpleButton8)
        Me.XtraTabPage2.Name = "XtraTabPage2"
        '
        'LabelControl1: the title
        '
        Me.LabelControl1.Font = New System.Drawing.Font("Calibri", 14.0!, System.Drawing.FontStyle.Bold)
        Me.LabelControl1.Location = New System.Drawing.Point(16, 12)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(380, 26)
        '
        'LabelControl2: the version in use
        '
        Me.LabelControl2.Font = New System.Drawing.Font("Calibri", 11.0!)
        Me.LabelControl2.Location = New System.Drawing.Point(16, 42)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(380, 20)
        '
        'SimpleButton1: Standard
        '
        Me.SimpleButton1.Location = New System.Drawing.Point(16, 72)
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton1.Size = New System.Drawing.Size(380, 32)
        Me.SimpleButton1.TabIndex = 0
        '
        'SimpleButton2: Pro
        '
        Me.SimpleButton2.Location = New System.Drawing.Point(16, 110)
        Me.SimpleButton2.Name = "SimpleButton2"
        Me.SimpleButton2.Size = New System.Drawing.Size(380, 32)
        Me.SimpleButton2.TabIndex = 1
        '
        'LabelControl3: the cloud
        '
        Me.LabelControl3.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Bold)
        Me.LabelControl3.Location = New System.Drawing.Point(16, 154)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(380, 20)
        '
        'SimpleButton3: Cloud S
        '
        Me.SimpleButton3.Location = New System.Drawing.Point(16, 178)
        Me.SimpleButton3.Name = "SimpleButton3"
        Me.SimpleButton3.Size = New System.Drawing.Size(122, 32)
        Me.SimpleButton3.TabIndex = 2
        Me.SimpleButton3.Text = "Cloud S"
        '
        'SimpleButton4: Cloud M
        '
        Me.SimpleButton4.Location = New System.Drawing.Point(145, 178)
        Me.SimpleButton4.Name = "SimpleButton4"
        Me.SimpleButton4.Size = New System.Drawing.Size(122, 32)
        Me.SimpleButton4.TabIndex = 3
        Me.SimpleButton4.Text = "Cloud M"
        '
        'SimpleButton5: Cloud L
        '
        Me.SimpleButton5.Location = New System.Drawing.Point(274, 178)
        Me.SimpleButton5.Name = "SimpleButton5"
        Me.SimpleButton5.Size = New System.Drawing.Size(122, 32)
        Me.SimpleButton5.TabIndex = 4
        Me.SimpleButton5.Text = "Cloud L"
        '
        'SimpleButton6
        '
        Me.SimpleButton6.Location = New System.Drawing.Point(306, 232)
        Me.SimpleButton6.Name = "SimpleButton6"
        Me.SimpleButton6.Size = New System.Drawing.Size(90, 28)
        Me.SimpleButton6.TabIndex = 5
        '
        'PictureBox7
        '
        Me.PictureBox7.Location = New System.Drawing.Point(16, 16)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(128, 128)
        Me.PictureBox7.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        '
        'Label24: the welcome's text
        '
        Me.Label24.Font = New System.Drawing.Font("Calibri", 14.0!)
        Me.Label24.Location = New System.Drawing.Point(156, 16)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(240, 128)
        '
        'SimpleButton7: to the offers
        '
        Me.SimpleButton7.Location = New System.Drawing.Point(156, 160)
        Me.SimpleButton7.Name = "SimpleButton7"
        Me.SimpleButton7.Size = New System.Drawing.Size(144, 28)
        Me.SimpleButton7.TabIndex = 0
        '
        'SimpleButton8
        '
        Me.SimpleButton8.Location = New System.Drawing.Point(306, 160)
        Me.SimpleButton8.Name = "SimpleButton8"
        Me.SimpleButton8.Size = New System.Drawing.Size(90, 28)
        Me.SimpleButton8.TabIndex = 1
        '
        'FVendita
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(412, 276)
        Me.Controls.Add(Me.XtraTabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FVendita"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabControl1.ResumeLayout(False)
        Me.XtraTabPage1.ResumeLayout(False)
        Me.XtraTabPage2.ResumeLayout(False)
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents XtraTabPage1 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage2 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton2 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton3 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton4 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton5 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton6 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PictureBox7 As System.Windows.Forms.PictureBox
    Friend WithEvents Label24 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents SimpleButton7 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton8 As DevExpress.XtraEditors.SimpleButton

End Class
