Imports System.Net
Imports System.Threading
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraLayout
Imports DevExpress.Utils
Imports Newtonsoft.Json

Partial Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    Public ElencoImmagini As New ImageCollection
    Public ElencoIcone As New ImageCollection
    Public WithEvents PM As PopupMenu
    Public BottoniMenuPop As New List(Of BarItem)

    ''' <summary>
    ''' Closes the flyout panel if it is open and clears the accordion selection, so no menu element
    ''' stays highlighted.
    ''' </summary>
    Public Sub DeselezionaVoce()
        If FlyoutPanel1.IsPopupOpen Then FlyoutPanel1.HidePopup()
        AccordionControl1.SelectedElement = Nothing
    End Sub
    ''' <summary>
    ''' Returns True only when DB.RecuperaFile finds a welcome file for the current system and that
    ''' system's VediBenvenuto flag is set. A Nothing result from RecuperaFile clears the local
    ''' flag, so the answer is False whatever VediBenvenuto says.
    ''' </summary>
    Function IsBenvenutoCompilato() As Boolean
        Dim ErrorediQuadra As Boolean = True
        If IsNothing(DB.RecuperaFile(NT.Sistema, "*welcome*", "welcome")) Then
            ErrorediQuadra = False
        End If
        If ErrorediQuadra And NT.Sistema.VediBenvenuto Then Return True
        Return False
    End Function
    ''' <summary>
    ''' ScattoOrologio replaces this client with a fresh one each time it sends the account token
    ''' request.
    ''' </summary>
    Private WithEvents w As New WebClient()
    ''' <summary>
    ''' Completion handler for the client-message request sent in ScattoOrologio. The body is read
    ''' as UTF-8 JSON into a dictionary, and its "message" entry is a JObject with type, message and
    ''' link. Type "popup" shows an alert with the star icon and Tag {"MESSAGGIO", 0, link}. Type
    ''' "webview" shows one with the message icon and 1 in place of 0. A failed download, whose
    ''' e.Result throws, or a missing key ends in the empty Catch, so no error is shown for it.
    ''' </summary>
    Private Sub RicevutoMessaggio(sender As Object, e As DownloadDataCompletedEventArgs)
        Try
            Dim risultato = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(System.Text.Encoding.UTF8.GetString(e.Result))
            If IsNothing(risultato("message")) Then Exit Sub
            Dim RispostaIxrirex As Newtonsoft.Json.Linq.JObject = risultato("message")
            If RispostaIxrirex("type").ToString = "popup" Then
                ' Button 0 of the alert control is hidden only while this alert is raised and is
                ' restored at once, so other alerts still show it.
                AL.Buttons(0).Visible = False
                AL.Show(MMain.FM, NT.TR("INFO"), RispostaIxrirex("message").ToString, "", My.Resources.star64, New Object() {"MESSAGGIO", 0, RispostaIxrirex("link").ToString})
                AL.Buttons(0).Visible = True
            End If
            If RispostaIxrirex("type").ToString = "webview" Then
                AL.Buttons(0).Visible = False
                AL.Show(MMain.FM, NT.TR("MESSAGE"), RispostaIxrirex("message").ToString, "", My.Resources.message64, New Object() {"MESSAGGIO", 1, RispostaIxrirex("link").ToString})
                AL.Buttons(0).Visible = True
            End If
        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Starts at 10 so the first tick already meets the threshold and checks the account. After the
    ''' reset to 0, it takes ten increments to reach 10 again, so the check repeats every 11th tick.
    ''' With the 60 s timer period, that is every 11 minutes.
    ''' </summary>
    Dim ContaOrologio As Integer = 10
    ''' <summary>
    ''' Starts at 0, so the first silent sync can happen on the 11th tick at the earliest.
    ''' </summary>
    Dim ContaSinc As Integer = 0
    ''' <summary>
    ''' When set, the next tick asks the server once for a client message and then clears the flag.
    ''' </summary>
    Public CercoMessaggio As Boolean = False
    ''' <summary>
    ''' Callback of the Threading.Timer Orologio, which FMain_Load starts 10 s after load and then
    ''' runs every 60 s. It runs on a pool thread, so it calls itself again on the UI thread through
    ''' Invoke and does the work only there. Each tick may fetch a client message, run a silent sync
    ''' and recheck the current account on the server, in that order.
    ''' </summary>
    Public Sub ScattoOrologio(ByVal state As Object)
        Try
            If MMain.FM.InvokeRequired Then
                Dim d As New CallBackScattaOrologio(AddressOf ScattoOrologio)
                MMain.FM.Invoke(d, New Object() {state})
            Else
                If CercoMessaggio Then
                    Dim we As New WebClient
                    AddHandler we.DownloadDataCompleted, AddressOf RicevutoMessaggio
                    ' Each message request gets its own WebClient, sending the anonymous id and
                    ' the system seed; the answer arrives in RicevutoMessaggio.
                    we.DownloadDataAsync(New Uri(NT.IndirizzoServer + "/_master/?action=client_message&ida=" + NT.IDAnonimo + "&seed=" + NT.Sistema.Seme))
                    CercoMessaggio = False
                End If
                'SIncroazzione SILENZIOSA programmata
                If ContaSinc >= 10 And NT.Sistema.Cloud And NT.Sistema.SincronizzaSuSalva Then
                    SincronizzaSilenzioso()
                    ContaSinc = 0
                Else
                    ' While Cloud or SincronizzaSuSalva is off, this branch keeps counting past
                    ' 10, so the first tick after both are on syncs at once.
                    ContaSinc += 1
                End If
                'Sincronizzazione account stile IMAP per vedere se ce ne stanno vari oppure ci sono eliminati
                If ContaOrologio >= 10 Then
                    ' The request is sent only for an account with a non-empty token; it sends
                    ' action user_login with that token.
                    If NT.AccountMCP(NT.AccountAttuale).TokenAccount <> "" Then
                        w = New WebClient
                        w.DownloadDataAsync(New Uri(NT.IndirizzoServer + "/_master/?action=user_login&token=" + NT.AccountMCP(NT.AccountAttuale).TokenAccount))
                    End If

                    ContaOrologio = 0
                Else
                    ContaOrologio += 1
                End If
            End If
        Catch ex As Exception
            ' Exceptions from the tick are stored under code E257 and shown to the user instead of
            ' being lost on the timer thread.
            Errore.CodiceErrore = "E257"
            Errore.MessaggioErrore = ex.Message
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the form in its loading state: the main layout is hidden and Panel1, with Label1 and
    ''' the picture, fills the form until FMain_Load swaps them. It also sets the dark colors and
    ''' the tooltips of the navigation buttons.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Timer2.Stop()
        Me.Icon = My.Resources.AppIcon
        ContenitoreTAB.ShowTabHeader = DefaultBoolean.False
        TableLayoutPanel1.Dock = DockStyle.Fill
        ' This column, column 1 of TableLayoutPanel5 and row 1 of TableLayoutPanel4 start at zero
        ' size, so those areas are hidden until something widens them.
        TableLayoutPanel2.ColumnStyles(2).Width = 0
        Label1.Text = NT.TRI("LOADPROGRAM")
        TableLayoutPanel1.Visible = False
        Panel1.Visible = True
        Panel1.Dock = DockStyle.Fill
        PictureBox1.Dock = DockStyle.Fill
        ' Opaque dark color (R30 G39 B48), shared by the two navigation panes and three layout
        ' panels; the menu pane and accordion use NT.ColoreSfondoMenu instead.
        TileNavPane3.Appearance.BackColor = Color.FromArgb(255, 30, 39, 48)
        TileNavPane4.Appearance.BackColor = Color.FromArgb(255, 30, 39, 48)
        TableLayoutPanel2.BackColor = Color.FromArgb(255, 30, 39, 48)
        TableLayoutPanel3.BackColor = Color.FromArgb(255, 30, 39, 48)
        TableLayoutPanel4.BackColor = Color.FromArgb(255, 30, 39, 48)
        TileNavPane1.Appearance.BackColor = NT.ColoreSfondoMenu
        AccordionControl1.Appearance.AccordionControl.BackColor = NT.ColoreSfondoMenu
        TableLayoutPanel5.ColumnStyles(1).Width = 0
        TableLayoutPanel4.RowStyles(1).Height = 0
        AccordionControlElement4.Text = NT.TR("COMPLETELIST")
        AccordionControlElement5.Text = NT.TR("ARCHIVES")
        CNotifiche1.Visualizzazione = CNotifiche.TipoVisualizzazione.Prossime
        NavButton2.Caption = NT.TR("READY")
        CreaSuperTip(NavButton12, NT.TR("OPTIONS"))
        CreaSuperTip(NavButton13, NT.TR("REPORTS"))
        ' Program name with only its first letter upper case, e.g. "ABC" gives the tooltip "My
        ' Abc".
        CreaSuperTip(NavButton14, "My " + UCase(Mid(NomeProgramma, 1, 1)) + LCase(Mid(NomeProgramma, 2)))
        CreaSuperTip(NavButton15, NT.TR("ADDCOMPONENTS"))
        CreaSuperTip(NavButton4, NT.TR("NOTIFY"))
        CreaSuperTip(NavButton10, NT.TR("HELP"))
        CreaSuperTip(NavButton3, NT.TR("SYNC"))
        CreaSuperTip(NavButton7, NT.TR("ADD"))
        CreaSuperTip(NavButton6, NT.TR("ACTIONS"))
        CreaSuperTip(NavButton9, NT.TR("TOOLS"))
        Messaggio.Messaggio = ""
    End Sub
    ''' <summary>
    ''' Startup sequence. Label1 shows each START text and is refreshed by hand, because the UI
    ''' thread stays busy until the end. Failing to load the base tables or the user categories
    ''' paints the error in red and stops, leaving the loading panel in place. Later failures (menu,
    ''' scripts) show the error and go on.
    ''' </summary>
    Private Sub FMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Label1.Refresh()
        Cursor = Cursors.WaitCursor
        NT.InformaAvvio()
        ' A cloud system without the so_forms table has not been filled yet. The user is asked to
        ' sync, and refusing stops the load. The sync is skipped if one is already running.
        If Not MMain.DB.EsisteTabella("so_forms", NT.Sistema) AndAlso NT.Sistema.Cloud Then
            If NT.CBOX(NT.TR(""), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.Si Then
                If Not NT.SINCRONIZZO AndAlso Not SincronizzaMAIN(Errore, Nothing, Nothing, False, False) Then
                    VisualizzaErroreIniziale(Errore.MessaggioErrore)
                End If
            Else
                Cursor = Cursors.Default
                Exit Sub
            End If
        End If
        Label1.Text = NT.TR("START1")
        Label1.Refresh()
        If Not MMain.DB.CaricaTabelleBase(NT.Sistema, Errore) Then
            VisualizzaErroreIniziale(Errore.MessaggioErrore)
            Cursor = Cursors.Default
            Exit Sub
        End If

        ' Keys are copied to a list before looping. Element 2 of each entry supplies the image,
        ' and the key passes through Val, so "07" is given as 7 and a non-numeric key as 0.
        Dim ls As New List(Of String)(DB.TipiIconeMenu.Keys)
        For Each sottotipo As String In ls
            ElencoIcone.AddImage(DB.TipiIconeMenu(sottotipo)(2), Val(sottotipo))
        Next
        ' Timer1 is stopped here with its interval set to 5 s.
        Timer1.Stop()
        Timer1.Interval = 5000
        If Not MMain.DB.CaricaCategorieUtenti(NT.Sistema, Errore) Then
            VisualizzaErroreIniziale(Errore.MessaggioErrore)
            Cursor = Cursors.Default
            Exit Sub
        End If
        AggiornaTitoloForm()
        ' The clock is started only after the base tables and user categories have loaded.
        Orologio = New Threading.Timer(AddressOf ScattoOrologio, Nothing, 10000, 60000)
        Label1.Text = NT.TR("START2")
        Label1.Refresh()
        ' A menu failure shows its message both in the loading panel and as a dialog, but the load
        ' continues.
        If Not GeneraMenu(True, Errore) Then
            Cursor = Cursors.Default
            VisualizzaErroreIniziale(Errore.MessaggioErrore)
            VisualizzaErrore(Errore.MessaggioErrore)
        End If
        'SCRIPT MdF cRONO caricamento apertura main - Python
        If NT.Sistema.IndiceScript.ContainsKey("**" + MMain.NomeProgramma + "-" + CStr(27)) Then
            ' Script hooks are found under "**" + program name + "-" + event number. Event 27 runs
            ' before event 26, and for each the Python script runs before every LUA script in its
            ' list. A failed script only shows its error. CambiaUtente and ApriDatabase run event
            ' 26 alone.
            If NT.Sistema.IndiceScript("**" + MMain.NomeProgramma + "-" + CStr(27)).Execute(MMain.FM, NT, MMain.DB, MMain.Errore) = False Then
                Cursor = Cursors.Default
                VisualizzaErroreIniziale(Errore.MessaggioErrore)
            End If
        End If
        'SCRIPT MdF cRONO caricamento apertura main - LUA
        If NT.Sistema.IndiceScriptLUA.ContainsKey("**" + MMain.NomeProgramma + "-" + CStr(27)) Then
            For Each SCR As CLUA.CScriptLUA In NT.Sistema.IndiceScriptLUA("**" + MMain.NomeProgramma + "-" + CStr(27))
                ' Each LUA script in the list runs even after an earlier one fails.
                If Not MMain.LUA.Esegui(SCR, Errore, True) Then
                    Cursor = Cursors.Default
                    VisualizzaErroreIniziale(Errore.MessaggioErrore)
                End If
            Next
        End If
        'SCRIPT MdF cRONO caricamento apertura main - Python
        If NT.Sistema.IndiceScript.ContainsKey("**" + MMain.NomeProgramma + "-" + CStr(26)) Then
            If NT.Sistema.IndiceScript("**" + MMain.NomeProgramma + "-" + CStr(26)).Execute(MMain.FM, NT, MMain.DB, MMain.Errore) = False Then
                Cursor = Cursors.Default
                VisualizzaErroreIniziale(Errore.MessaggioErrore)
            End If
        End If
        'SCRIPT MdF cRONO caricamento apertura main - LUA
        If NT.Sistema.IndiceScriptLUA.ContainsKey("**" + MMain.NomeProgramma + "-" + CStr(26)) Then
            For Each SCR As CLUA.CScriptLUA In NT.Sistema.IndiceScriptLUA("**" + MMain.NomeProgramma + "-" + CStr(26))
                If Not MMain.LUA.Esegui(SCR, Errore, True) Then
                    Cursor = Cursors.Default
                    VisualizzaErroreIniziale(Errore.MessaggioErrore)
                End If
            Next
        End If
        'Verifica Scadenza per utenti senza licenza
        If Not NT.VersionePro And Not NT.VersioneStandard And Not NT.SuperU Then
            Label1.Text = NT.TR("START3")
            Label1.Refresh()
            Dim LimitiFreeUsati As DataTable = DB.EstraiLimitiGratis(NT.Sistema, Errore)
            If Not IsNothing(LimitiFreeUsati) Then
                For Each ROW As DataRow In LimitiFreeUsati.Rows
                    If ROW.Item("CC") = 1 Or ROW.Item("CC") = 4 Then
                        AL.Buttons(0).Visible = False
                        AL.Show(MMain.FM, NT.TR("FREEVERSION"), NT.TR("WARNINGFREEVERSION"), "", My.Resources.diskette_warning64, New Object() {"UPGRADE"})
                        AL.Buttons(0).Visible = True
                        Exit For
                    End If
                Next
            End If
        End If
        Label1.Text = NT.TR("START4")
        Label1.Refresh()
        If PresenzaAggiornamentiEXE Then
            AL.Buttons(0).Visible = False
            AL.Show(MMain.FM, NT.TR("UPDATEPROGRAM"), NT.TRI("INFOUPDATE"), "", My.Resources.logotondo64, New Object() {"AGGIORNAMENTO"})
            ' The flag is cleared once shown, so the update alert appears once per run.
            PresenzaAggiornamentiEXE = False
            AL.Buttons(0).Visible = True
        End If
        Cursor = Cursors.Default
        ' The main layout replaces the loading panel only here, so every earlier Exit Sub leaves
        ' the loading panel and its message on screen.
        TableLayoutPanel1.Visible = True
        Panel1.Visible = False
        ' On the first start, the sales window opens on its second tab at a fixed height.
        ' Otherwise a pending package is offered for install. Its name is trimmed and stripped of
        ' double quotes, e.g. "\"a b.pkg\" " gives a b.pkg. The pending name is cleared whether
        ' the user installs it or not.
        If PrimaPartenza Then
            Dim fv As New FVendita
            ' The translated text carries literal \n markers, which are turned into line breaks
            ' for this one SuperSemi value.
            If SuperSEME = CPocketSell.SuperSemi.Zenrerex Then fv.Label24.Text = Replace(NT.TR("TRYFOREVER"), "\n", vbCrLf)
            fv.PictureBox7.Image = My.Resources.cloud_computing512
            fv.XtraTabControl1.SelectedTabPage = fv.XtraTabPage2
            fv.Height = 345
            fv.Text = ""
            fv.ShowDialog()
        Else
            If PacchettoDaAprire <> "" Then
                If NT.CBOX(NT.TR("INSTALPACK?"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.Si Then
                    If Not NT.InstallaFilePacchetto(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, Trim(Replace(MMain.PacchettoDaAprire, chr(34), "")), Errore) Then
                        MMain.FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Else
                        MMain.FM.VisualizzaConferma(NT.TR("PACKSUCCESFULINSTALL"))
                    End If
                End If
                PacchettoDaAprire = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the window title on the UI thread. For the version tag, later checks override earlier
    ''' ones: Pro beats Standard, and Cloud beats both. Then [SU] (SuperW on) or [SU.D-ONE] (SuperW
    ''' off) is appended for a super user. E.g. a Pro cloud system, super user without SuperW,
    ''' account A1: name + "   " + "  -  A1  -  [CLOUD][SU.D-ONE]" + the last-sync text.
    ''' </summary>
    Public Sub AggiornaTitoloForm()
        If MMain.FM.InvokeRequired Then
            Dim d As New CallBackTitoloForm(AddressOf AggiornaTitoloForm)
            MMain.FM.Invoke(d)
        Else
            Dim Ver As String = "[FREE]"
            If NT.VersioneStandard Then Ver = "[STANDARD]"
            If NT.VersionePro Then Ver = "[PRO]"
            If NT.Sistema.Cloud Then Ver = "[CLOUD]"
            If NT.SuperU And NT.SuperW Then Ver = Ver + "[SU]"
            If NT.SuperU And Not NT.SuperW Then Ver = Ver + "[SU.D-ONE]"
            Dim lastsync As String = ""
            If NT.Sistema.Cloud Then
                ' TID 0 means the cloud system has never synced; any other TID is turned into a
                ' time by NumToTid and shown in local time.
                If NT.Sistema.TID = 0 Then
                    lastsync = " - " + NT.TR("NEVERSYNC")
                Else
                    lastsync = " - " + NT.TR("LASTSYNC") + NT.NumToTid(NT.Sistema.TID).ToLocalTime
                End If
            End If
            If NT.AccountMCP(NT.AccountAttuale).NomeAccount <> "" Then
                Ver = "  -  " + NT.AccountMCP(NT.AccountAttuale).NomeAccount + "  -  " + Ver
            End If
            Text = NomeProgramma + "   " + Ver + lastsync
            Dim MinutiRimanenti As String = NT.TR("TIMEASSIST") + ": " + NT.AccountMCP(NT.AccountAttuale).MinutiAssistenza.ToString + " " + NT.TR("MINUASS")
            ' Status bar text: system name, seed, user and the account's remaining support
            ' minutes.
            NavButton11.Caption = NT.Sistema.NomeSistema + "  -  " + NT.TR("SEED") + ": " + NT.Sistema.Seme + "    " + NT.TR("USER") + ": " + NT.Sistema.NomeUtente + "  " + MinutiRimanenti
        End If
    End Sub
    ''' <summary>
    ''' Shows a startup error in the loading panel by painting it and Label1 red; it only makes
    ''' sense while that panel is visible.
    ''' </summary>
    Private Sub VisualizzaErroreIniziale(ByVal messaggio As String)
        Panel1.BackColor = Color.IndianRed
        Label1.BackColor = Color.IndianRed
        Label1.Text = messaggio
    End Sub
    ''' <summary>
    ''' PremoBottonePOP searches this list by GGUIDModulo to add a detail.
    ''' </summary>
    Public Moduli As New List(Of CDati.CModulo)
    Public VociMenu As New List(Of CVoceMenu)
End Class
