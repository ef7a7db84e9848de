<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CImmagine
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ContextButton7 As DevExpress.Utils.ContextButton = New DevExpress.Utils.ContextButton()
        Dim ContextButton8 As DevExpress.Utils.ContextButton = New DevExpress.Utils.ContextButton()
        Dim ContextButton9 As DevExpress.Utils.ContextButton = New DevExpress.Utils.ContextButton()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.TextEdit1 = New DevExpress.XtraEditors.PictureEdit()
        CType(Me.TextEdit1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelControl1
        '
        Me.LabelControl1.Appearance.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LabelControl1.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.LabelControl1.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.LabelControl1.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        Me.LabelControl1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.LabelControl1.Location = New System.Drawing.Point(68, 115)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(113, 16)
        Me.LabelControl1.TabIndex = 2
        Me.LabelControl1.Text = "LabelControl1"
        '
        'TextEdit1
        '
        Me.TextEdit1.Location = New System.Drawing.Point(197, 74)
        Me.TextEdit1.Name = "TextEdit1"
        Me.TextEdit1.Properties.Appearance.BorderColor = System.Drawing.Color.Silver
        Me.TextEdit1.Properties.Appearance.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.TextEdit1.Properties.Appearance.Options.UseBorderColor = True
        Me.TextEdit1.Properties.Appearance.Options.UseFont = True
        Me.TextEdit1.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.TextEdit1.Properties.ContextButtonOptions.ShowToolTips = False
        ContextButton7.Glyph = Global.Zenrerex.My.Resources.Resources.apri22nero
        ContextButton7.Id = New System.Guid("0e10993c-f3a3-4f8b-a534-7949596969ee")
        ContextButton7.Name = "ContextButton"
        ContextButton7.Width = 30
        ContextButton8.Glyph = Global.Zenrerex.My.Resources.Resources.cestino22nero
        ContextButton8.Id = New System.Guid("178e5ac2-bfe3-4b10-b14e-c6e5079f4443")
        ContextButton8.Name = "ContextButton"
        ContextButton8.Width = 30
        ContextButton9.Glyph = Global.Zenrerex.My.Resources.Resources.edita22nero
        ContextButton9.Id = New System.Guid("5e666ee9-c647-412f-876e-b30e54378e4e")
        ContextButton9.Name = "ContextButton"
        Me.TextEdit1.Properties.ContextButtons.Add(ContextButton7)
        Me.TextEdit1.Properties.ContextButtons.Add(ContextButton8)
        Me.TextEdit1.Properties.ContextButtons.Add(ContextButton9)
        Me.TextEdit1.Properties.CustomHeight = 10
        Me.TextEdit1.Properties.LookAndFeel.SkinName = "Foggy"
        Me.TextEdit1.Properties.LookAndFeel.UseDefaultLookAndFeel = False
        Me.TextEdit1.Properties.NullText = " "
        Me.TextEdit1.Properties.PictureStoreMode = DevExpress.XtraEditors.Controls.PictureStoreMode.ByteArray
        Me.TextEdit1.Properties.ShowCameraMenuItem = DevExpress.XtraEditors.Controls.CameraMenuItemVisibility.Auto
        Me.TextEdit1.Properties.ShowMenu = False
        Me.TextEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
        Me.TextEdit1.Size = New System.Drawing.Size(247, 88)
        Me.TextEdit1.TabIndex = 3
        Me.TextEdit1.TabStop = True
        '
        'CImmagine
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.LabelControl1)
        Me.Controls.Add(Me.TextEdit1)
        Me.Name = "CImmagine"
        Me.Size = New System.Drawing.Size(514, 246)
        CType(Me.TextEdit1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TextEdit1 As DevExpress.XtraEditors.PictureEdit
End Class
