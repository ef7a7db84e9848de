<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CDObbiettivoR
    Inherits CDWidget

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.GaugeControl1 = New DevExpress.XtraGauges.Win.GaugeControl()
        Me.SuspendLayout()
        '
        'GaugeControl1
        '
        Me.GaugeControl1.BackColor = System.Drawing.Color.White
        Me.GaugeControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GaugeControl1.Name = "GaugeControl1"
        Me.Panel1.Controls.Add(Me.GaugeControl1)
        '
        'CDObbiettivoR
        '
        Me.Name = "CDObbiettivoR"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents GaugeControl1 As DevExpress.XtraGauges.Win.GaugeControl
End Class
