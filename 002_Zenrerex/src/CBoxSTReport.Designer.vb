<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CBoxSTReport
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Griglia = New DevExpress.XtraGrid.GridControl()
        Me.VistaGriglia = New DevExpress.XtraGrid.Views.Grid.GridView()
        CType(Me.Griglia, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VistaGriglia, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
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
        Me.VistaGriglia.OptionsView.ShowGroupPanel = False
        '
        'CBoxSTReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Griglia)
        Me.Name = "CBoxSTReport"
        Me.Size = New System.Drawing.Size(500, 300)
        CType(Me.Griglia, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VistaGriglia, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Griglia As DevExpress.XtraGrid.GridControl
    Friend WithEvents VistaGriglia As DevExpress.XtraGrid.Views.Grid.GridView

End Class
