<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CEditorCategorie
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
    'Non modificarla mai più nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CTabella1 = New Zenrerex.CTabella()
        Me.SuspendLayout()
        '
        'CTabella1
        '
        Me.CTabella1.BackColor = System.Drawing.Color.White
        Me.CTabella1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CTabella1.Margin = New System.Windows.Forms.Padding(10)
        Me.CTabella1.Name = "CTabella1"
        Me.CTabella1.TabIndex = 0
        '
        'CEditorCategorie
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.CTabella1)
        Me.Name = "CEditorCategorie"
        Me.Size = New System.Drawing.Size(685, 448)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CTabella1 As CTabella
End Class
