<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class COpzioni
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
    'Non modificarla mai più nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.XtraTabPage1 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage2 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage3 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage4 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage5 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage6 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage7 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage8 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage9 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage10 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage11 = New DevExpress.XtraTab.XtraTabPage()
        Me.CEditorTabelle1 = New Zenrerex.CEditorTabelle()
        Me.CElencoStampe1 = New Zenrerex.CElencoStampe()
        Me.CEditorCategorie1 = New Zenrerex.CEditorCategorie()
        Me.CEditorUtenti1 = New Zenrerex.CEditorUtenti()
        Me.CEditorAlberi1 = New Zenrerex.CEditorAlberi()
        Me.CEditorScript1 = New Zenrerex.CEditorScript()
        Me.CEditorScriptLUA1 = New Zenrerex.CEditorScriptLUA()
        Me.CEditorDataBase1 = New Zenrerex.CEditorDataBase()
        Me.CImportatoreDati1 = New Zenrerex.CImportatoreDati()
        Me.CEditorModuli1 = New Zenrerex.CEditorModuli()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControl1.SuspendLayout()
        Me.XtraTabPage1.SuspendLayout()
        Me.XtraTabPage2.SuspendLayout()
        Me.XtraTabPage3.SuspendLayout()
        Me.XtraTabPage4.SuspendLayout()
        Me.XtraTabPage5.SuspendLayout()
        Me.XtraTabPage6.SuspendLayout()
        Me.XtraTabPage7.SuspendLayout()
        Me.XtraTabPage8.SuspendLayout()
        Me.XtraTabPage9.SuspendLayout()
        Me.XtraTabPage10.SuspendLayout()
        Me.XtraTabPage11.SuspendLayout()
        Me.SuspendLayout()
        '
        'XtraTabControl1
        '
        Me.XtraTabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraTabControl1.Location = New System.Drawing.Point(0, 0)
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.Size = New System.Drawing.Size(900, 560)
        Me.XtraTabControl1.TabIndex = 0
        Me.XtraTabControl1.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.XtraTabPage1, Me.XtraTabPage2, Me.XtraTabPage11, Me.XtraTabPage3, Me.XtraTabPage4, Me.XtraTabPage5, Me.XtraTabPage6, Me.XtraTabPage7, Me.XtraTabPage8, Me.XtraTabPage9, Me.XtraTabPage10})
        '
        'XtraTabPage1
        '
        Me.XtraTabPage1.Name = "XtraTabPage1"
        Me.XtraTabPage1.Size = New System.Drawing.Size(894, 534)
        '
        'XtraTabPage2
        '
        Me.XtraTabPage2.Controls.Add(Me.CEditorTabelle1)
        Me.XtraTabPage2.Name = "XtraTabPage2"
        Me.XtraTabPage2.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorTabelle1
        '
        Me.CEditorTabelle1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorTabelle1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorTabelle1.Name = "CEditorTabelle1"
        Me.CEditorTabelle1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorTabelle1.TabIndex = 0
        '
        'XtraTabPage11
        '
        Me.XtraTabPage11.Controls.Add(Me.CEditorModuli1)
        Me.XtraTabPage11.Name = "XtraTabPage11"
        Me.XtraTabPage11.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorModuli1
        '
        Me.CEditorModuli1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorModuli1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorModuli1.Name = "CEditorModuli1"
        Me.CEditorModuli1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorModuli1.TabIndex = 0
        '
        'XtraTabPage3
        '
        Me.XtraTabPage3.Controls.Add(Me.CElencoStampe1)
        Me.XtraTabPage3.Name = "XtraTabPage3"
        Me.XtraTabPage3.Size = New System.Drawing.Size(894, 534)
        '
        'CElencoStampe1
        '
        Me.CElencoStampe1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CElencoStampe1.Location = New System.Drawing.Point(0, 0)
        Me.CElencoStampe1.Name = "CElencoStampe1"
        Me.CElencoStampe1.Size = New System.Drawing.Size(894, 534)
        Me.CElencoStampe1.TabIndex = 0
        '
        'XtraTabPage4
        '
        Me.XtraTabPage4.Controls.Add(Me.CEditorCategorie1)
        Me.XtraTabPage4.Name = "XtraTabPage4"
        Me.XtraTabPage4.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorCategorie1
        '
        Me.CEditorCategorie1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorCategorie1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorCategorie1.Name = "CEditorCategorie1"
        Me.CEditorCategorie1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorCategorie1.TabIndex = 0
        '
        'XtraTabPage5
        '
        Me.XtraTabPage5.Controls.Add(Me.CEditorUtenti1)
        Me.XtraTabPage5.Name = "XtraTabPage5"
        Me.XtraTabPage5.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorUtenti1
        '
        Me.CEditorUtenti1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorUtenti1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorUtenti1.Name = "CEditorUtenti1"
        Me.CEditorUtenti1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorUtenti1.TabIndex = 0
        '
        'XtraTabPage6
        '
        Me.XtraTabPage6.Controls.Add(Me.CEditorAlberi1)
        Me.XtraTabPage6.Name = "XtraTabPage6"
        Me.XtraTabPage6.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorAlberi1
        '
        Me.CEditorAlberi1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorAlberi1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorAlberi1.Name = "CEditorAlberi1"
        Me.CEditorAlberi1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorAlberi1.TabIndex = 0
        '
        'XtraTabPage7
        '
        Me.XtraTabPage7.Controls.Add(Me.CEditorScript1)
        Me.XtraTabPage7.Name = "XtraTabPage7"
        Me.XtraTabPage7.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorScript1
        '
        Me.CEditorScript1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorScript1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorScript1.Name = "CEditorScript1"
        Me.CEditorScript1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorScript1.TabIndex = 0
        '
        'XtraTabPage8
        '
        Me.XtraTabPage8.Controls.Add(Me.CEditorScriptLUA1)
        Me.XtraTabPage8.Name = "XtraTabPage8"
        Me.XtraTabPage8.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorScriptLUA1
        '
        Me.CEditorScriptLUA1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorScriptLUA1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorScriptLUA1.Name = "CEditorScriptLUA1"
        Me.CEditorScriptLUA1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorScriptLUA1.TabIndex = 0
        '
        'XtraTabPage9
        '
        Me.XtraTabPage9.Controls.Add(Me.CEditorDataBase1)
        Me.XtraTabPage9.Name = "XtraTabPage9"
        Me.XtraTabPage9.Size = New System.Drawing.Size(894, 534)
        '
        'CEditorDataBase1
        '
        Me.CEditorDataBase1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEditorDataBase1.Location = New System.Drawing.Point(0, 0)
        Me.CEditorDataBase1.Name = "CEditorDataBase1"
        Me.CEditorDataBase1.Size = New System.Drawing.Size(894, 534)
        Me.CEditorDataBase1.TabIndex = 0
        '
        'XtraTabPage10
        '
        Me.XtraTabPage10.Controls.Add(Me.CImportatoreDati1)
        Me.XtraTabPage10.Name = "XtraTabPage10"
        Me.XtraTabPage10.Size = New System.Drawing.Size(894, 534)
        '
        'CImportatoreDati1
        '
        Me.CImportatoreDati1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CImportatoreDati1.Location = New System.Drawing.Point(0, 0)
        Me.CImportatoreDati1.Name = "CImportatoreDati1"
        Me.CImportatoreDati1.Size = New System.Drawing.Size(894, 534)
        Me.CImportatoreDati1.TabIndex = 0
        '
        'COpzioni
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.XtraTabControl1)
        Me.Name = "COpzioni"
        Me.Size = New System.Drawing.Size(900, 560)
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabPage1.ResumeLayout(False)
        Me.XtraTabPage2.ResumeLayout(False)
        Me.XtraTabPage3.ResumeLayout(False)
        Me.XtraTabPage4.ResumeLayout(False)
        Me.XtraTabPage5.ResumeLayout(False)
        Me.XtraTabPage6.ResumeLayout(False)
        Me.XtraTabPage7.ResumeLayout(False)
        Me.XtraTabPage8.ResumeLayout(False)
        Me.XtraTabPage9.ResumeLayout(False)
        Me.XtraTabPage10.ResumeLayout(False)
        Me.XtraTabPage11.ResumeLayout(False)
        Me.XtraTabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents XtraTabPage1 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage2 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage3 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage4 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage5 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage6 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage7 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage8 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage9 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage10 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage11 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents CEditorTabelle1 As CEditorTabelle
    Friend WithEvents CElencoStampe1 As CElencoStampe
    Friend WithEvents CEditorCategorie1 As CEditorCategorie
    Friend WithEvents CEditorUtenti1 As CEditorUtenti
    Friend WithEvents CEditorAlberi1 As CEditorAlberi
    Friend WithEvents CEditorScript1 As CEditorScript
    Friend WithEvents CEditorScriptLUA1 As CEditorScriptLUA
    Friend WithEvents CEditorDataBase1 As CEditorDataBase
    Friend WithEvents CImportatoreDati1 As CImportatoreDati
    Friend WithEvents CEditorModuli1 As CEditorModuli
End Class
