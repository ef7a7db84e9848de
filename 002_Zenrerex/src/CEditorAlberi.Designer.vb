<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CEditorAlberi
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CEditorAlberi))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.CsAlbero1 = New Zenrerex.CSAlbero()
        Me.CTabella1 = New Zenrerex.CTabella()
        Me.buttonImages = New System.Windows.Forms.ImageList(Me.components)
        Me.Immagini = New DevExpress.Utils.ImageCollection(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.Immagini, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.CsAlbero1, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.CTabella1, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(685, 448)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'CsAlbero1
        '
        Me.CsAlbero1.BackColor = System.Drawing.Color.White
        Me.CsAlbero1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CsAlbero1.Location = New System.Drawing.Point(342, 10)
        Me.CsAlbero1.Margin = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.CsAlbero1.Name = "CsAlbero1"
        Me.CsAlbero1.Size = New System.Drawing.Size(343, 438)
        Me.CsAlbero1.TabIndex = 0
        '
        'CTabella1
        '
        Me.CTabella1.AltezzaControllo = -1
        Me.CTabella1.AnchorC = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CTabella1.BackColor = System.Drawing.Color.White
        Me.CTabella1.Bloccato = False
        Me.CTabella1.Campo = Nothing
        Me.CTabella1.Cella = Nothing
        Me.CTabella1.Chiave = ""
        Me.CTabella1.ChiaviEspressioni = CType(resources.GetObject("CTabella1.ChiaviEspressioni"), System.Collections.Generic.Dictionary(Of String, Object))
        Me.CTabella1.ChiaviTrigger = CType(resources.GetObject("CTabella1.ChiaviTrigger"), System.Collections.Generic.Dictionary(Of String, Object))
        Me.CTabella1.ColonneBloccate = False
        Me.CTabella1.ColoreBordo = System.Drawing.Color.Empty
        Me.CTabella1.ColoreCampo = System.Drawing.Color.Empty
        Me.CTabella1.ColoreEtichetta = System.Drawing.Color.Empty
        Me.CTabella1.ColoreSfondoCampo = System.Drawing.Color.Empty
        Me.CTabella1.ContenitoreScroll = Nothing
        Me.CTabella1.DisattivaSelezione = False
        Me.CTabella1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CTabella1.DockC = System.Windows.Forms.DockStyle.Fill
        Me.CTabella1.Editabile = True
        Me.CTabella1.Etichetta = ""
        Me.CTabella1.EvidenziaSelezione = False
        Me.CTabella1.FontCampo = Nothing
        Me.CTabella1.FontEtichetta = Nothing
        Me.CTabella1.HeightC = 428
        Me.CTabella1.LeftC = 10
        Me.CTabella1.Location = New System.Drawing.Point(10, 10)
        Me.CTabella1.Margin = New System.Windows.Forms.Padding(10)
        Me.CTabella1.Margini = New System.Windows.Forms.Padding(10)
        Me.CTabella1.MODATT = False
        Me.CTabella1.Name = "CTabella1"
        Me.CTabella1.NomeTabella = ""
        Me.CTabella1.Obbligatorio = False
        Me.CTabella1.PaginaTab = Nothing
        Me.CTabella1.SelezioneMultipla = False
        Me.CTabella1.Size = New System.Drawing.Size(322, 428)
        Me.CTabella1.TabellaDati = Nothing
        Me.CTabella1.TabellaDB = Nothing
        Me.CTabella1.TabIndex = 1
        Me.CTabella1.TopC = 10
        Me.CTabella1.VisibleC = True
        Me.CTabella1.Visualizzabile = True
        Me.CTabella1.VisualizzaBottoneGuida = False
        Me.CTabella1.VisualizzaBottoneTabella = True
        Me.CTabella1.VisualizzaBottoneVideo = False
        Me.CTabella1.VisualizzaBottoni = True
        Me.CTabella1.VisualizzaBottoniSettaggi = False
        Me.CTabella1.WidthC = 322
        '
        'buttonImages
        '
        Me.buttonImages.ImageStream = CType(resources.GetObject("buttonImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.buttonImages.TransparentColor = System.Drawing.Color.Transparent
        Me.buttonImages.Images.SetKeyName(0, "glyph-backg-normal.png")
        Me.buttonImages.Images.SetKeyName(1, "glyph-backg-hover.png")
        Me.buttonImages.Images.SetKeyName(2, "glyph-backg-pressed.png")
        '
        'Immagini
        '
        Me.Immagini.ImageStream = CType(resources.GetObject("Immagini.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.Immagini.Images.SetKeyName(0, "add24.png")
        Me.Immagini.Images.SetKeyName(1, "remove24.png")
        Me.Immagini.InsertGalleryImage("movedown_16x16.png", "images/arrows/movedown_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/arrows/movedown_16x16.png"), 2)
        Me.Immagini.Images.SetKeyName(2, "movedown_16x16.png")
        Me.Immagini.InsertGalleryImage("moveup_16x16.png", "images/arrows/moveup_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/arrows/moveup_16x16.png"), 3)
        Me.Immagini.Images.SetKeyName(3, "moveup_16x16.png")
        Me.Immagini.InsertGalleryImage("customizegrid_16x16.png", "grayscaleimages/grid/customizegrid_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("grayscaleimages/grid/customizegrid_16x16.png"), 4)
        Me.Immagini.Images.SetKeyName(4, "customizegrid_16x16.png")
        '
        'CEditorAlberi
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "CEditorAlberi"
        Me.Size = New System.Drawing.Size(685, 448)
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.Immagini, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents CTabella1 As CTabella
    Friend WithEvents CsAlbero1 As CSAlbero
    Private WithEvents buttonImages As ImageList
    Friend WithEvents Immagini As DevExpress.Utils.ImageCollection
End Class
