<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CReportScriptAZ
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel12 = New System.Windows.Forms.TableLayoutPanel()
        Me.AccordionControl3 = New DevExpress.XtraBars.Navigation.AccordionControl()
        Me.PanelControl3 = New DevExpress.XtraEditors.PanelControl()
        Me.TableLayoutPanel13 = New System.Windows.Forms.TableLayoutPanel()
        Me.TileNavPane5 = New DevExpress.XtraBars.Navigation.TileNavPane()
        Me.NavButton9 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton10 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavButton14 = New DevExpress.XtraBars.Navigation.NavButton()
        Me.TableLayoutPanel14 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel12.SuspendLayout()
        CType(Me.AccordionControl3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelControl3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl3.SuspendLayout()
        Me.TableLayoutPanel13.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel12
        '
        Me.TableLayoutPanel12.BackColor = System.Drawing.Color.White
        Me.TableLayoutPanel12.ColumnCount = 2
        Me.TableLayoutPanel12.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 250.0!))
        Me.TableLayoutPanel12.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel12.Controls.Add(Me.AccordionControl3, 0, 1)
        Me.TableLayoutPanel12.Controls.Add(Me.PanelControl3, 1, 1)
        Me.TableLayoutPanel12.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel12.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel12.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel12.Name = "TableLayoutPanel12"
        Me.TableLayoutPanel12.RowCount = 2
        Me.TableLayoutPanel12.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 15.0!))
        Me.TableLayoutPanel12.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel12.Size = New System.Drawing.Size(803, 469)
        Me.TableLayoutPanel12.TabIndex = 21
        '
        'AccordionControl3
        '
        Me.AccordionControl3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AccordionControl3.Location = New System.Drawing.Point(15, 15)
        Me.AccordionControl3.LookAndFeel.SkinName = "Foggy"
        Me.AccordionControl3.LookAndFeel.UseDefaultLookAndFeel = False
        Me.AccordionControl3.Margin = New System.Windows.Forms.Padding(15, 0, 0, 15)
        Me.AccordionControl3.Name = "AccordionControl3"
        Me.AccordionControl3.ShowFilterControl = DevExpress.XtraBars.Navigation.ShowFilterControl.Never
        Me.AccordionControl3.Size = New System.Drawing.Size(235, 439)
        Me.AccordionControl3.TabIndex = 14
        Me.AccordionControl3.Text = "AccordionControl3"
        '
        'PanelControl3
        '
        Me.PanelControl3.Controls.Add(Me.TableLayoutPanel13)
        Me.PanelControl3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelControl3.Location = New System.Drawing.Point(265, 15)
        Me.PanelControl3.Margin = New System.Windows.Forms.Padding(15, 0, 15, 15)
        Me.PanelControl3.Name = "PanelControl3"
        Me.PanelControl3.Size = New System.Drawing.Size(523, 439)
        Me.PanelControl3.TabIndex = 0
        '
        'TableLayoutPanel13
        '
        Me.TableLayoutPanel13.ColumnCount = 1
        Me.TableLayoutPanel13.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel13.Controls.Add(Me.TileNavPane5, 0, 0)
        Me.TableLayoutPanel13.Controls.Add(Me.TableLayoutPanel14, 0, 1)
        Me.TableLayoutPanel13.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel13.Location = New System.Drawing.Point(2, 2)
        Me.TableLayoutPanel13.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel13.Name = "TableLayoutPanel13"
        Me.TableLayoutPanel13.RowCount = 2
        Me.TableLayoutPanel13.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel13.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel13.Size = New System.Drawing.Size(519, 435)
        Me.TableLayoutPanel13.TabIndex = 1
        '
        'TileNavPane5
        '
        Me.TileNavPane5.Appearance.BackColor = System.Drawing.Color.Gainsboro
        Me.TileNavPane5.Appearance.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.TileNavPane5.Appearance.ForeColor = System.Drawing.Color.Black
        Me.TileNavPane5.Appearance.Options.UseBackColor = True
        Me.TileNavPane5.Appearance.Options.UseFont = True
        Me.TileNavPane5.Appearance.Options.UseForeColor = True
        Me.TileNavPane5.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TileNavPane5.ButtonPadding = New System.Windows.Forms.Padding(12)
        Me.TileNavPane5.Buttons.Add(Me.NavButton9)
        Me.TileNavPane5.Buttons.Add(Me.NavButton10)
        Me.TileNavPane5.Buttons.Add(Me.NavButton14)
        Me.TileNavPane5.DefaultCategory.Name = "TileNavCategory1"
        Me.TileNavPane5.DefaultCategory.OptionsDropDown.BackColor = System.Drawing.Color.Empty
        Me.TileNavPane5.DefaultCategory.OwnerCollection = Nothing
        Me.TileNavPane5.DefaultCategory.Tile.DropDownOptions.BeakColor = System.Drawing.Color.Empty
        Me.TileNavPane5.DefaultCategory.Tile.ItemSize = DevExpress.XtraBars.Navigation.TileBarItemSize.[Default]
        Me.TileNavPane5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TileNavPane5.Location = New System.Drawing.Point(0, 0)
        Me.TileNavPane5.Margin = New System.Windows.Forms.Padding(0)
        Me.TileNavPane5.Name = "TileNavPane5"
        Me.TileNavPane5.OptionsPrimaryDropDown.BackColor = System.Drawing.Color.Empty
        Me.TileNavPane5.OptionsSecondaryDropDown.BackColor = System.Drawing.Color.Empty
        Me.TileNavPane5.Size = New System.Drawing.Size(519, 25)
        Me.TileNavPane5.TabIndex = 19
        Me.TileNavPane5.Text = "TileNavPane5"
        '
        'NavButton9
        '
        Me.NavButton9.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Left
        Me.NavButton9.Appearance.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.NavButton9.Appearance.Options.UseFont = True
        Me.NavButton9.Caption = "Find"
        Me.NavButton9.Name = "NavButton9"
        '
        'NavButton10
        '
        Me.NavButton10.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Left
        Me.NavButton10.Caption = "Replace"
        Me.NavButton10.Name = "NavButton10"
        '
        'NavButton14
        '
        Me.NavButton14.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Right
        Me.NavButton14.Caption = "Color"
        Me.NavButton14.Name = "NavButton14"
        '
        'TableLayoutPanel14
        '
        Me.TableLayoutPanel14.BackColor = System.Drawing.Color.Gainsboro
        Me.TableLayoutPanel14.ColumnCount = 2
        Me.TableLayoutPanel14.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel14.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.TableLayoutPanel14.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel14.Location = New System.Drawing.Point(0, 25)
        Me.TableLayoutPanel14.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel14.Name = "TableLayoutPanel14"
        Me.TableLayoutPanel14.RowCount = 1
        Me.TableLayoutPanel14.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel14.Size = New System.Drawing.Size(519, 410)
        Me.TableLayoutPanel14.TabIndex = 0
        '
        'CReportScriptAZ
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel12)
        Me.Name = "CReportScriptAZ"
        Me.Size = New System.Drawing.Size(803, 469)
        Me.TableLayoutPanel12.ResumeLayout(False)
        CType(Me.AccordionControl3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelControl3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl3.ResumeLayout(False)
        Me.TableLayoutPanel13.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel12 As TableLayoutPanel
    Friend WithEvents AccordionControl3 As DevExpress.XtraBars.Navigation.AccordionControl
    Friend WithEvents PanelControl3 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents TableLayoutPanel13 As TableLayoutPanel
    Friend WithEvents TileNavPane5 As DevExpress.XtraBars.Navigation.TileNavPane
    Friend WithEvents NavButton9 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton10 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents NavButton14 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents TableLayoutPanel14 As TableLayoutPanel
End Class
