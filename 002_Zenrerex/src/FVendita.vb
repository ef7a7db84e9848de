''' <summary>
''' The purchase window. XtraTabPage1 holds the offers: Standard and Pro for a local database (those
''' not held yet) and the cloud's sizes; with SoloCloud the cloud alone. Each offer opens its order in
''' the browser through FMain.GeneraOrdine; no payment happens here and the licence flags stay as
''' they are. XtraTabPage2 is the first start's welcome (PictureBox7, Label24), whose button leads to
''' the offers. Sistema is the database the order is for, the open one when none is given.
''' </summary>
Friend Class FVendita

    Public SoloCloud As Boolean = False
    Public Sistema As CSistema = Nothing
    Private ReadOnly AltezzaOfferte As Integer

    Public Sub New()
        InitializeComponent()
        AltezzaOfferte = Height
        ' Set here, before the callers, which may replace the title.
        Text = NT.TR("EXECUTEUPGRADEVERS")
        LabelControl1.Text = NT.TR("EXECUTEUPGRADEVERS")
        SimpleButton1.Text = NT.TR("UPGRADETOSTANDARD")
        SimpleButton2.Text = NT.TR("UPGRADETOPRO")
        SimpleButton6.Text = NT.TR("CLOSE")
        SimpleButton7.Text = NT.TR("EXECUTEUPGRADEVERS")
        SimpleButton8.Text = NT.TR("CLOSE")
        SimpleButton1.Tag = FMain.TipoOrdine.Standard
        SimpleButton2.Tag = FMain.TipoOrdine.Professional
        SimpleButton3.Tag = FMain.TipoOrdine.CloudS
        SimpleButton4.Tag = FMain.TipoOrdine.CloudM
        SimpleButton5.Tag = FMain.TipoOrdine.CloudL
    End Sub

    Private Sub FVendita_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If IsNothing(Sistema) Then Sistema = NT.Sistema
        Dim Versione As String = NT.TR("FREEVERSION")
        If NT.VersioneStandard Then Versione = "STANDARD"
        If NT.VersionePro Then Versione = "PRO"
        If Sistema.Cloud Then Versione = "CLOUD"
        LabelControl2.Text = Versione
        LabelControl3.Text = NT.TR(If(Sistema.Cloud, "INCREASESPACECLOUD", "UPGRADETOCLOUD"))
        SimpleButton1.Visible = Not SoloCloud And Not Sistema.Cloud And Not NT.VersioneStandard
        SimpleButton2.Visible = Not SoloCloud And Not Sistema.Cloud And Not NT.VersionePro
        If SoloCloud Then LabelControl1.Text = NT.TR("UPGRADETOCLOUD")
    End Sub

    Private Sub Ordina(sender As Object, e As EventArgs) Handles SimpleButton1.Click, SimpleButton2.Click, SimpleButton3.Click, SimpleButton4.Click, SimpleButton5.Click
        Try
            FM.GeneraOrdine(Sistema, CType(sender, Control).Tag)
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    Private Sub SimpleButton7_Click(sender As Object, e As EventArgs) Handles SimpleButton7.Click
        XtraTabControl1.SelectedTabPage = XtraTabPage1
        Height = AltezzaOfferte
    End Sub

    Private Sub Chiudi(sender As Object, e As EventArgs) Handles SimpleButton6.Click, SimpleButton8.Click
        Close()
    End Sub

End Class
