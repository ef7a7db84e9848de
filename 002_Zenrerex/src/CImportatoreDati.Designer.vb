<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CImportatoreDati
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
    'Non modificarla mai mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CImportatoreDati))
        Me.BarManager1 = New DevExpress.XtraBars.BarManager(Me.components)
        Me.Bar2 = New DevExpress.XtraBars.Bar()
        Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarSubItem1 = New DevExpress.XtraBars.BarSubItem()
        Me.BarButtonItem4 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem5 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem7 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem6 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem3 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem2 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem8 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarAndDockingController1 = New DevExpress.XtraBars.BarAndDockingController(Me.components)
        Me.barDockControlTop = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlBottom = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlLeft = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlRight = New DevExpress.XtraBars.BarDockControl()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.VGridControl2 = New DevExpress.XtraVerticalGrid.VGridControl()
        Me.RepositoryItemComboBox1 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.RepositoryItemCheckEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.row = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row1 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.category = New DevExpress.XtraVerticalGrid.Rows.CategoryRow()
        Me.SpreadsheetControl1 = New DevExpress.XtraSpreadsheet.SpreadsheetControl()
        Me.BarButtonItem9 = New DevExpress.XtraBars.BarButtonItem()
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BarAndDockingController1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.VGridControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemComboBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemCheckEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BarManager1
        '
        Me.BarManager1.Bars.AddRange(New DevExpress.XtraBars.Bar() {Me.Bar2})
        Me.BarManager1.Controller = Me.BarAndDockingController1
        Me.BarManager1.DockControls.Add(Me.barDockControlTop)
        Me.BarManager1.DockControls.Add(Me.barDockControlBottom)
        Me.BarManager1.DockControls.Add(Me.barDockControlLeft)
        Me.BarManager1.DockControls.Add(Me.barDockControlRight)
        Me.BarManager1.Form = Me
        Me.BarManager1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.BarButtonItem1, Me.BarButtonItem2, Me.BarButtonItem3, Me.BarSubItem1, Me.BarButtonItem4, Me.BarButtonItem5, Me.BarButtonItem6, Me.BarButtonItem7, Me.BarButtonItem8, Me.BarButtonItem9})
        Me.BarManager1.MainMenu = Me.Bar2
        Me.BarManager1.MaxItemId = 22
        '
        'Bar2
        '
        Me.Bar2.BarAppearance.Disabled.Font = New System.Drawing.Font("Calibri", 11.0!)
        Me.Bar2.BarAppearance.Disabled.Options.UseFont = True
        Me.Bar2.BarAppearance.Hovered.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.Bar2.BarAppearance.Hovered.Options.UseFont = True
        Me.Bar2.BarAppearance.Normal.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.Bar2.BarAppearance.Normal.Options.UseFont = True
        Me.Bar2.BarAppearance.Pressed.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.Bar2.BarAppearance.Pressed.Options.UseFont = True
        Me.Bar2.BarName = "Main menu"
        Me.Bar2.DockCol = 0
        Me.Bar2.DockRow = 0
        Me.Bar2.DockStyle = DevExpress.XtraBars.BarDockStyle.Top
        Me.Bar2.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.BarButtonItem1, DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph), New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.BarSubItem1, DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph), New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.BarButtonItem3, DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph), New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.BarButtonItem2, "", True, True, True, 0, Nothing, DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph), New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.BarButtonItem9, DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph), New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.BarButtonItem8, DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph)})
        Me.Bar2.OptionsBar.AllowQuickCustomization = False
        Me.Bar2.OptionsBar.DisableClose = True
        Me.Bar2.OptionsBar.DisableCustomization = True
        Me.Bar2.OptionsBar.DrawDragBorder = False
        Me.Bar2.OptionsBar.MultiLine = True
        Me.Bar2.OptionsBar.UseWholeRow = True
        Me.Bar2.Text = "Main menu"
        '
        'BarButtonItem1
        '
        Me.BarButtonItem1.Caption = "Apri..."
        Me.BarButtonItem1.Glyph = CType(resources.GetObject("BarButtonItem1.Glyph"), System.Drawing.Image)
        Me.BarButtonItem1.Id = 12
        Me.BarButtonItem1.Name = "BarButtonItem1"
        '
        'BarSubItem1
        '
        Me.BarSubItem1.Caption = "Template di Importazione"
        Me.BarSubItem1.Glyph = CType(resources.GetObject("BarSubItem1.Glyph"), System.Drawing.Image)
        Me.BarSubItem1.Id = 15
        Me.BarSubItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BarButtonItem4), New DevExpress.XtraBars.LinkPersistInfo(Me.BarButtonItem5), New DevExpress.XtraBars.LinkPersistInfo(Me.BarButtonItem7), New DevExpress.XtraBars.LinkPersistInfo(Me.BarButtonItem6)})
        Me.BarSubItem1.Name = "BarSubItem1"
        '
        'BarButtonItem4
        '
        Me.BarButtonItem4.Caption = "Apri"
        Me.BarButtonItem4.Glyph = CType(resources.GetObject("BarButtonItem4.Glyph"), System.Drawing.Image)
        Me.BarButtonItem4.Id = 16
        Me.BarButtonItem4.Name = "BarButtonItem4"
        '
        'BarButtonItem5
        '
        Me.BarButtonItem5.Caption = "Salva"
        Me.BarButtonItem5.Glyph = CType(resources.GetObject("BarButtonItem5.Glyph"), System.Drawing.Image)
        Me.BarButtonItem5.Id = 17
        Me.BarButtonItem5.Name = "BarButtonItem5"
        Me.BarButtonItem5.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'BarButtonItem7
        '
        Me.BarButtonItem7.Caption = "Rinomina"
        Me.BarButtonItem7.Glyph = CType(resources.GetObject("BarButtonItem7.Glyph"), System.Drawing.Image)
        Me.BarButtonItem7.Id = 19
        Me.BarButtonItem7.Name = "BarButtonItem7"
        Me.BarButtonItem7.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'BarButtonItem6
        '
        Me.BarButtonItem6.Caption = "Elimina"
        Me.BarButtonItem6.Glyph = CType(resources.GetObject("BarButtonItem6.Glyph"), System.Drawing.Image)
        Me.BarButtonItem6.Id = 18
        Me.BarButtonItem6.Name = "BarButtonItem6"
        Me.BarButtonItem6.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'BarButtonItem3
        '
        Me.BarButtonItem3.Caption = "Escludi Riga"
        Me.BarButtonItem3.Glyph = CType(resources.GetObject("BarButtonItem3.Glyph"), System.Drawing.Image)
        Me.BarButtonItem3.Id = 14
        Me.BarButtonItem3.Name = "BarButtonItem3"
        Me.BarButtonItem3.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'BarButtonItem2
        '
        Me.BarButtonItem2.Caption = "Importa"
        Me.BarButtonItem2.Glyph = CType(resources.GetObject("BarButtonItem2.Glyph"), System.Drawing.Image)
        Me.BarButtonItem2.Id = 13
        Me.BarButtonItem2.Name = "BarButtonItem2"
        Me.BarButtonItem2.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'BarButtonItem8
        '
        Me.BarButtonItem8.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.BarButtonItem8.Caption = "guidax"
        Me.BarButtonItem8.Glyph = CType(resources.GetObject("BarButtonItem8.Glyph"), System.Drawing.Image)
        Me.BarButtonItem8.Id = 20
        Me.BarButtonItem8.Name = "BarButtonItem8"
        '
        'BarAndDockingController1
        '
        Me.BarAndDockingController1.LookAndFeel.SkinName = "Foggy"
        Me.BarAndDockingController1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.BarAndDockingController1.PropertiesBar.AllowLinkLighting = False
        Me.BarAndDockingController1.PropertiesBar.DefaultGlyphSize = New System.Drawing.Size(16, 16)
        Me.BarAndDockingController1.PropertiesBar.DefaultLargeGlyphSize = New System.Drawing.Size(32, 32)
        '
        'barDockControlTop
        '
        Me.barDockControlTop.CausesValidation = False
        Me.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.barDockControlTop.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlTop.Size = New System.Drawing.Size(904, 42)
        '
        'barDockControlBottom
        '
        Me.barDockControlBottom.CausesValidation = False
        Me.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.barDockControlBottom.Location = New System.Drawing.Point(0, 461)
        Me.barDockControlBottom.Size = New System.Drawing.Size(904, 0)
        '
        'barDockControlLeft
        '
        Me.barDockControlLeft.CausesValidation = False
        Me.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.barDockControlLeft.Location = New System.Drawing.Point(0, 42)
        Me.barDockControlLeft.Size = New System.Drawing.Size(0, 419)
        '
        'barDockControlRight
        '
        Me.barDockControlRight.CausesValidation = False
        Me.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.barDockControlRight.Location = New System.Drawing.Point(904, 42)
        Me.barDockControlRight.Size = New System.Drawing.Size(0, 419)
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.VGridControl2)
        Me.Panel1.Location = New System.Drawing.Point(9, 70)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(15)
        Me.Panel1.Size = New System.Drawing.Size(641, 222)
        Me.Panel1.TabIndex = 6
        '
        'VGridControl2
        '
        Me.VGridControl2.Appearance.BandBorder.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.BandBorder.Options.UseFont = True
        Me.VGridControl2.Appearance.Category.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.Category.Options.UseFont = True
        Me.VGridControl2.Appearance.CategoryExpandButton.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.CategoryExpandButton.Options.UseFont = True
        Me.VGridControl2.Appearance.DisabledRecordValue.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.DisabledRecordValue.Options.UseFont = True
        Me.VGridControl2.Appearance.DisabledRow.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.DisabledRow.Options.UseFont = True
        Me.VGridControl2.Appearance.Empty.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.Empty.Options.UseFont = True
        Me.VGridControl2.Appearance.ExpandButton.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.ExpandButton.Options.UseFont = True
        Me.VGridControl2.Appearance.FixedLine.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.FixedLine.Options.UseFont = True
        Me.VGridControl2.Appearance.FocusedCell.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.FocusedCell.Options.UseFont = True
        Me.VGridControl2.Appearance.FocusedRecord.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.FocusedRecord.Options.UseFont = True
        Me.VGridControl2.Appearance.FocusedRow.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.FocusedRow.Options.UseFont = True
        Me.VGridControl2.Appearance.HideSelectionRow.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.HideSelectionRow.Options.UseFont = True
        Me.VGridControl2.Appearance.HorzLine.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.HorzLine.Options.UseFont = True
        Me.VGridControl2.Appearance.ModifiedRecordValue.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.ModifiedRecordValue.Options.UseFont = True
        Me.VGridControl2.Appearance.ModifiedRow.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.ModifiedRow.Options.UseFont = True
        Me.VGridControl2.Appearance.PressedRow.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.PressedRow.Options.UseFont = True
        Me.VGridControl2.Appearance.ReadOnlyRecordValue.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.ReadOnlyRecordValue.ForeColor = System.Drawing.Color.Black
        Me.VGridControl2.Appearance.ReadOnlyRecordValue.Options.UseFont = True
        Me.VGridControl2.Appearance.ReadOnlyRecordValue.Options.UseForeColor = True
        Me.VGridControl2.Appearance.ReadOnlyRow.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.ReadOnlyRow.ForeColor = System.Drawing.Color.Black
        Me.VGridControl2.Appearance.ReadOnlyRow.Options.UseFont = True
        Me.VGridControl2.Appearance.ReadOnlyRow.Options.UseForeColor = True
        Me.VGridControl2.Appearance.RecordValue.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.RecordValue.Options.UseFont = True
        Me.VGridControl2.Appearance.RowHeaderPanel.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.RowHeaderPanel.Options.UseFont = True
        Me.VGridControl2.Appearance.VertLine.Font = New System.Drawing.Font("Calibri", 10.0!)
        Me.VGridControl2.Appearance.VertLine.Options.UseFont = True
        Me.VGridControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VGridControl2.Location = New System.Drawing.Point(15, 15)
        Me.VGridControl2.LookAndFeel.SkinName = "Foggy"
        Me.VGridControl2.LookAndFeel.UseDefaultLookAndFeel = False
        Me.VGridControl2.Margin = New System.Windows.Forms.Padding(15, 15, 15, 7)
        Me.VGridControl2.Name = "VGridControl2"
        Me.VGridControl2.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemComboBox1, Me.RepositoryItemCheckEdit1})
        Me.VGridControl2.RowHeaderWidth = 89
        Me.VGridControl2.Rows.AddRange(New DevExpress.XtraVerticalGrid.Rows.BaseRow() {Me.row, Me.row1, Me.category})
        Me.VGridControl2.Size = New System.Drawing.Size(611, 192)
        Me.VGridControl2.TabIndex = 10
        '
        'RepositoryItemComboBox1
        '
        Me.RepositoryItemComboBox1.AutoHeight = False
        Me.RepositoryItemComboBox1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemComboBox1.Name = "RepositoryItemComboBox1"
        Me.RepositoryItemComboBox1.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        '
        'RepositoryItemCheckEdit1
        '
        Me.RepositoryItemCheckEdit1.AutoHeight = False
        Me.RepositoryItemCheckEdit1.Name = "RepositoryItemCheckEdit1"
        Me.RepositoryItemCheckEdit1.NullStyle = DevExpress.XtraEditors.Controls.StyleIndeterminate.Unchecked
        '
        'row
        '
        Me.row.Height = 25
        Me.row.Name = "row"
        Me.row.Properties.FieldName = "nomecampo"
        Me.row.Properties.RowEdit = Me.RepositoryItemComboBox1
        '
        'row1
        '
        Me.row1.Height = 25
        Me.row1.Name = "row1"
        Me.row1.Properties.FieldName = "chiave"
        Me.row1.Properties.RowEdit = Me.RepositoryItemCheckEdit1
        '
        'category
        '
        Me.category.Height = 10
        Me.category.Name = "category"
        '
        'SpreadsheetControl1
        '
        Me.SpreadsheetControl1.Location = New System.Drawing.Point(132, 315)
        Me.SpreadsheetControl1.LookAndFeel.SkinName = "Foggy"
        Me.SpreadsheetControl1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.SpreadsheetControl1.MenuManager = Me.BarManager1
        Me.SpreadsheetControl1.Name = "SpreadsheetControl1"
        Me.SpreadsheetControl1.Size = New System.Drawing.Size(250, 120)
        Me.SpreadsheetControl1.TabIndex = 11
        Me.SpreadsheetControl1.Text = "SpreadsheetControl1"
        '
        'BarButtonItem9
        '
        Me.BarButtonItem9.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.BarButtonItem9.Caption = "videox"
        Me.BarButtonItem9.Glyph = CType(resources.GetObject("BarButtonItem9.Glyph"), System.Drawing.Image)
        Me.BarButtonItem9.Id = 21
        Me.BarButtonItem9.Name = "BarButtonItem9"
        '
        'CImportatoreDati
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SpreadsheetControl1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.barDockControlLeft)
        Me.Controls.Add(Me.barDockControlRight)
        Me.Controls.Add(Me.barDockControlBottom)
        Me.Controls.Add(Me.barDockControlTop)
        Me.Name = "CImportatoreDati"
        Me.Size = New System.Drawing.Size(904, 461)
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BarAndDockingController1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        CType(Me.VGridControl2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemComboBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemCheckEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BarManager1 As DevExpress.XtraBars.BarManager
    Friend WithEvents Bar2 As DevExpress.XtraBars.Bar
    Friend WithEvents BarAndDockingController1 As DevExpress.XtraBars.BarAndDockingController
    Friend WithEvents barDockControlTop As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlBottom As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlLeft As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlRight As DevExpress.XtraBars.BarDockControl
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SpreadsheetControl1 As DevExpress.XtraSpreadsheet.SpreadsheetControl
    Friend WithEvents VGridControl2 As DevExpress.XtraVerticalGrid.VGridControl
    Friend WithEvents RepositoryItemComboBox1 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents row As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents row1 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents category As DevExpress.XtraVerticalGrid.Rows.CategoryRow
    Friend WithEvents RepositoryItemCheckEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents BarButtonItem2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarButtonItem4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem6 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem7 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem8 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem9 As DevExpress.XtraBars.BarButtonItem
End Class
