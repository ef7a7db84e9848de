<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CEditorDataBase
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
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CEditorDataBase))
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.CTabella4 = New Zenrerex.CTabella()
        Me.CTabella5 = New Zenrerex.CTabella()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.XtraTabPage1 = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage2 = New DevExpress.XtraTab.XtraTabPage()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControl1.SuspendLayout()
        Me.XtraTabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 250.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.CTabella4, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.CTabella5, 1, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(861, 512)
        Me.TableLayoutPanel2.TabIndex = 5
        '
        'CTabella4
        '
        Me.CTabella4.AltezzaControllo = -1
        Me.CTabella4.AnchorC = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CTabella4.BackColor = System.Drawing.Color.White
        Me.CTabella4.Bloccato = False
        Me.CTabella4.Campo = Nothing
        Me.CTabella4.Cella = Nothing
        Me.CTabella4.Chiave = ""
        Me.CTabella4.ChiaviEspressioni = CType(resources.GetObject("CTabella4.ChiaviEspressioni"), System.Collections.Generic.Dictionary(Of String, Object))
        Me.CTabella4.ChiaviTrigger = CType(resources.GetObject("CTabella4.ChiaviTrigger"), System.Collections.Generic.Dictionary(Of String, Object))
        Me.CTabella4.ColonneBloccate = False
        Me.CTabella4.ColoreBordo = System.Drawing.Color.Empty
        Me.CTabella4.ColoreCampo = System.Drawing.Color.Empty
        Me.CTabella4.ColoreEtichetta = System.Drawing.Color.Empty
        Me.CTabella4.ColoreSfondoCampo = System.Drawing.Color.Empty
        Me.CTabella4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CTabella4.DockC = System.Windows.Forms.DockStyle.Fill
        Me.CTabella4.Editabile = True
        Me.CTabella4.Etichetta = ""
        Me.CTabella4.EvidenziaSelezione = False
        Me.CTabella4.FontCampo = Nothing
        Me.CTabella4.FontEtichetta = Nothing
        Me.CTabella4.HeightC = 492
        Me.CTabella4.LeftC = 10
        Me.CTabella4.Location = New System.Drawing.Point(10, 10)
        Me.CTabella4.Margin = New System.Windows.Forms.Padding(10, 10, 5, 10)
        Me.CTabella4.Margini = New System.Windows.Forms.Padding(10, 10, 5, 10)
        Me.CTabella4.Name = "CTabella4"
        Me.CTabella4.NomeTabella = ""
        Me.CTabella4.Obbligatorio = False
        Me.CTabella4.SelezioneMultipla = False
        Me.CTabella4.Size = New System.Drawing.Size(235, 492)
        Me.CTabella4.TabellaDati = Nothing
        Me.CTabella4.TabellaDB = Nothing
        Me.CTabella4.TabIndex = 0
        Me.CTabella4.TopC = 10
        Me.CTabella4.VisibleC = True
        Me.CTabella4.Visualizzabile = True
        Me.CTabella4.VisualizzaBottoni = True
        Me.CTabella4.VisualizzaBottoniSettaggi = True
        Me.CTabella4.WidthC = 235
        '
        'CTabella5
        '
        Me.CTabella5.AltezzaControllo = -1
        Me.CTabella5.AnchorC = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CTabella5.BackColor = System.Drawing.Color.White
        Me.CTabella5.Bloccato = False
        Me.CTabella5.Campo = Nothing
        Me.CTabella5.Cella = Nothing
        Me.CTabella5.Chiave = ""
        Me.CTabella5.ChiaviEspressioni = CType(resources.GetObject("CTabella5.ChiaviEspressioni"), System.Collections.Generic.Dictionary(Of String, Object))
        Me.CTabella5.ChiaviTrigger = CType(resources.GetObject("CTabella5.ChiaviTrigger"), System.Collections.Generic.Dictionary(Of String, Object))
        Me.CTabella5.ColonneBloccate = False
        Me.CTabella5.ColoreBordo = System.Drawing.Color.Empty
        Me.CTabella5.ColoreCampo = System.Drawing.Color.Empty
        Me.CTabella5.ColoreEtichetta = System.Drawing.Color.Empty
        Me.CTabella5.ColoreSfondoCampo = System.Drawing.Color.Empty
        Me.CTabella5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CTabella5.DockC = System.Windows.Forms.DockStyle.Fill
        Me.CTabella5.Editabile = True
        Me.CTabella5.Etichetta = ""
        Me.CTabella5.EvidenziaSelezione = False
        Me.CTabella5.FontCampo = Nothing
        Me.CTabella5.FontEtichetta = Nothing
        Me.CTabella5.HeightC = 492
        Me.CTabella5.LeftC = 255
        Me.CTabella5.Location = New System.Drawing.Point(255, 10)
        Me.CTabella5.Margin = New System.Windows.Forms.Padding(5, 10, 10, 10)
        Me.CTabella5.Margini = New System.Windows.Forms.Padding(5, 10, 10, 10)
        Me.CTabella5.Name = "CTabella5"
        Me.CTabella5.NomeTabella = ""
        Me.CTabella5.Obbligatorio = False
        Me.CTabella5.SelezioneMultipla = False
        Me.CTabella5.Size = New System.Drawing.Size(596, 492)
        Me.CTabella5.TabellaDati = Nothing
        Me.CTabella5.TabellaDB = Nothing
        Me.CTabella5.TabIndex = 1
        Me.CTabella5.TopC = 10
        Me.CTabella5.VisibleC = True
        Me.CTabella5.Visualizzabile = True
        Me.CTabella5.VisualizzaBottoni = True
        Me.CTabella5.VisualizzaBottoniSettaggi = True
        Me.CTabella5.WidthC = 596
        '
        'XtraTabControl1
        '
        Me.XtraTabControl1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.XtraTabControl1.BorderStylePage = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.XtraTabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraTabControl1.Location = New System.Drawing.Point(0, 0)
        Me.XtraTabControl1.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat
        Me.XtraTabControl1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.XtraTabControl1.Margin = New System.Windows.Forms.Padding(0)
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.SelectedTabPage = Me.XtraTabPage1
        Me.XtraTabControl1.Size = New System.Drawing.Size(861, 534)
        Me.XtraTabControl1.TabIndex = 6
        Me.XtraTabControl1.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.XtraTabPage1, Me.XtraTabPage2})
        '
        'XtraTabPage1
        '
        Me.XtraTabPage1.Controls.Add(Me.TableLayoutPanel2)
        Me.XtraTabPage1.Name = "XtraTabPage1"
        Me.XtraTabPage1.Size = New System.Drawing.Size(861, 512)
        Me.XtraTabPage1.Text = "XtraTabPage1"
        '
        'XtraTabPage2
        '
        Me.XtraTabPage2.Name = "XtraTabPage2"
        Me.XtraTabPage2.Size = New System.Drawing.Size(861, 512)
        Me.XtraTabPage2.Text = "XtraTabPage2"
        '
        'CEditorDataBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.XtraTabControl1)
        Me.Name = "CEditorDataBase"
        Me.Size = New System.Drawing.Size(861, 534)
        Me.TableLayoutPanel2.ResumeLayout(False)
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabControl1.ResumeLayout(False)
        Me.XtraTabPage1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents CTabella4 As CTabella
    Friend WithEvents CTabella5 As CTabella
    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents XtraTabPage1 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPage2 As DevExpress.XtraTab.XtraTabPage
End Class
