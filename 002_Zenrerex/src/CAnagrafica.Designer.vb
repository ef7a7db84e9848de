<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CAnagrafica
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
        Me.BarraStrumenti = New System.Windows.Forms.ToolStrip()
        Me.BottoneNuovo = New System.Windows.Forms.ToolStripButton()
        Me.BottoneApri = New System.Windows.Forms.ToolStripButton()
        Me.BottoneVista = New System.Windows.Forms.ToolStripButton()
        Me.BottoneArchivi = New System.Windows.Forms.ToolStripDropDownButton()
        Me.BottoneAggiorna = New System.Windows.Forms.ToolStripButton()
        Me.EtichettaVista = New System.Windows.Forms.ToolStripLabel()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.XtraTabPage1 = New DevExpress.XtraTab.XtraTabPage()
        Me.CTabella1 = New Zenrerex.CTabella()
        Me.XtraTabPage2 = New DevExpress.XtraTab.XtraTabPage()
        Me.SchedulerControl1 = New DevExpress.XtraScheduler.SchedulerControl()
        Me.SchedulerStorage1 = New DevExpress.XtraScheduler.SchedulerStorage(Me.components)
        Me.XtraTabPage3 = New DevExpress.XtraTab.XtraTabPage()
        Me.MapControl1 = New DevExpress.XtraMap.MapControl()
        Me.XtraTabPage4 = New DevExpress.XtraTab.XtraTabPage()
        Me.ListaGalleria = New System.Windows.Forms.ListView()
        Me.ImmaginiGalleria = New System.Windows.Forms.ImageList(Me.components)
        Me.XtraTabPage5 = New DevExpress.XtraTab.XtraTabPage()
        Me.BottoneNuovoVuota = New DevExpress.XtraEditors.SimpleButton()
        Me.EtichettaVuota = New DevExpress.XtraEditors.LabelControl()
        Me.BarraStrumenti.SuspendLayout()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControl1.SuspendLayout()
        Me.XtraTabPage1.SuspendLayout()
        Me.XtraTabPage2.SuspendLayout()
        CType(Me.SchedulerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabPage3.SuspendLayout()
        CType(Me.MapControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabPage4.SuspendLayout()
        Me.XtraTabPage5.SuspendLayout()
        Me.SuspendLayout()
        '
        'BarraStrumenti
        '
        Me.BarraStrumenti.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.BarraStrumenti.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BottoneNuovo, Me.BottoneApri, Me.BottoneVista, Me.BottoneArchivi, Me.BottoneAggiorna, Me.EtichettaVista})
        Me.BarraStrumenti.Location = New System.Drawing.Point(0, 0)
        Me.BarraStrumenti.Name = "BarraStrumenti"
        Me.BarraStrumenti.Size = New System.Drawing.Size(658, 25)
        Me.BarraStrumenti.TabIndex = 1
        '
        'BottoneNuovo, BottoneApri, BottoneVista, BottoneArchivi, BottoneAggiorna, EtichettaVista
        '
        Me.BottoneNuovo.Name = "BottoneNuovo"
        Me.BottoneNuovo.Image = Global.Zenrerex.My.Resources.Resources.add32
        Me.BottoneApri.Name = "BottoneApri"
        Me.BottoneApri.Image = Global.Zenrerex.My.Resources.Resources.folder232
        Me.BottoneVista.Name = "BottoneVista"
        Me.BottoneVista.Visible = False
        Me.BottoneArchivi.Name = "BottoneArchivi"
        Me.BottoneArchivi.Image = Global.Zenrerex.My.Resources.Resources.box32
        Me.BottoneArchivi.Visible = False
        Me.BottoneAggiorna.Name = "BottoneAggiorna"
        Me.BottoneAggiorna.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BottoneAggiorna.Image = Global.Zenrerex.My.Resources.Resources.refresh32
        Me.EtichettaVista.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.EtichettaVista.Name = "EtichettaVista"
        '
        'XtraTabControl1
        '
        Me.XtraTabControl1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.XtraTabControl1.BorderStylePage = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.XtraTabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraTabControl1.Location = New System.Drawing.Point(0, 25)
        Me.XtraTabControl1.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat
        Me.XtraTabControl1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.XtraTabControl1.Margin = New System.Windows.Forms.Padding(0)
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.SelectedTabPage = Me.XtraTabPage1
        Me.XtraTabControl1.Size = New System.Drawing.Size(658, 442)
        Me.XtraTabControl1.TabIndex = 0
        Me.XtraTabControl1.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.XtraTabPage1, Me.XtraTabPage2, Me.XtraTabPage3, Me.XtraTabPage4, Me.XtraTabPage5})
        '
        'XtraTabPage1: the list
        '
        Me.XtraTabPage1.Controls.Add(Me.CTabella1)
        Me.XtraTabPage1.Name = "XtraTabPage1"
        Me.XtraTabPage1.Size = New System.Drawing.Size(658, 420)
        Me.XtraTabPage1.Text = "XtraTabPage1"
        Me.CTabella1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CTabella1.Name = "CTabella1"
        Me.CTabella1.TabIndex = 0
        '
        'XtraTabPage2: the agenda
        '
        Me.XtraTabPage2.Controls.Add(Me.SchedulerControl1)
        Me.XtraTabPage2.Name = "XtraTabPage2"
        Me.XtraTabPage2.Size = New System.Drawing.Size(658, 420)
        Me.XtraTabPage2.Text = "XtraTabPage2"
        Me.SchedulerControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SchedulerControl1.Name = "SchedulerControl1"
        Me.SchedulerControl1.Storage = Me.SchedulerStorage1
        Me.SchedulerControl1.TabIndex = 0
        '
        'XtraTabPage3: the map
        '
        Me.XtraTabPage3.Controls.Add(Me.MapControl1)
        Me.XtraTabPage3.Name = "XtraTabPage3"
        Me.XtraTabPage3.Size = New System.Drawing.Size(658, 420)
        Me.XtraTabPage3.Text = "XtraTabPage3"
        Me.MapControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MapControl1.Name = "MapControl1"
        Me.MapControl1.TabIndex = 0
        '
        'XtraTabPage4: the gallery
        '
        Me.XtraTabPage4.Controls.Add(Me.ListaGalleria)
        Me.XtraTabPage4.Name = "XtraTabPage4"
        Me.XtraTabPage4.Size = New System.Drawing.Size(658, 420)
        Me.XtraTabPage4.Text = "XtraTabPage4"
        Me.ListaGalleria.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListaGalleria.LargeImageList = Me.ImmaginiGalleria
        Me.ListaGalleria.MultiSelect = False
        Me.ListaGalleria.Name = "ListaGalleria"
        Me.ListaGalleria.TabIndex = 0
        Me.ListaGalleria.View = System.Windows.Forms.View.LargeIcon
        Me.ImmaginiGalleria.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.ImmaginiGalleria.ImageSize = New System.Drawing.Size(128, 128)
        '
        'XtraTabPage5: no record yet
        '
        Me.XtraTabPage5.Controls.Add(Me.BottoneNuovoVuota)
        Me.XtraTabPage5.Controls.Add(Me.EtichettaVuota)
        Me.XtraTabPage5.Name = "XtraTabPage5"
        Me.XtraTabPage5.Size = New System.Drawing.Size(658, 420)
        Me.XtraTabPage5.Text = "XtraTabPage5"
        Me.EtichettaVuota.Dock = System.Windows.Forms.DockStyle.Top
        Me.EtichettaVuota.Font = New System.Drawing.Font("Calibri", 18.0!)
        Me.EtichettaVuota.Name = "EtichettaVuota"
        Me.EtichettaVuota.Size = New System.Drawing.Size(658, 120)
        Me.EtichettaVuota.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BottoneNuovoVuota.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.BottoneNuovoVuota.Image = Global.Zenrerex.My.Resources.Resources.add32
        Me.BottoneNuovoVuota.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.BottoneNuovoVuota.Location = New System.Drawing.Point(229, 140)
        Me.BottoneNuovoVuota.Name = "BottoneNuovoVuota"
        Me.BottoneNuovoVuota.Size = New System.Drawing.Size(200, 44)
        Me.BottoneNuovoVuota.TabIndex = 1
        '
        'CAnagrafica
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.XtraTabControl1)
        Me.Controls.Add(Me.BarraStrumenti)
        Me.Name = "CAnagrafica"
        Me.Size = New System.Drawing.Size(658, 467)
        Me.BarraStrumenti.ResumeLayout(False)
        Me.BarraStrumenti.PerformLayout()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabControl1.ResumeLayout(False)
        Me.XtraTabPage1.ResumeLayout(False)
        Me.XtraTabPage2.ResumeLayout(False)
        CType(Me.SchedulerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabPage3.ResumeLayout(False)
        CType(Me.MapControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabPage4.ResumeLayout(False)
        Me.XtraTabPage5.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BarraStrumenti As System.Windows.Forms.ToolStrip
    Friend WithEvents BottoneNuovo As System.Windows.Forms.ToolStripButton
    Friend WithEvents BottoneApri As System.Windows.Forms.ToolStripButton
    Friend WithEvents BottoneVista As System.Windows.Forms.ToolStripButton
    Friend WithEvents BottoneArchivi As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents BottoneAggiorna As System.Windows.Forms.ToolStripButton
    Friend WithEvents EtichettaVista As System.Windows.Forms.ToolStripLabel
    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents XtraTabPage1 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents CTabella1 As Zenrerex.CTabella
    Friend WithEvents XtraTabPage2 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents SchedulerControl1 As DevExpress.XtraScheduler.SchedulerControl
    Friend WithEvents SchedulerStorage1 As DevExpress.XtraScheduler.SchedulerStorage
    Friend WithEvents XtraTabPage3 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents MapControl1 As DevExpress.XtraMap.MapControl
    Friend WithEvents XtraTabPage4 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents ListaGalleria As System.Windows.Forms.ListView
    Friend WithEvents ImmaginiGalleria As System.Windows.Forms.ImageList
    Friend WithEvents XtraTabPage5 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents BottoneNuovoVuota As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents EtichettaVuota As DevExpress.XtraEditors.LabelControl

End Class
