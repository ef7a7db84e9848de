''' <summary>
''' The limit-reached dialog. Tipo tells which limit: Gratis (the free version's records are used up,
''' so the record was not saved), QuasiGratis (few are left), Cloud (the cloud's space, CodiceErrore
''' being the sync's code 413, 414 or 420) or Utenti (the cloud's users). Its button opens the
''' purchase window, for the cloud alone when the limit is the cloud's; nothing is unlocked here.
''' </summary>
Friend Class FSpaziofinito

    Public Enum TipoFinito
        Cloud = 0
        Gratis = 1
        QuasiGratis = 2
        Utenti = 3
    End Enum

    Public Tipo As TipoFinito = TipoFinito.Gratis
    Public CodiceErrore As String = ""

    Private Sub FSpaziofinito_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = NomeProgramma
        SimpleButton2.Text = NT.TR("CLOSE")
        Select Case Tipo
            Case TipoFinito.Gratis, TipoFinito.QuasiGratis
                PictureBox1.Image = My.Resources.diskette_warning64
                LabelControl1.Text = NT.TR("FREEVERSION")
                LabelControl2.Text = NT.TR(If(Tipo = TipoFinito.Gratis, "ENDLIMITFREE", "WARNINGFREEVERSION"))
                SimpleButton1.Text = NT.TR("EXECUTEUPGRADEVERS")
            Case TipoFinito.Cloud
                PictureBox1.Image = My.Resources.cloud_computing512
                LabelControl1.Text = NT.TR("CLOUD")
                LabelControl2.Text = NT.TR("INCREASESPACECLOUD") & If(CodiceErrore <> "", " (" & CodiceErrore & ")", "")
                SimpleButton1.Text = NT.TR("INCREASESPACECLOUD")
            Case TipoFinito.Utenti
                PictureBox1.Image = My.Resources.cloud_computing512
                LabelControl1.Text = NT.TR("CLOUD")
                LabelControl2.Text = NT.TR("INCREASEUSERCLOUD")
                SimpleButton1.Text = NT.TR("INCREASEUSERCLOUD")
        End Select
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Close()
        If Tipo = TipoFinito.Cloud Or Tipo = TipoFinito.Utenti Then
            FM.UpgradeCloud()
        Else
            FM.UpgradeVersione()
        End If
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Close()
    End Sub

End Class
