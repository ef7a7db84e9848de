<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CDGrafico
    Inherits CDWidget

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ChartControl1 = New DevExpress.XtraCharts.ChartControl()
        Me.SuspendLayout()
        '
        'ChartControl1
        '
        Me.ChartControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartControl1.Name = "ChartControl1"
        Me.Panel1.Controls.Add(Me.ChartControl1)
        '
        'CDGrafico
        '
        Me.Name = "CDGrafico"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents ChartControl1 As DevExpress.XtraCharts.ChartControl
End Class
