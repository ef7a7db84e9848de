Partial Friend Class FTabella

    ''' <summary>
    ''' The controls declared in FTabella.vb: on the left VGridControl1 (categories FEATURES, STYLE and
    ''' FUNCMANAGEMENT), on the right VGridControl2 (the mobile cell) with the guide button under it,
    ''' and at the bottom SimpleButton1 (guide, or delete when the caller says so) and SimpleButton4
    ''' (OK or Save). A link row opens its editor on click; the title and subtitle rows pick fields
    ''' through their button.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.VGridControl1 = New DevExpress.XtraVerticalGrid.VGridControl()
        Me.VGridControl2 = New DevExpress.XtraVerticalGrid.VGridControl()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton2 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton4 = New DevExpress.XtraEditors.SimpleButton()
        Me.RepositoryItemComboBox1 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.RepositoryItemComboBox2 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.RepositoryItemComboBox3 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.RepositoryItemCheckEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.RepositoryItemCheckEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.RepositoryItemSpinEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.RepositoryItemButtonEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.RepositoryItemButtonEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.RepositoryItemHyperLinkEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit3 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit4 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit5 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit6 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit7 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit8 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit9 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit10 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit11 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit12 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit13 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.category = New DevExpress.XtraVerticalGrid.Rows.CategoryRow()
        Me.category1 = New DevExpress.XtraVerticalGrid.Rows.CategoryRow()
        Me.category2 = New DevExpress.XtraVerticalGrid.Rows.CategoryRow()
        Me.category3 = New DevExpress.XtraVerticalGrid.Rows.CategoryRow()
        Me.row = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row1 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row2 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row3 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row4 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row5 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row6 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row7 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row8 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row9 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row10 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row11 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row12 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row13 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row14 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row15 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row16 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row17 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row18 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row19 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row20 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row21 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row22 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row23 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row24 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.row25 = New DevExpress.XtraVerticalGrid.Rows.EditorRow()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        CType(Me.VGridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VGridControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1: the features grid, the mobile cell column, the buttons bar
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 60.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.VGridControl1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel3, 0, 1)
        Me.TableLayoutPanel1.SetColumnSpan(Me.TableLayoutPanel3, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        '
        'TableLayoutPanel2: the mobile cell grid and its guide button
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.VGridControl2, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.SimpleButton2, 0, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 34.0!))
        '
        'TableLayoutPanel3: guide or delete, filler, OK
        '
        Me.TableLayoutPanel3.ColumnCount = 3
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.SimpleButton1, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.SimpleButton4, 2, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 1
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        '
        'SimpleButton1, SimpleButton2, SimpleButton4
        '
        Me.SimpleButton1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SimpleButton2.Name = "SimpleButton2"
        Me.SimpleButton4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SimpleButton4.Name = "SimpleButton4"
        '
        'Repository items: the lists take no typing, the links are clicked, not edited
        '
        Me.RepositoryItemComboBox1.Name = "RepositoryItemComboBox1"
        Me.RepositoryItemComboBox1.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.RepositoryItemComboBox2.Name = "RepositoryItemComboBox2"
        Me.RepositoryItemComboBox2.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.RepositoryItemComboBox3.Name = "RepositoryItemComboBox3"
        Me.RepositoryItemComboBox3.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.RepositoryItemCheckEdit1.Name = "RepositoryItemCheckEdit1"
        Me.RepositoryItemCheckEdit2.Name = "RepositoryItemCheckEdit2"
        Me.RepositoryItemSpinEdit1.IsFloatValue = False
        Me.RepositoryItemSpinEdit1.Name = "RepositoryItemSpinEdit1"
        Me.RepositoryItemButtonEdit1.Name = "RepositoryItemButtonEdit1"
        Me.RepositoryItemButtonEdit2.Name = "RepositoryItemButtonEdit2"
        For Each Link As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit In New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit() {Me.RepositoryItemHyperLinkEdit1, Me.RepositoryItemHyperLinkEdit2, Me.RepositoryItemHyperLinkEdit3, Me.RepositoryItemHyperLinkEdit4, Me.RepositoryItemHyperLinkEdit5, Me.RepositoryItemHyperLinkEdit6, Me.RepositoryItemHyperLinkEdit7, Me.RepositoryItemHyperLinkEdit8, Me.RepositoryItemHyperLinkEdit9, Me.RepositoryItemHyperLinkEdit10, Me.RepositoryItemHyperLinkEdit11, Me.RepositoryItemHyperLinkEdit12, Me.RepositoryItemHyperLinkEdit13}
            Link.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Next
        '
        'VGridControl1
        '
        Me.VGridControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VGridControl1.Name = "VGridControl1"
        Me.VGridControl1.RowHeaderWidth = 200
        Me.VGridControl1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemComboBox1, Me.RepositoryItemComboBox2, Me.RepositoryItemComboBox3, Me.RepositoryItemCheckEdit1, Me.RepositoryItemCheckEdit2, Me.RepositoryItemSpinEdit1, Me.RepositoryItemButtonEdit1, Me.RepositoryItemHyperLinkEdit1, Me.RepositoryItemHyperLinkEdit3, Me.RepositoryItemHyperLinkEdit4, Me.RepositoryItemHyperLinkEdit5, Me.RepositoryItemHyperLinkEdit6, Me.RepositoryItemHyperLinkEdit7, Me.RepositoryItemHyperLinkEdit8, Me.RepositoryItemHyperLinkEdit9, Me.RepositoryItemHyperLinkEdit10, Me.RepositoryItemHyperLinkEdit11, Me.RepositoryItemHyperLinkEdit12, Me.RepositoryItemHyperLinkEdit13})
        Me.VGridControl1.Rows.AddRange(New DevExpress.XtraVerticalGrid.Rows.BaseRow() {Me.category3, Me.category2, Me.category1})
        Me.category3.ChildRows.AddRange(New DevExpress.XtraVerticalGrid.Rows.BaseRow() {Me.row1, Me.row5, Me.row8, Me.row7, Me.row9, Me.row10, Me.row21, Me.row12})
        Me.category3.Name = "category3"
        Me.category2.ChildRows.AddRange(New DevExpress.XtraVerticalGrid.Rows.BaseRow() {Me.row, Me.row4, Me.row11, Me.row18, Me.row19, Me.row20, Me.row25})
        Me.category2.Name = "category2"
        Me.category1.ChildRows.AddRange(New DevExpress.XtraVerticalGrid.Rows.BaseRow() {Me.row14, Me.row13, Me.row15, Me.row16, Me.row17, Me.row22, Me.row23, Me.row24})
        Me.category1.Name = "category1"
        '
        'VGridControl2
        '
        Me.VGridControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VGridControl2.Name = "VGridControl2"
        Me.VGridControl2.RowHeaderWidth = 140
        Me.VGridControl2.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemButtonEdit2, Me.RepositoryItemHyperLinkEdit2})
        Me.VGridControl2.Rows.AddRange(New DevExpress.XtraVerticalGrid.Rows.BaseRow() {Me.category})
        Me.category.ChildRows.AddRange(New DevExpress.XtraVerticalGrid.Rows.BaseRow() {Me.row2, Me.row3, Me.row6})
        Me.category.Name = "category"
        '
        'Rows and their editors (rows 19, 20 and 24 are plain text)
        '
        Me.row.Name = "row"
        Me.row.Properties.RowEdit = Me.RepositoryItemButtonEdit1
        Me.row1.Name = "row1"
        Me.row1.Properties.RowEdit = Me.RepositoryItemComboBox3
        Me.row2.Name = "row2"
        Me.row2.Properties.RowEdit = Me.RepositoryItemButtonEdit2
        Me.row3.Name = "row3"
        Me.row3.Properties.RowEdit = Me.RepositoryItemButtonEdit2
        Me.row4.Name = "row4"
        Me.row4.Properties.RowEdit = Me.RepositoryItemCheckEdit1
        Me.row5.Name = "row5"
        Me.row5.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit1
        Me.row6.Name = "row6"
        Me.row6.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit2
        Me.row7.Name = "row7"
        Me.row7.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit3
        Me.row8.Name = "row8"
        Me.row8.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit4
        Me.row9.Name = "row9"
        Me.row9.Properties.RowEdit = Me.RepositoryItemCheckEdit1
        Me.row10.Name = "row10"
        Me.row10.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit5
        Me.row11.Name = "row11"
        Me.row11.Properties.RowEdit = Me.RepositoryItemSpinEdit1
        Me.row12.Name = "row12"
        Me.row12.Properties.RowEdit = Me.RepositoryItemCheckEdit1
        Me.row13.Name = "row13"
        Me.row13.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit7
        Me.row14.Name = "row14"
        Me.row14.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit6
        Me.row15.Name = "row15"
        Me.row15.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit8
        Me.row16.Name = "row16"
        Me.row16.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit9
        Me.row17.Name = "row17"
        Me.row17.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit10
        Me.row18.Name = "row18"
        Me.row18.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit11
        Me.row19.Name = "row19"
        Me.row20.Name = "row20"
        Me.row21.Name = "row21"
        Me.row21.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit12
        Me.row22.Name = "row22"
        Me.row22.Properties.RowEdit = Me.RepositoryItemHyperLinkEdit13
        Me.row23.Name = "row23"
        Me.row23.Properties.RowEdit = Me.RepositoryItemCheckEdit2
        Me.row24.Name = "row24"
        Me.row25.Name = "row25"
        Me.row25.Properties.RowEdit = Me.RepositoryItemComboBox2
        '
        'FTabella
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 620)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.MinimizeBox = False
        Me.Name = "FTabella"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.VGridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VGridControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
