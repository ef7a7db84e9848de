<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CSAlbero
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
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.BottoneAggiungi = New System.Windows.Forms.ToolStripButton()
        Me.BottoneRinomina = New System.Windows.Forms.ToolStripButton()
        Me.BottoneElimina = New System.Windows.Forms.ToolStripButton()
        Me.BottoneSu = New System.Windows.Forms.ToolStripButton()
        Me.BottoneGiu = New System.Windows.Forms.ToolStripButton()
        Me.Albero = New DevExpress.XtraTreeList.TreeList()
        Me.ColonnaNome = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.Albero, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BottoneAggiungi, Me.BottoneRinomina, Me.BottoneElimina, Me.BottoneSu, Me.BottoneGiu})
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.TabIndex = 0
        '
        'BottoneAggiungi
        '
        Me.BottoneAggiungi.Name = "BottoneAggiungi"
        Me.BottoneAggiungi.Text = "+"
        '
        'BottoneRinomina
        '
        Me.BottoneRinomina.Name = "BottoneRinomina"
        Me.BottoneRinomina.Text = "Rinomina"
        '
        'BottoneElimina
        '
        Me.BottoneElimina.Name = "BottoneElimina"
        Me.BottoneElimina.Text = "-"
        '
        'BottoneSu
        '
        Me.BottoneSu.Name = "BottoneSu"
        Me.BottoneSu.Text = "▲"
        '
        'BottoneGiu
        '
        Me.BottoneGiu.Name = "BottoneGiu"
        Me.BottoneGiu.Text = "▼"
        '
        'ColonnaNome
        '
        Me.ColonnaNome.FieldName = "nodename"
        Me.ColonnaNome.Name = "ColonnaNome"
        Me.ColonnaNome.VisibleIndex = 0
        '
        'Albero
        '
        Me.Albero.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {Me.ColonnaNome})
        Me.Albero.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Albero.Name = "Albero"
        Me.Albero.TabIndex = 1
        '
        'CSAlbero
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Albero)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Name = "CSAlbero"
        Me.Size = New System.Drawing.Size(343, 438)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.Albero, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents BottoneAggiungi As ToolStripButton
    Friend WithEvents BottoneRinomina As ToolStripButton
    Friend WithEvents BottoneElimina As ToolStripButton
    Friend WithEvents BottoneSu As ToolStripButton
    Friend WithEvents BottoneGiu As ToolStripButton
    Friend WithEvents Albero As DevExpress.XtraTreeList.TreeList
    Friend WithEvents ColonnaNome As DevExpress.XtraTreeList.Columns.TreeListColumn
End Class
