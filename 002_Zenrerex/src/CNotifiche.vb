Imports DevExpress.XtraBars.Alerter

''' <summary>
''' The reminders of the system (so_notifications, read through DB.CreaCNotifica): FMain's right-hand
''' column, or with Dettaglio set the reminders of that record only (IDettaglio.ControlloPromemoria).
''' Prossime lists the reminders not yet done, Tutte the done ones too, greyed; a reminder whose time
''' (DataPromemoria) has come is in bold. Each user sees the reminders whose uta names him, or has
''' none; an administrator sees all. A reminder is opened on its record, done (a repeating one moves
''' to its next time until DataFinoA) or postponed (DB.TipiPosponi), and saved with DB.SalvaNotifica.
''' FMain's panel looks every 30 seconds: when a reminder's time comes, an alert shows it (no alert
''' for the type Nessuna) and ApriScheda opens its record.
''' </summary>
Friend Class CNotifiche

    Public Enum TipoVisualizzazione
        Prossime = 0
        Tutte = 1
    End Enum

    Private _Visualizzazione As TipoVisualizzazione = TipoVisualizzazione.Prossime
    Public Property Visualizzazione As TipoVisualizzazione
        Get
            Return _Visualizzazione
        End Get
        Set(value As TipoVisualizzazione)
            _Visualizzazione = value
            BottoneProssime.Checked = value = TipoVisualizzazione.Prossime
            BottoneTutte.Checked = value = TipoVisualizzazione.Tutte
        End Set
    End Property

    ''' <summary>The record whose reminders are shown (none while it is not saved); Nothing for every reminder of the system.</summary>
    Public Property Dettaglio As IDettaglio

    ''' <summary>The reminders shown, in the order of their time.</summary>
    Public ReadOnly Property Notifiche As New List(Of CDati.CNotifica)

    ''' <summary>The reminders already announced in this session.</summary>
    Private ReadOnly Avvisate As New HashSet(Of String)
    Private FontScaduta As Font

    ''' <summary>FMain's own panel, the one that announces the reminders.</summary>
    Private Function PannelloPrincipale() As Boolean
        Return Not IsNothing(FM) AndAlso FM.CNotifiche1 Is Me
    End Function

    Public Sub New()
        InitializeComponent()
        EtichettaTitolo.Text = NT.TR("NOTIFY")
        BottoneProssime.ToolTipText = NT.TR("ACTIVEREMINDER")
        BottoneTutte.ToolTipText = NT.TR("COMPLETELIST")
        VoceApri.Text = NT.TR("OPEN")
        VoceFatto.Text = NT.TR("REMINDERDONE")
        VocePosponi.Text = NT.TR("POSTPONE")
    End Sub

    ''' <summary>The reminder's time has come and it is not done.</summary>
    Public Function InScadenza(Notifica As CDati.CNotifica) As Boolean
        Return Not Notifica.Letto AndAlso Notifica.DataPromemoria <= Now
    End Function

    Private Function DaVedere(Notifica As CDati.CNotifica) As Boolean
        If _Visualizzazione = TipoVisualizzazione.Prossime AndAlso Notifica.Letto Then Return False
        If Not IsNothing(Dettaglio) AndAlso (Dettaglio.GGUID = "" OrElse LCase(Notifica.TabellaPadre) <> LCase(Dettaglio.NomeTabella) OrElse Notifica.GGUIDPadre <> Dettaglio.GGUID) Then Return False
        Return Notifica.Uta = "" OrElse NT.Sistema.Amministratore OrElse ("|" & Notifica.Uta & "|").Contains("|" & CStr(NT.Sistema.IDUtente) & "|")
    End Function

    ''' <summary>Reads the reminders again and lists them; FMain's panel then announces those whose time has come.</summary>
    Public Function Aggiorna(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        If IsNothing(NT.Sistema) Then Return True
        Try
            Dim Righe As DataTable = NT.Sistema.Tabella("SELECT * FROM so_notifications WHERE eli=0 ORDER BY [dateb]")
            If NT.Sistema.ErroreTabella <> "" Then
                errore.CodiceErrore = "E272"
                errore.MessaggioErrore = NT.Sistema.ErroreTabella
                Return False
            End If
            Notifiche.Clear()
            For Each Riga As DataRow In Righe.Rows
                Dim Notifica As CDati.CNotifica = DB.CreaCNotifica(Riga, errore)
                If IsNothing(Notifica) Then Return False
                If DaVedere(Notifica) Then Notifiche.Add(Notifica)
            Next
            ListaNotifiche.BeginUpdate()
            ListaNotifiche.Items.Clear()
            For Each Notifica As CDati.CNotifica In Notifiche
                Dim Voce As New ListViewItem(Notifica.Titolo) With {.Tag = Notifica, .ToolTipText = Notifica.Descrizione}
                Voce.SubItems.Add(Notifica.DataPromemoria.ToString("g"))
                If Notifica.Letto Then
                    Voce.ForeColor = Color.Gray
                ElseIf InScadenza(Notifica) Then
                    If IsNothing(FontScaduta) Then FontScaduta = New Font(ListaNotifiche.Font, FontStyle.Bold)
                    Voce.Font = FontScaduta
                End If
                ListaNotifiche.Items.Add(Voce)
            Next
            ListaNotifiche.EndUpdate()
            If PannelloPrincipale() Then Avvisa()
        Catch ex As Exception
            errore.CodiceErrore = "E273"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Sub Avvisa()
        For Each Notifica As CDati.CNotifica In Notifiche.ToList
            If Not InScadenza(Notifica) OrElse Avvisate.Contains(Notifica.GGUID) Then Continue For
            Avvisate.Add(Notifica.GGUID)
            If Notifica.Tipo <> CDati.CNotifica.TipiNotifica.Nessuna Then Avvisi.Show(FM, NT.TR("REMINDER"), Notifica.Titolo & vbCrLf & Notifica.Descrizione, "", My.Resources.Resources.bell32, Notifica)
            If Notifica.Tipo = CDati.CNotifica.TipiNotifica.ApriScheda Then
                Dim ErroreScheda As New CPocketSell.CErrore
                ApriScheda(Notifica, ErroreScheda)
                If ErroreScheda.CodiceErrore <> "E000" AndAlso Not IsNothing(FM) Then FM.VisualizzaErrore(ErroreScheda.MessaggioErrore)
            End If
        Next
    End Sub

    ''' <summary>Opens the card of the record the reminder belongs to (FMain.AggiungiDettaglio); Nothing when none opens.</summary>
    Public Function ApriScheda(Notifica As CDati.CNotifica, ByRef errore As CPocketSell.CErrore) As IDettaglio
        errore.Reset()
        If IsNothing(FM) OrElse Notifica.TabellaPadre = "" OrElse Notifica.GGUIDPadre = "" Then Return Nothing
        Return FM.AggiungiDettaglio(Me, Notifica.GGUIDPadre, New CDati.CModulo With {.NomeTabella = Notifica.TabellaPadre}, FM.ContenitoreTAB.SelectedTabPage, Nothing, errore)
    End Function

    ''' <summary>
    ''' Marks the reminder done. One that repeats (Ripetizione, in the order of DB.TipiRipetizioni)
    ''' moves instead to its first time after now, and is done when that passes DataFinoA.
    ''' </summary>
    Public Function Completa(Notifica As CDati.CNotifica, ByRef errore As CPocketSell.CErrore) As Boolean
        If Notifica.Ripetizione > 0 Then
            Dim DataNotifica As Date = Notifica.DataNotifica, DataPromemoria As Date = Notifica.DataPromemoria
            Do
                DataNotifica = Ripeti(DataNotifica, Notifica.Ripetizione)
                DataPromemoria = Ripeti(DataPromemoria, Notifica.Ripetizione)
            Loop While DataPromemoria <= Now
            If Notifica.DataFinoA.Year = 1 OrElse DataNotifica <= Notifica.DataFinoA Then
                Notifica.DataNotifica = DataNotifica
                Notifica.DataPromemoria = DataPromemoria
            Else
                Notifica.Letto = True
            End If
        Else
            Notifica.Letto = True
        End If
        Return Salva(Notifica, errore)
    End Function

    Private Function Ripeti(Data As Date, Ripetizione As Integer) As Date
        Select Case Ripetizione
            Case 1 : Return Data.AddDays(1)
            Case 2 : Return Data.AddDays(7)
            Case 3 : Return Data.AddMonths(1)
            Case Else : Return Data.AddYears(Ripetizione - 3)
        End Select
    End Function

    ''' <summary>
    ''' Moves the reminder to later: Indice is the place in DB.TipiPosponi (5, 10, 30 minutes, 1, 2,
    ''' 12 hours, 1, 2 days, 1 week), the same spans as the reminder types after Nessuno.
    ''' </summary>
    Public Function Posponi(Notifica As CDati.CNotifica, Indice As Integer, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Adesso As Date = Now
        Notifica.DataPromemoria = Adesso.Add(Adesso - NT.CalcolaTempoPromemoria(Adesso, CType(Indice + 1, CDati.CNotifica.TipiPromemoria)))
        Notifica.Letto = False
        Return Salva(Notifica, errore)
    End Function

    ''' <summary>Saves the reminder and lists again this panel and FMain's.</summary>
    Private Function Salva(Notifica As CDati.CNotifica, ByRef errore As CPocketSell.CErrore) As Boolean
        If Not DB.SalvaNotifica(NT.Sistema, Notifica, errore) Then Return False
        Avvisate.Remove(Notifica.GGUID)
        If Not Aggiorna(errore) Then Return False
        If Not IsNothing(FM) AndAlso Not PannelloPrincipale() Then Return FM.CNotifiche1.Aggiorna(errore)
        Return True
    End Function

    Private Function NotificaScelta() As CDati.CNotifica
        If ListaNotifiche.SelectedItems.Count = 0 Then Return Nothing
        Return ListaNotifiche.SelectedItems(0).Tag
    End Function

    Private Sub MostraErrore(errore As CPocketSell.CErrore)
        If errore.CodiceErrore <> "E000" AndAlso Not IsNothing(FM) Then FM.VisualizzaErrore(errore.MessaggioErrore)
    End Sub

    Private Sub ListaNotifiche_DoubleClick(sender As Object, e As EventArgs) Handles ListaNotifiche.DoubleClick, VoceApri.Click
        If IsNothing(NotificaScelta) Then Exit Sub
        ApriScheda(NotificaScelta, Errore)
        MostraErrore(Errore)
    End Sub

    Private Sub VoceFatto_Click(sender As Object, e As EventArgs) Handles VoceFatto.Click
        If IsNothing(NotificaScelta) Then Exit Sub
        Completa(NotificaScelta, Errore)
        MostraErrore(Errore)
    End Sub

    Private Sub VocePosponi_Click(sender As Object, e As EventArgs)
        Posponi(CType(VocePosponi.Tag, CDati.CNotifica), CType(sender, ToolStripItem).Tag, Errore)
        MostraErrore(Errore)
    End Sub

    ''' <summary>The menu acts on the reminder under it; the postpone choices are DB.TipiPosponi.</summary>
    Private Sub MenuNotifica_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MenuNotifica.Opening
        e.Cancel = IsNothing(NotificaScelta)
        If e.Cancel Then Exit Sub
        VocePosponi.Tag = NotificaScelta
        VocePosponi.DropDownItems.Clear()
        For Indice As Integer = 0 To DB.TipiPosponi.Count - 1
            VocePosponi.DropDownItems.Add(New ToolStripMenuItem(DB.TipiPosponi(Indice), Nothing, AddressOf VocePosponi_Click) With {.Tag = Indice})
        Next
    End Sub

    Private Sub Avvisi_AlertClick(sender As Object, e As AlertClickEventArgs) Handles Avvisi.AlertClick
        ApriScheda(e.Info.Tag, Errore)
        MostraErrore(Errore)
    End Sub

    Private Sub BottoneVista_Click(sender As Object, e As EventArgs) Handles BottoneProssime.Click, BottoneTutte.Click
        Visualizzazione = If(sender Is BottoneTutte, TipoVisualizzazione.Tutte, TipoVisualizzazione.Prossime)
        If Not Aggiorna(Errore) Then MostraErrore(Errore)
    End Sub

    ''' <summary>Only FMain's panel, once a database is open, looks for reminders whose time has come.</summary>
    Private Sub Orologio_Tick(sender As Object, e As EventArgs) Handles Orologio.Tick
        If Not IsNothing(FM) AndAlso Not PannelloPrincipale() Then
            Orologio.Stop()
        ElseIf PannelloPrincipale() AndAlso Not IsNothing(NT.Sistema) AndAlso Not IsNothing(NT.Sistema.CN) AndAlso NT.Sistema.CN.State = ConnectionState.Open AndAlso Not IsNothing(DB) Then
            Dim ErroreOrologio As New CPocketSell.CErrore
            If Not Aggiorna(ErroreOrologio) Then MostraErrore(ErroreOrologio)
        End If
    End Sub

End Class
