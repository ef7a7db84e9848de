''' <summary>
''' What an administrator sees in a database with tables but no module to show: the way to where
''' modules are made, the options (FMain.ApriOpzioni) on their modules' page, and to installing a
''' package that brings them (FMain's INSTALLAPACCHETTO verb), whose install rebuilds the menu.
''' </summary>
Friend Class CDBVuoto

    Public Sub New()
        InitializeComponent()
        Me.BackColor = NT.ColoreSfondo
        LabelTitolo.Text = NT.TR("NOFORMSET")
        PulsanteOpzioni.Text = NT.TR("OPENOPTION")
        PulsantePacchetto.Text = NT.TR("INSTALLPACK")
    End Sub

    Private Sub PulsanteOpzioni_Click(sender As Object, e As EventArgs) Handles PulsanteOpzioni.Click
        FM.ApriOpzioni()
        If Not IsNothing(FM.PaginaOpzioni) AndAlso NT.Sistema.OpzioniAdmin Then FM.PaginaOpzioni.XtraTabControl1.SelectedTabPage = FM.PaginaOpzioni.XtraTabPage11
    End Sub

    Private Sub PulsantePacchetto_Click(sender As Object, e As EventArgs) Handles PulsantePacchetto.Click
        FM.PremoBottonePOP(Me, New DevExpress.XtraBars.ItemClickEventArgs(New DevExpress.XtraBars.BarButtonItem With {.Tag = New Object() {"INSTALLAPACCHETTO"}}, Nothing))
    End Sub

End Class
