<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CDBVuoto
    Inherits System.Windows.Forms.UserControl

    'Control esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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
        Me.LabelTitolo = New DevExpress.XtraEditors.LabelControl()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.PulsanteOpzioni = New DevExpress.XtraEditors.SimpleButton()
        Me.PulsantePacchetto = New DevExpress.XtraEditors.SimpleButton()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelTitolo
        '
        Me.LabelTitolo.Dock = System.Windows.Forms.DockStyle.Top
        Me.LabelTitolo.Font = New System.Drawing.Font("Calibri", 18.0!)
        Me.LabelTitolo.ForeColor = System.Drawing.Color.White
        Me.LabelTitolo.BackColor = System.Drawing.Color.SteelBlue
        Me.LabelTitolo.Name = "LabelTitolo"
        Me.LabelTitolo.Size = New System.Drawing.Size(658, 160)
        Me.LabelTitolo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FlowLayoutPanel1: where modules are made (the options) or installed (a package)
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.PulsanteOpzioni)
        Me.FlowLayoutPanel1.Controls.Add(Me.PulsantePacchetto)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Padding = New System.Windows.Forms.Padding(40, 30, 0, 0)
        Me.PulsanteOpzioni.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.PulsanteOpzioni.Image = Global.Zenrerex.My.Resources.Resources.technical_wrench32
        Me.PulsanteOpzioni.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.PulsanteOpzioni.Margin = New System.Windows.Forms.Padding(10)
        Me.PulsanteOpzioni.Name = "PulsanteOpzioni"
        Me.PulsanteOpzioni.Size = New System.Drawing.Size(300, 48)
        Me.PulsanteOpzioni.TabIndex = 0
        Me.PulsantePacchetto.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.PulsantePacchetto.Image = Global.Zenrerex.My.Resources.Resources.cube_add32
        Me.PulsantePacchetto.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.PulsantePacchetto.Margin = New System.Windows.Forms.Padding(10)
        Me.PulsantePacchetto.Name = "PulsantePacchetto"
        Me.PulsantePacchetto.Size = New System.Drawing.Size(300, 48)
        Me.PulsantePacchetto.TabIndex = 1
        '
        'CDBVuoto
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.LabelTitolo)
        Me.Name = "CDBVuoto"
        Me.Size = New System.Drawing.Size(658, 467)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelTitolo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents PulsanteOpzioni As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PulsantePacchetto As DevExpress.XtraEditors.SimpleButton

End Class
