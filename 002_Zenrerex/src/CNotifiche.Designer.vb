<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CNotifiche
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
        Me.components = New System.ComponentModel.Container()
        Me.BarraNotifiche = New System.Windows.Forms.ToolStrip()
        Me.EtichettaTitolo = New System.Windows.Forms.ToolStripLabel()
        Me.BottoneProssime = New System.Windows.Forms.ToolStripButton()
        Me.BottoneTutte = New System.Windows.Forms.ToolStripButton()
        Me.ListaNotifiche = New System.Windows.Forms.ListView()
        Me.ColonnaTitolo = New System.Windows.Forms.ColumnHeader()
        Me.ColonnaData = New System.Windows.Forms.ColumnHeader()
        Me.MenuNotifica = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.VoceApri = New System.Windows.Forms.ToolStripMenuItem()
        Me.VoceFatto = New System.Windows.Forms.ToolStripMenuItem()
        Me.VocePosponi = New System.Windows.Forms.ToolStripMenuItem()
        Me.Orologio = New System.Windows.Forms.Timer(Me.components)
        Me.Avvisi = New DevExpress.XtraBars.Alerter.AlertControl(Me.components)
        Me.BarraNotifiche.SuspendLayout()
        Me.MenuNotifica.SuspendLayout()
        Me.SuspendLayout()
        '
        'BarraNotifiche: the title and the two views
        '
        Me.BarraNotifiche.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.BarraNotifiche.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EtichettaTitolo, Me.BottoneProssime, Me.BottoneTutte})
        Me.BarraNotifiche.Name = "BarraNotifiche"
        Me.BarraNotifiche.TabIndex = 1
        Me.EtichettaTitolo.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Bold)
        Me.EtichettaTitolo.Image = Global.Zenrerex.My.Resources.Resources.bell32
        Me.EtichettaTitolo.Name = "EtichettaTitolo"
        Me.BottoneProssime.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.BottoneProssime.Checked = True
        Me.BottoneProssime.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BottoneProssime.Image = Global.Zenrerex.My.Resources.Resources.push_pin
        Me.BottoneProssime.Name = "BottoneProssime"
        Me.BottoneTutte.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.BottoneTutte.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BottoneTutte.Image = Global.Zenrerex.My.Resources.Resources.inbox32b
        Me.BottoneTutte.Name = "BottoneTutte"
        '
        'ListaNotifiche: one line per reminder, its title and its time
        '
        Me.ListaNotifiche.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColonnaTitolo, Me.ColonnaData})
        Me.ListaNotifiche.ContextMenuStrip = Me.MenuNotifica
        Me.ListaNotifiche.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListaNotifiche.FullRowSelect = True
        Me.ListaNotifiche.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ListaNotifiche.HideSelection = False
        Me.ListaNotifiche.MultiSelect = False
        Me.ListaNotifiche.Name = "ListaNotifiche"
        Me.ListaNotifiche.ShowItemToolTips = True
        Me.ListaNotifiche.TabIndex = 0
        Me.ListaNotifiche.View = System.Windows.Forms.View.Details
        Me.ColonnaTitolo.Width = 140
        Me.ColonnaData.Width = 95
        '
        'MenuNotifica: open the record, done, postpone
        '
        Me.MenuNotifica.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VoceApri, Me.VoceFatto, Me.VocePosponi})
        Me.MenuNotifica.Name = "MenuNotifica"
        Me.VoceApri.Image = Global.Zenrerex.My.Resources.Resources.folder232
        Me.VoceApri.Name = "VoceApri"
        Me.VoceFatto.Image = Global.Zenrerex.My.Resources.Resources.checkmark32
        Me.VoceFatto.Name = "VoceFatto"
        Me.VocePosponi.Image = Global.Zenrerex.My.Resources.Resources.cloud_clock32
        Me.VocePosponi.Name = "VocePosponi"
        '
        'Orologio: looks for the reminders whose time has come
        '
        Me.Orologio.Enabled = True
        Me.Orologio.Interval = 30000
        '
        'CNotifiche
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ListaNotifiche)
        Me.Controls.Add(Me.BarraNotifiche)
        Me.Name = "CNotifiche"
        Me.Size = New System.Drawing.Size(250, 467)
        Me.BarraNotifiche.ResumeLayout(False)
        Me.BarraNotifiche.PerformLayout()
        Me.MenuNotifica.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BarraNotifiche As System.Windows.Forms.ToolStrip
    Friend WithEvents EtichettaTitolo As System.Windows.Forms.ToolStripLabel
    Friend WithEvents BottoneProssime As System.Windows.Forms.ToolStripButton
    Friend WithEvents BottoneTutte As System.Windows.Forms.ToolStripButton
    Friend WithEvents ListaNotifiche As System.Windows.Forms.ListView
    Friend WithEvents ColonnaTitolo As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColonnaData As System.Windows.Forms.ColumnHeader
    Friend WithEvents MenuNotifica As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents VoceApri As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VoceFatto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VocePosponi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Orologio As System.Windows.Forms.Timer
    Friend WithEvents Avvisi As DevExpress.XtraBars.Alerter.AlertControl

End Class
