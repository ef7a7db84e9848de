<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CDocumentiSospeso
    Inherits System.Windows.Forms.UserControl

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
        Me.CTabella1 = New Zenrerex.CTabella()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.SuspendLayout()
        '
        'CTabella1
        '
        Me.CTabella1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CTabella1.Name = "CTabella1"
        Me.CTabella1.TabIndex = 0
        '
        'SimpleButton1
        '
        Me.SimpleButton1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton1.Size = New System.Drawing.Size(500, 30)
        Me.SimpleButton1.TabIndex = 1
        '
        'CDocumentiSospeso
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.CTabella1)
        Me.Controls.Add(Me.SimpleButton1)
        Me.Name = "CDocumentiSospeso"
        Me.Size = New System.Drawing.Size(500, 300)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents CTabella1 As Zenrerex.CTabella
    Friend WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
End Class
