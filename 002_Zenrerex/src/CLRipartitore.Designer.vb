<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CLRipartitore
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
        Me.Label1 = New DevExpress.XtraEditors.LabelControl()
        Me.CTabella1 = New Zenrerex.CTabella()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(500, 24)
        Me.Label1.TabIndex = 0
        '
        'CTabella1
        '
        Me.CTabella1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CTabella1.Name = "CTabella1"
        Me.CTabella1.TabIndex = 1
        '
        'CLRipartitore
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.CTabella1)
        Me.Controls.Add(Me.Label1)
        Me.Name = "CLRipartitore"
        Me.Size = New System.Drawing.Size(500, 300)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Label1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CTabella1 As Zenrerex.CTabella
End Class
