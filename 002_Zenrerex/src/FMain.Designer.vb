Partial Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TileNavPane2 = New DevExpress.XtraBars.Navigation.TileNavPane()
        Me.NavButton3 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton7 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton6 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton4 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton12 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton13 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton14 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton15 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton16 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton9 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton10 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.AccordionControl1 = New DevExpress.XtraBars.Navigation.AccordionControl()
        Me.TileNavPane3 = New DevExpress.XtraBars.Navigation.TileNavPane()
        Me.TileNavPane4 = New DevExpress.XtraBars.Navigation.TileNavPane()
        Me.TableLayoutPanel5 = New System.Windows.Forms.TableLayoutPanel()
        Me.ContenitoreTAB = New DevExpress.XtraTab.XtraTabControl()
        Me.CNotifiche1 = New Zenrerex.CNotifiche()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel6 = New System.Windows.Forms.TableLayoutPanel()
        Me.TInizioReport = New TXTextControl.TextControl()
        Me.TFineReport = New TXTextControl.TextControl()
        Me.TFinePagina = New TXTextControl.TextControl()
        Me.TDettaglio = New TXTextControl.TextControl()
        Me.TInizioPagina = New TXTextControl.TextControl()
        Me.TFinale = New TXTextControl.TextControl()
        Me.TRigaVuota = New TXTextControl.TextControl()
        Me.TFineReportC = New TXTextControl.TextControl()
        Me.TRigaVuota2 = New TXTextControl.TextControl()
        Me.TFinePaginaC = New TXTextControl.TextControl()
        Me.TDettaglioC = New TXTextControl.TextControl()
        Me.TInizioPaginaC = New TXTextControl.TextControl()
        Me.TInizioReportC = New TXTextControl.TextControl()
        Me.TestoCopia = New TXTextControl.TextControl()
        Me.TestoMisura = New TXTextControl.TextControl()
        Me.TileNavPane1 = New DevExpress.XtraBars.Navigation.TileNavPane()
        Me.NavButton2 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton11 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.FlyoutPanel1 = New DevExpress.Utils.FlyoutPanel()
        Me.FlyoutPanelControl1 = New DevExpress.Utils.FlyoutPanelControl()
        Me.AccordionControl2 = New DevExpress.XtraBars.Navigation.AccordionControl()
        Me.AccordionControlElement3 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement4 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement5 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.BM = New DevExpress.XtraBars.BarManager(Me.components)
        Me.PM = New DevExpress.XtraBars.PopupMenu(Me.components)
        Me.AL = New DevExpress.XtraBars.Alerter.AlertControl(Me.components)
        Me.SplashScreenManager1 = New DevExpress.XtraSplashScreen.SplashScreenManager(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer4 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Panel1: loading panel (its Label1 turns red with the message of a failed start)
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(30, 39, 48)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Name = "Panel1"
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Calibri", 14.0!)
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Name = "Label1"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TableLayoutPanel1: toolbar, menu and pages (or the sync picture), status bar
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.TileNavPane2, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel2, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.TileNavPane1, 0, 2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        '
        'TileNavPane2: toolbar
        '
        Me.TileNavPane2.Buttons.Add(Me.NavButton3)
        Me.TileNavPane2.Buttons.Add(Me.NavButton7)
        Me.TileNavPane2.Buttons.Add(Me.NavButton6)
        Me.TileNavPane2.Buttons.Add(Me.NavButton4)
        Me.TileNavPane2.Buttons.Add(Me.NavButton12)
        Me.TileNavPane2.Buttons.Add(Me.NavButton13)
        Me.TileNavPane2.Buttons.Add(Me.NavButton14)
        Me.TileNavPane2.Buttons.Add(Me.NavButton15)
        Me.TileNavPane2.Buttons.Add(Me.NavButton16)
        Me.TileNavPane2.Buttons.Add(Me.NavButton9)
        Me.TileNavPane2.Buttons.Add(Me.NavButton10)
        Me.TileNavPane2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TileNavPane2.Name = "TileNavPane2"
        Me.NavButton3.Glyph = My.Resources.Resources.r1
        Me.NavButton7.Glyph = My.Resources.Resources.add32
        Me.NavButton6.Glyph = My.Resources.Resources.script32
        Me.NavButton4.Glyph = My.Resources.Resources.bell32
        Me.NavButton12.Glyph = My.Resources.Resources.technical_wrench32
        Me.NavButton13.Glyph = My.Resources.Resources.printer32
        Me.NavButton14.Glyph = My.Resources.Resources.anonymous_1_32
        Me.NavButton15.Glyph = My.Resources.Resources.cube_add32
        Me.NavButton16.Glyph = My.Resources.Resources.wizard32
        Me.NavButton9.Glyph = My.Resources.Resources.technical_wrench24
        Me.NavButton10.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Right
        Me.NavButton10.Glyph = My.Resources.Resources.help32b
        '
        'Panel2: the menu and pages, with PictureBox1 over them while a sync runs
        '
        Me.Panel2.Controls.Add(Me.TableLayoutPanel2)
        Me.Panel2.Controls.Add(Me.PictureBox1)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Visible = False
        '
        'TableLayoutPanel2: menu, pages, hidden print texts
        '
        Me.TableLayoutPanel2.ColumnCount = 3
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 250.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.TableLayoutPanel4, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.TableLayoutPanel5, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.TableLayoutPanel3, 2, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        '
        'TableLayoutPanel4: the menu, TileNavPane3 (row of height 0) and the quick-add bar (40 when it has buttons)
        '
        Me.TableLayoutPanel4.ColumnCount = 1
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.Controls.Add(Me.AccordionControl1, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.TileNavPane3, 0, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.TileNavPane4, 0, 2)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel4.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 3
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.AccordionControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AccordionControl1.Name = "AccordionControl1"
        Me.TileNavPane3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TileNavPane3.Name = "TileNavPane3"
        Me.TileNavPane4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TileNavPane4.Name = "TileNavPane4"
        '
        'TableLayoutPanel5: the pages and the notifications column (0 or 250)
        '
        Me.TableLayoutPanel5.ColumnCount = 2
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 250.0!))
        Me.TableLayoutPanel5.Controls.Add(Me.ContenitoreTAB, 0, 0)
        Me.TableLayoutPanel5.Controls.Add(Me.CNotifiche1, 1, 0)
        Me.TableLayoutPanel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel5.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel5.Name = "TableLayoutPanel5"
        Me.TableLayoutPanel5.RowCount = 1
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ContenitoreTAB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContenitoreTAB.Name = "ContenitoreTAB"
        Me.CNotifiche1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CNotifiche1.Name = "CNotifiche1"
        '
        'TableLayoutPanel3 / TableLayoutPanel6: the report texts that CStampa fills (hidden column)
        '
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.Controls.Add(Me.TableLayoutPanel6, 0, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 1
        Me.TableLayoutPanel6.ColumnCount = 1
        Me.TableLayoutPanel6.Controls.Add(Me.TInizioReport)
        Me.TableLayoutPanel6.Controls.Add(Me.TFineReport)
        Me.TableLayoutPanel6.Controls.Add(Me.TFinePagina)
        Me.TableLayoutPanel6.Controls.Add(Me.TDettaglio)
        Me.TableLayoutPanel6.Controls.Add(Me.TInizioPagina)
        Me.TableLayoutPanel6.Controls.Add(Me.TFinale)
        Me.TableLayoutPanel6.Controls.Add(Me.TRigaVuota)
        Me.TableLayoutPanel6.Controls.Add(Me.TFineReportC)
        Me.TableLayoutPanel6.Controls.Add(Me.TRigaVuota2)
        Me.TableLayoutPanel6.Controls.Add(Me.TFinePaginaC)
        Me.TableLayoutPanel6.Controls.Add(Me.TDettaglioC)
        Me.TableLayoutPanel6.Controls.Add(Me.TInizioPaginaC)
        Me.TableLayoutPanel6.Controls.Add(Me.TInizioReportC)
        Me.TableLayoutPanel6.Controls.Add(Me.TestoCopia)
        Me.TableLayoutPanel6.Controls.Add(Me.TestoMisura)
        Me.TableLayoutPanel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel6.Name = "TableLayoutPanel6"
        '
        'TileNavPane1: status bar (message, then system and user on the right)
        '
        Me.TileNavPane1.Buttons.Add(Me.NavButton2)
        Me.TileNavPane1.Buttons.Add(Me.NavButton11)
        Me.TileNavPane1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TileNavPane1.ForeColor = System.Drawing.Color.White
        Me.TileNavPane1.Name = "TileNavPane1"
        Me.NavButton11.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Right
        '
        'FlyoutPanel1: archives of the selected module, over the menu
        '
        Me.FlyoutPanel1.Controls.Add(Me.FlyoutPanelControl1)
        Me.FlyoutPanel1.Name = "FlyoutPanel1"
        Me.FlyoutPanel1.OwnerControl = Me.AccordionControl1
        Me.FlyoutPanel1.Size = New System.Drawing.Size(250, 120)
        Me.FlyoutPanel1.Visible = False
        Me.FlyoutPanelControl1.Controls.Add(Me.AccordionControl2)
        Me.FlyoutPanelControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AccordionControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AccordionControl2.Elements.Add(Me.AccordionControlElement3)
        Me.AccordionControlElement3.Elements.Add(Me.AccordionControlElement4)
        Me.AccordionControlElement3.Elements.Add(Me.AccordionControlElement5)
        Me.AccordionControlElement3.Expanded = True
        Me.AccordionControlElement4.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.AccordionControlElement5.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        '
        'BM, PM (the popup menu of every verb), AL (alerts), timers
        '
        Me.BM.Form = Me
        Me.PM.Manager = Me.BM
        Me.AL.Buttons.Add(New DevExpress.XtraBars.Alerter.AlertButton())
        Me.Timer1.Interval = 5000
        Me.Timer2.Interval = 500
        '
        'FMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1200, 720)
        Me.Controls.Add(Me.FlyoutPanel1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "FMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ContenitoreTAB As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TileNavPane1 As DevExpress.XtraBars.Navigation.TileNavPane
    Friend WithEvents BM As DevExpress.XtraBars.BarManager
    Friend WithEvents barDockControlTop As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlBottom As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlLeft As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlRight As DevExpress.XtraBars.BarDockControl
    Friend WithEvents NavButton2 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents TileNavPane2 As DevExpress.XtraBars.Navigation.TileNavPane
    Friend WithEvents NavButton3 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents BarAndDockingController1 As DevExpress.XtraBars.BarAndDockingController
    Friend WithEvents AdornerUIManager1 As DevExpress.Utils.VisualEffects.AdornerUIManager
    Friend WithEvents NavButton7 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents SplashScreenManager1 As DevExpress.XtraSplashScreen.SplashScreenManager
    Friend WithEvents AL As DevExpress.XtraBars.Alerter.AlertControl
    Friend WithEvents NavButton8 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton10 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents AccordionControl1 As DevExpress.XtraBars.Navigation.AccordionControl
    Friend WithEvents CNotifiche1 As Zenrerex.CNotifiche
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel4 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel5 As TableLayoutPanel
    Friend WithEvents TestoMisura As TXTextControl.TextControl
    Friend WithEvents TileNavPane3 As DevExpress.XtraBars.Navigation.TileNavPane
    Friend WithEvents NavButton12 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton14 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton15 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents FlyoutPanel1 As DevExpress.Utils.FlyoutPanel
    Friend WithEvents FlyoutPanelControl1 As DevExpress.Utils.FlyoutPanelControl
    Friend WithEvents AccordionControl2 As DevExpress.XtraBars.Navigation.AccordionControl
    Friend WithEvents AccordionControlElement3 As DevExpress.XtraBars.Navigation.AccordionControlElement
    Friend WithEvents AccordionControlElement4 As DevExpress.XtraBars.Navigation.AccordionControlElement
    Friend WithEvents AccordionControlElement5 As DevExpress.XtraBars.Navigation.AccordionControlElement
    Friend WithEvents NavButton4 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton13 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton6 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton9 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents NavButton11 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents TableLayoutPanel6 As TableLayoutPanel
    Friend WithEvents TInizioReport As TXTextControl.TextControl
    Friend WithEvents TFineReport As TXTextControl.TextControl
    Friend WithEvents TFinePagina As TXTextControl.TextControl
    Friend WithEvents TDettaglio As TXTextControl.TextControl
    Friend WithEvents TInizioPagina As TXTextControl.TextControl
    Friend WithEvents TFinale As TXTextControl.TextControl
    Friend WithEvents TRigaVuota As TXTextControl.TextControl
    Friend WithEvents TFineReportC As TXTextControl.TextControl
    Friend WithEvents TRigaVuota2 As TXTextControl.TextControl
    Friend WithEvents TFinePaginaC As TXTextControl.TextControl
    Friend WithEvents TDettaglioC As TXTextControl.TextControl
    Friend WithEvents TInizioPaginaC As TXTextControl.TextControl
    Friend WithEvents TInizioReportC As TXTextControl.TextControl
    Friend WithEvents TestoCopia As TXTextControl.TextControl
    Friend WithEvents TileNavPane4 As DevExpress.XtraBars.Navigation.TileNavPane
End Class
