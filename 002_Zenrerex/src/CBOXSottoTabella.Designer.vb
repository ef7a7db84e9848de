<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CBOXSottoTabella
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TextEdit1 = New DevExpress.XtraEditors.TextEdit()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.XtraTabPage1 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage2 = New DevExpress.XtraTab.XtraTabPage()
        Me.Griglia = New DevExpress.XtraGrid.GridControl()
        Me.VistaGriglia = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.Griglia2 = New DevExpress.XtraGrid.GridControl()
        Me.VistaGriglia2 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.Griglia, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VistaGriglia, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Griglia2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VistaGriglia2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.TextEdit1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.XtraTabControl1, 0, 1)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(600, 320)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'TextEdit1
        '
        Me.TextEdit1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextEdit1.Name = "TextEdit1"
        Me.TextEdit1.TabIndex = 0
        '
        'XtraTabControl1
        '
        Me.XtraTabControl1.Controls.Add(Me.XtraTabPage1)
        Me.XtraTabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.TabIndex = 1
        '
        'XtraTabPage1
        '
        Me.XtraTabPage1.Controls.Add(Me.Griglia)
        Me.XtraTabPage1.Name = "XtraTabPage1"
        '
        'XtraTabPage2
        '
        Me.XtraTabPage2.Controls.Add(Me.Griglia2)
        Me.XtraTabPage2.Name = "XtraTabPage2"
        '
        'Griglia
        '
        Me.Griglia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Griglia.MainView = Me.VistaGriglia
        Me.Griglia.Name = "Griglia"
        Me.Griglia.TabIndex = 0
        Me.Griglia.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.VistaGriglia})
        '
        'VistaGriglia
        '
        Me.VistaGriglia.GridControl = Me.Griglia
        Me.VistaGriglia.Name = "VistaGriglia"
        Me.VistaGriglia.OptionsBehavior.Editable = False
        Me.VistaGriglia.OptionsView.ShowGroupPanel = False
        Me.VistaGriglia.FocusRectStyle = DevExpress.XtraGrid.Views.Grid.DrawFocusRectStyle.RowFocus
        '
        'Griglia2
        '
        Me.Griglia2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Griglia2.MainView = Me.VistaGriglia2
        Me.Griglia2.Name = "Griglia2"
        Me.Griglia2.TabIndex = 0
        Me.Griglia2.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.VistaGriglia2})
        '
        'VistaGriglia2
        '
        Me.VistaGriglia2.GridControl = Me.Griglia2
        Me.VistaGriglia2.Name = "VistaGriglia2"
        Me.VistaGriglia2.OptionsBehavior.Editable = False
        Me.VistaGriglia2.OptionsView.ShowGroupPanel = False
        Me.VistaGriglia2.FocusRectStyle = DevExpress.XtraGrid.Views.Grid.DrawFocusRectStyle.RowFocus
        '
        'CBOXSottoTabella
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "CBOXSottoTabella"
        Me.Size = New System.Drawing.Size(600, 320)
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.Griglia, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VistaGriglia, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Griglia2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VistaGriglia2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TextEdit1 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents XtraTabPage1 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage2 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents Griglia As DevExpress.XtraGrid.GridControl
    Friend WithEvents VistaGriglia As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents Griglia2 As DevExpress.XtraGrid.GridControl
    Friend WithEvents VistaGriglia2 As DevExpress.XtraGrid.Views.Grid.GridView
End Class
