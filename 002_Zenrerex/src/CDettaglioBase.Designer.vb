<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CDettaglioBase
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
        Me.components = New System.ComponentModel.Container()
        Me.PanelBarra = New System.Windows.Forms.Panel()
        Me.LabelStato = New DevExpress.XtraEditors.LabelControl()
        Me.LabelTitolo = New DevExpress.XtraEditors.LabelControl()
        Me.BottoneChiudi = New DevExpress.XtraEditors.SimpleButton()
        Me.BottoneAzioni = New DevExpress.XtraEditors.SimpleButton()
        Me.BottoneSalva = New DevExpress.XtraEditors.SimpleButton()
        Me.ContenitoreTAB = New DevExpress.XtraTab.XtraTabControl()
        Me.TimerStato = New System.Windows.Forms.Timer(Me.components)
        Me.PanelBarra.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelBarra
        '
        Me.PanelBarra.Controls.Add(Me.LabelStato)
        Me.PanelBarra.Controls.Add(Me.LabelTitolo)
        Me.PanelBarra.Controls.Add(Me.BottoneChiudi)
        Me.PanelBarra.Controls.Add(Me.BottoneAzioni)
        Me.PanelBarra.Controls.Add(Me.BottoneSalva)
        Me.PanelBarra.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelBarra.Name = "PanelBarra"
        Me.PanelBarra.Padding = New System.Windows.Forms.Padding(4)
        Me.PanelBarra.Size = New System.Drawing.Size(700, 40)
        Me.PanelBarra.TabIndex = 0
        '
        'LabelStato
        '
        Me.LabelStato.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.LabelStato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelStato.Name = "LabelStato"
        Me.LabelStato.TabIndex = 4
        '
        'LabelTitolo
        '
        Me.LabelTitolo.Appearance.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.LabelTitolo.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.LabelTitolo.Dock = System.Windows.Forms.DockStyle.Left
        Me.LabelTitolo.Name = "LabelTitolo"
        Me.LabelTitolo.Size = New System.Drawing.Size(260, 32)
        Me.LabelTitolo.TabIndex = 3
        '
        'BottoneChiudi
        '
        Me.BottoneChiudi.Dock = System.Windows.Forms.DockStyle.Right
        Me.BottoneChiudi.Name = "BottoneChiudi"
        Me.BottoneChiudi.Size = New System.Drawing.Size(90, 32)
        Me.BottoneChiudi.TabIndex = 2
        '
        'BottoneAzioni
        '
        Me.BottoneAzioni.Dock = System.Windows.Forms.DockStyle.Right
        Me.BottoneAzioni.Name = "BottoneAzioni"
        Me.BottoneAzioni.Size = New System.Drawing.Size(90, 32)
        Me.BottoneAzioni.TabIndex = 1
        '
        'BottoneSalva
        '
        Me.BottoneSalva.Dock = System.Windows.Forms.DockStyle.Right
        Me.BottoneSalva.Name = "BottoneSalva"
        Me.BottoneSalva.Size = New System.Drawing.Size(90, 32)
        Me.BottoneSalva.TabIndex = 0
        '
        'ContenitoreTAB
        '
        Me.ContenitoreTAB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContenitoreTAB.Name = "ContenitoreTAB"
        Me.ContenitoreTAB.TabIndex = 1
        '
        'TimerStato
        '
        Me.TimerStato.Interval = 5000
        '
        'CDettaglioBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ContenitoreTAB)
        Me.Controls.Add(Me.PanelBarra)
        Me.Name = "CDettaglioBase"
        Me.Size = New System.Drawing.Size(700, 600)
        Me.PanelBarra.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PanelBarra As System.Windows.Forms.Panel
    Friend WithEvents LabelStato As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelTitolo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BottoneChiudi As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BottoneAzioni As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BottoneSalva As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents ContenitoreTAB As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TimerStato As System.Windows.Forms.Timer
End Class
