<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CBenvenuto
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.LabelTitolo = New DevExpress.XtraEditors.LabelControl()
        Me.LabelDescrizione = New DevExpress.XtraEditors.LabelControl()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Pulsante1 = New DevExpress.XtraEditors.SimpleButton()
        Me.Pulsante2 = New DevExpress.XtraEditors.SimpleButton()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1: the picture, the title, the description and the buttons
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.PictureBox1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTitolo, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelDescrizione, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel1, 0, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Padding = New System.Windows.Forms.Padding(20)
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 60.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(658, 467)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'PictureBox1: the welcome file
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabStop = False
        '
        'LabelTitolo, LabelDescrizione
        '
        Me.LabelTitolo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelTitolo.Font = New System.Drawing.Font("Calibri", 22.0!, System.Drawing.FontStyle.Bold)
        Me.LabelTitolo.Name = "LabelTitolo"
        Me.LabelTitolo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LabelDescrizione.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelDescrizione.Font = New System.Drawing.Font("Calibri", 13.0!)
        Me.LabelDescrizione.Name = "LabelDescrizione"
        Me.LabelDescrizione.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'FlowLayoutPanel1: the two buttons, centred in their row (anchored to the top only)
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.Pulsante1)
        Me.FlowLayoutPanel1.Controls.Add(Me.Pulsante2)
        Me.FlowLayoutPanel1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.Pulsante1.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.Pulsante1.Margin = New System.Windows.Forms.Padding(10)
        Me.Pulsante1.Name = "Pulsante1"
        Me.Pulsante1.Size = New System.Drawing.Size(200, 40)
        Me.Pulsante1.TabIndex = 0
        Me.Pulsante2.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.Pulsante2.Margin = New System.Windows.Forms.Padding(10)
        Me.Pulsante2.Name = "Pulsante2"
        Me.Pulsante2.Size = New System.Drawing.Size(200, 40)
        Me.Pulsante2.TabIndex = 1
        '
        'CBenvenuto
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "CBenvenuto"
        Me.Size = New System.Drawing.Size(658, 467)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents LabelTitolo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelDescrizione As DevExpress.XtraEditors.LabelControl
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Pulsante1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents Pulsante2 As DevExpress.XtraEditors.SimpleButton

End Class
