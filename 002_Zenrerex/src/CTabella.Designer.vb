<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CTabella
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.BarraBottoni = New System.Windows.Forms.ToolStrip()
        Me.BottoneAggiungi = New System.Windows.Forms.ToolStripButton()
        Me.BottoneElimina = New System.Windows.Forms.ToolStripButton()
        Me.BottoneSu = New System.Windows.Forms.ToolStripButton()
        Me.BottoneGiu = New System.Windows.Forms.ToolStripButton()
        Me.BottonePromemoria = New System.Windows.Forms.ToolStripButton()
        Me.BottoneGuida = New System.Windows.Forms.ToolStripButton()
        Me.EtichettaTabella = New System.Windows.Forms.ToolStripLabel()
        Me.Griglia = New DevExpress.XtraGrid.GridControl()
        Me.VistaGriglia = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.BarraBottoni.SuspendLayout()
        CType(Me.Griglia, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VistaGriglia, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BarraBottoni
        '
        Me.BarraBottoni.BackColor = System.Drawing.Color.White
        Me.BarraBottoni.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.BarraBottoni.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BottoneAggiungi, Me.BottoneElimina, Me.BottoneSu, Me.BottoneGiu, Me.BottonePromemoria, Me.BottoneGuida, Me.EtichettaTabella})
        Me.BarraBottoni.Location = New System.Drawing.Point(0, 0)
        Me.BarraBottoni.Name = "BarraBottoni"
        Me.BarraBottoni.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.BarraBottoni.Size = New System.Drawing.Size(400, 25)
        Me.BarraBottoni.TabIndex = 0
        '
        'BottoneAggiungi
        '
        Me.BottoneAggiungi.Name = "BottoneAggiungi"
        Me.BottoneAggiungi.Tag = "AGGIUNGI"
        Me.BottoneAggiungi.Text = "+"
        '
        'BottoneElimina
        '
        Me.BottoneElimina.Name = "BottoneElimina"
        Me.BottoneElimina.Tag = "ELIMINA"
        Me.BottoneElimina.Text = "-"
        '
        'BottoneSu
        '
        Me.BottoneSu.Name = "BottoneSu"
        Me.BottoneSu.Tag = "SU"
        Me.BottoneSu.Text = "▲"
        '
        'BottoneGiu
        '
        Me.BottoneGiu.Name = "BottoneGiu"
        Me.BottoneGiu.Tag = "GIU"
        Me.BottoneGiu.Text = "▼"
        '
        'BottonePromemoria
        '
        Me.BottonePromemoria.Available = False
        Me.BottonePromemoria.Name = "BottonePromemoria"
        Me.BottonePromemoria.Tag = "PROMEMORIA"
        Me.BottonePromemoria.Text = "!"
        '
        'BottoneGuida
        '
        Me.BottoneGuida.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.BottoneGuida.Available = False
        Me.BottoneGuida.Name = "BottoneGuida"
        Me.BottoneGuida.Tag = "GUIDA"
        Me.BottoneGuida.Text = "?"
        '
        'EtichettaTabella
        '
        Me.EtichettaTabella.Font = New System.Drawing.Font("Calibri", 10.0!, System.Drawing.FontStyle.Bold)
        Me.EtichettaTabella.Name = "EtichettaTabella"
        '
        'Griglia
        '
        Me.Griglia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Griglia.Location = New System.Drawing.Point(0, 25)
        Me.Griglia.MainView = Me.VistaGriglia
        Me.Griglia.Name = "Griglia"
        Me.Griglia.Size = New System.Drawing.Size(400, 275)
        Me.Griglia.TabIndex = 1
        Me.Griglia.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.VistaGriglia})
        '
        'VistaGriglia
        '
        Me.VistaGriglia.GridControl = Me.Griglia
        Me.VistaGriglia.Name = "VistaGriglia"
        Me.VistaGriglia.OptionsNavigation.AutoFocusNewRow = True
        Me.VistaGriglia.OptionsView.ShowGroupPanel = False
        '
        'CTabella
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Griglia)
        Me.Controls.Add(Me.BarraBottoni)
        Me.Name = "CTabella"
        Me.Size = New System.Drawing.Size(400, 300)
        Me.BarraBottoni.ResumeLayout(False)
        Me.BarraBottoni.PerformLayout()
        CType(Me.Griglia, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VistaGriglia, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BarraBottoni As ToolStrip
    Friend WithEvents BottoneAggiungi As ToolStripButton
    Friend WithEvents BottoneElimina As ToolStripButton
    Friend WithEvents BottoneSu As ToolStripButton
    Friend WithEvents BottoneGiu As ToolStripButton
    Friend WithEvents BottonePromemoria As ToolStripButton
    Friend WithEvents BottoneGuida As ToolStripButton
    Friend WithEvents EtichettaTabella As ToolStripLabel
    Friend WithEvents Griglia As DevExpress.XtraGrid.GridControl
    Friend WithEvents VistaGriglia As DevExpress.XtraGrid.Views.Grid.GridView
End Class
