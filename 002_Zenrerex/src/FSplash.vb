''' <summary>
''' The login. It lists the accounts of MCP.mdb and the databases of the chosen one, and opens the
''' chosen database for a user as FMain.ApriDatabase does: on success NT.Sistema and NT.AccountAttuale
''' are set, Accesso is True and the window closes. Its left side shows the intro screens
''' (SchermateIniziali, with their colours) and the program's links. After a first installation it
''' logs in by itself with the administrator that FStart created.
''' </summary>
Friend Class FSplash

    Public Accesso As Boolean = False
    Private Schermata As Integer = 0

    Private Sub FSplash_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = NomeProgramma
        LabelControl1.Text = UCase(Mid(NomeProgramma, 1, 1)) & LCase(Mid(NomeProgramma, 2))
        LabelControl2.Text = NT.TR("ACCOUNT")
        LabelControl3.Text = NT.TR("DATABASE")
        LabelControl4.Text = NT.TR("USERNAME")
        LabelControl5.Text = NT.TR("PASSWORD")
        SimpleButton1.Text = NT.TR("OK")
        MostraSchermata()
        If SchermateIniziali > 1 Then Timer1.Start()
        AggiungiLink(DescrizioneLinkSito, LinkSito, My.Resources.Resources.razzo32)
        AggiungiLink(NT.TR("MANUAL"), LinkManuale, My.Resources.Resources.book32)
        AggiungiLink(NT.TR("ASKFORASSISTANCE"), LinkSupportoOnLine, My.Resources.Resources.help32b)
        AggiungiLink(NT.TR("LICENSE"), LinkLicenza, My.Resources.Resources.diskette32)
        AggiungiLink(NT.TR("FORGOTPASSWORD"), LinkResetPW, My.Resources.Resources.anonymous_1_32)
        For Each NomeAccount As String In NT.AccountMCP.Keys
            ComboBoxEdit1.Properties.Items.Add(NomeAccount)
        Next
        If NT.AccountMCP.ContainsKey(NT.AccountDefault) Then
            ComboBoxEdit1.EditValue = NT.AccountDefault
        ElseIf NT.AccountMCP.Count > 0 Then
            ComboBoxEdit1.EditValue = NT.AccountMCP.Keys.First
        End If
    End Sub

    Private Sub FSplash_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If TipoNuovo = FStart.TipoStoria.NuovaInstallazione AndAlso NuovoUsername <> "" Then
            TextEdit1.Text = NuovoUsername
            TextEdit2.Text = NuovaPassword
            TipoNuovo = -1
            NuovoUsername = ""
            NuovaPassword = ""
            Accedi()
        End If
    End Sub

    ''' <summary>The next of the intro screens, in its colours.</summary>
    Private Sub MostraSchermata()
        Dim Sfondi() As Color = {SchermataInizialebk1, SchermataInizialebk2, SchermataInizialebk3}
        Dim Testi() As Color = {SchermataInizialefc1, SchermataInizialefc2, SchermataInizialefc3}
        PanelControl1.BackColor = Sfondi(Schermata)
        LabelControl1.ForeColor = Testi(Schermata)
        Schermata = (Schermata + 1) Mod Math.Max(1, Math.Min(SchermateIniziali, Sfondi.Length))
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        MostraSchermata()
    End Sub

    ''' <summary>A link of the settings, as text or, with TipoIconeLinkSplash, as an icon; none when it is empty.</summary>
    Private Sub AggiungiLink(ByVal Testo As String, ByVal Link As String, ByVal Icona As Image)
        If Link = "" Then Exit Sub
        Dim Voce As New Label With {.AutoSize = True, .Cursor = Cursors.Hand, .ForeColor = ColoreTestoSplash, .BackColor = Color.Transparent, .Font = New Font("Calibri", 10, FontStyle.Underline)}
        If TipoIconeLinkSplash = 0 Then
            Voce.Text = Testo
        Else
            Voce.Image = Icona
            Voce.AutoSize = False
            Voce.Size = Icona.Size
        End If
        AddHandler Voce.Click, Sub() Process.Start(Link)
        FlowLayoutPanel1.Controls.Add(Voce)
    End Sub

    Private Sub ComboBoxEdit1_EditValueChanged(sender As Object, e As EventArgs) Handles ComboBoxEdit1.EditValueChanged
        ComboBoxEdit2.Properties.Items.Clear()
        ComboBoxEdit2.EditValue = Nothing
        If Not NT.AccountMCP.ContainsKey(CStr(ComboBoxEdit1.EditValue)) Then Exit Sub
        Dim Iniziale As CSistema = Nothing
        For Each s As CSistema In NT.AccountMCP(ComboBoxEdit1.EditValue).Sistemi
            If s.Eliminato Then Continue For
            ComboBoxEdit2.Properties.Items.Add(s.Etichetta)
            If IsNothing(Iniziale) Or s.NomeSistema = NT.DBDefault Then Iniziale = s
        Next
        If Not IsNothing(Iniziale) Then ComboBoxEdit2.EditValue = Iniziale.Etichetta
    End Sub

    Private Sub ComboBoxEdit2_EditValueChanged(sender As Object, e As EventArgs) Handles ComboBoxEdit2.EditValueChanged
        Dim Sistema As CSistema = SistemaScelto()
        If Not IsNothing(Sistema) Then TextEdit1.Text = Sistema.UtenteDefault
    End Sub

    Private Function SistemaScelto() As CSistema
        If Not NT.AccountMCP.ContainsKey(CStr(ComboBoxEdit1.EditValue)) Then Return Nothing
        For Each s As CSistema In NT.AccountMCP(ComboBoxEdit1.EditValue).Sistemi
            If Not s.Eliminato AndAlso s.Etichetta = CStr(ComboBoxEdit2.EditValue) Then Return s
        Next
        Return Nothing
    End Function

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Accedi()
    End Sub

    ''' <summary>
    ''' Opens the chosen database for the user typed. A refusal is shown under the fields and the
    ''' window stays open.
    ''' </summary>
    Public Function Accedi() As Boolean
        LabelControl6.Text = ""
        Errore.Reset()
        Dim NomeAccount As String = CStr(ComboBoxEdit1.EditValue)
        Dim Sistema As CSistema = SistemaScelto()
        Dim Utente As String = Trim(TextEdit1.Text)
        Dim Password As String = TextEdit2.Text
        If IsNothing(Sistema) Then
            LabelControl6.Text = NT.TR("NOFINDDB")
            Return False
        End If
        Cursor = Cursors.WaitCursor
        Try
            If Sistema.Cloud And Sistema.TID = 0 AndAlso Not ScaricaCloud(NomeAccount, Sistema) Then Return Rifiuta()
            ' The password is checked as FMain.ControllaUserPassword checks it; the super passwords
            ' open the database as its first active user, with every option.
            If Not Sistema.ControllaUtente(Utente, Password, Errore) Then Return Rifiuta()
            Dim SuperUtente As Boolean = (Password = SuperPassword Or Password = WhiteLabelPassword)
            If Not DB.CreaDataBaseBase(Sistema, Utente, Password, True, Errore, False) Then LabelControl6.Text = Errore.MessaggioErrore
            If Not Sistema.ApriSistema(Utente, Password, Errore, SuperUtente) Then Return Rifiuta()
            NT.SuperU = SuperUtente
            NT.SuperW = SuperUtente AndAlso Password <> SuperPassword
            NT.Sistema = Sistema
            NT.Sistema.VersioneStandard = False
            NT.Sistema.VersionePRO = False
            NT.ControllaChiavi(NT.Sistema)
            NT.AccountAttuale = NomeAccount
            ' The next login proposes this account, database and user.
            NT.AccountDefault = NomeAccount
            NT.DBDefault = Sistema.NomeSistema
            Sistema.UtenteDefault = Sistema.NomeUtente
        Catch ex As Exception
            Errore.CodiceErrore = "E471"
            Errore.MessaggioErrore = ex.Message
            Return Rifiuta()
        Finally
            Cursor = Cursors.Default
        End Try
        Accesso = True
        Close()
        Return True
    End Function

    Private Function Rifiuta() As Boolean
        LabelControl6.Text = Errore.MessaggioErrore
        Return False
    End Function

    ''' <summary>
    ''' A cloud database never synchronised is first downloaded, as FMain.ApriDatabase does.
    ''' </summary>
    Private Function ScaricaCloud(ByVal NomeAccount As String, ByVal Sistema As CSistema) As Boolean
        If Sistema.StringaDataBase = "" Then
            If NT.CBOX(NT.TR("DBSYNC"), FMessaggio.TipoPulsanti.OKAnnulla, FMessaggio.TipoIcona.Info) = FMessaggio.TipoMessaggio.Annulla Then Return False
            If Not DB.CreaDataBaseBase(Sistema, "", "", False, Errore, False) Then Return False
        End If
        If IsNothing(Sistema.CN) Then Sistema.CN = New System.Data.OleDb.OleDbConnection With {.ConnectionString = Replace(Sistema.StringaDataBase, "**VOLUME**", NT.VolumeProgramma)}
        If Sistema.CN.State = ConnectionState.Closed Then Sistema.CN.Open()
        Dim Sincro As New CSincro
        DB.DASINCRONIZZARE = True
        If Not Sincro.Sincronizza(NT.AccountMCP(NomeAccount), Sistema, Errore, -1, Nothing, Nothing, False) Then Return False
        If Not DB.CreaDataBaseBase(Sistema, "", "", True, Errore, True) Then Return False
        Sistema.LeggiSettaggiSO(Errore)
        Sincro.ScaricaWelcome(NT.AccountMCP(NomeAccount), Sistema)
        Return Sistema.SalvaSettaggi(Errore) AndAlso Sistema.SalvaSettaggiSO(Errore) AndAlso NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore)
    End Function

End Class
