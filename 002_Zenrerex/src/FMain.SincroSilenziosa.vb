' Drives the main form's cloud button. When the system is not cloud, a click opens FVendita in
' cloud-only mode. Otherwise it builds a popup of sync and cloud-management commands.
' SincronizzaSilenzioso starts EseguiSincroSilensioso on a background thread, which runs the
' pre-sync scripts, synchronizes the current account, refreshes open tab pages whose tables
' changed, then runs the post-sync scripts. While it runs, GiraIcona is True and a 50 ms timer
' calls AnimazioneIconaSinc, which cycles the button glyph on the UI thread until GiraIcona turns
' False. Script failures reach the UI through MostraErroreScript, which reads the shared Errore
' object.
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation

Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' For a non-cloud system this opens FVendita with SoloCloud set and returns without building
    ''' any menu; otherwise it shows the cloud popup under the clicked button.
    ''' </summary>
    Private Sub NavButton3_ElementClick(sender As Object, e As NavElementEventArgs) Handles NavButton3.ElementClick
        If Not NT.Sistema.Cloud Then
            'POCKET   Forza aumento cloud inizio
            NT.Sistema.TaglioCloud = ""
            Dim f As New FVendita()

            f.SoloCloud = True
            f.Sistema = NT.Sistema

            If Not IsNothing(f.Sistema) Then
                f.ShowDialog()

            End If

            'Fine

            Return
        End If


        If NT.Sistema.Cloud Then
            ' The event gives no position, so the cursor is converted to pane coordinates and
            ' hit-tested; a click the pane reports outside a button shows no menu.
            Dim p2 As Point = TileNavPane2.PointToClient(Cursor.Position)
            Dim hi2 As TileNavPaneHitInfo = TileNavPane2.ViewInfo.CalcHitInfo(p2)
            If hi2.InButton Then
                Dim BTC As Rectangle = hi2.ButtonInfo.Bounds

                ' Starts the popup item list afresh for this click.
                FM.ResettaPopMenu()

                Dim b As BarItem
                b = FM.AggiungiVocePopMenu(NT.TR("TABLESYNC"), {"SINCRONIZZA"}, My.Resources.Resources.refresh32, True)
                AddHandler b.ItemClick, AddressOf PremoBottonePOP

                ' Management commands are offered to administrators only; every user gets the sync
                ' item and the Force submenu.
                If NT.Sistema.Amministratore Then
                    ' The renew entry is hidden only when TaglioCloud is "0".
                    If LCase(NT.Sistema.TaglioCloud) <> "0" Then
                        b = FM.AggiungiVocePopMenu(NT.TR("RENEWCLOUD"), {"RINNOVACLOUD"}, My.Resources.Resources.cloud_clock32, True)
                        AddHandler b.ItemClick, AddressOf PremoBottonePOP
                    End If

                    ' TaglioCloud is compared in lower case: "per_user" gets only the user entry,
                    ' "l" gets neither entry, and any other value gets the space entry. Both
                    ' entries carry the same AUMENTACLOUD key, with different labels.
                    If LCase(NT.Sistema.TaglioCloud) <> "l" And LCase(NT.Sistema.TaglioCloud) <> "per_user" Then
                        b = FM.AggiungiVocePopMenu(NT.TR("INCREASESPACECLOUD"), {"AUMENTACLOUD"}, My.Resources.Resources.cloud_up32, True)
                        AddHandler b.ItemClick, AddressOf PremoBottonePOP
                    End If

                    If LCase(NT.Sistema.TaglioCloud) = "per_user" Then
                        b = FM.AggiungiVocePopMenu(NT.TR("INCREASEUSERCLOUD"), {"AUMENTACLOUD"}, My.Resources.Resources.cloud_up32, True)
                        AddHandler b.ItemClick, AddressOf PremoBottonePOP
                    End If

                    b = FM.AggiungiVocePopMenu(NT.TR("CLOUDTOLOCAL"), {"TRASFORMALOCALE"}, My.Resources.broken_link32, True)
                    AddHandler b.ItemClick, AddressOf PremoBottonePOP

                    b = FM.AggiungiVocePopMenu(NT.TR("SPACEUTILES"), {"SPAZIOCLOUD"}, My.Resources.Resources.cloud_zoom32, True)
                    b.ItemAppearance.Normal.Font = New Font("Calibri", 10, FontStyle.Bold)
                    AddHandler b.ItemClick, AddressOf PremoBottonePOP
                End If

                ' T gathers the four force-sync items, added with False as their last argument,
                ' and becomes the Force submenu built by AggiungiMenuPopMenu below.
                Dim T As New List(Of BarItem)

                b = FM.AggiungiVocePopMenu(NT.TR("3DAY"), {"FORZASINC3G"}, Nothing, False)
                AddHandler b.ItemClick, AddressOf PremoBottonePOP
                T.Add(b)
                b = FM.AggiungiVocePopMenu(NT.TR("7DAY"), {"FORZASINC7G"}, Nothing, False)
                AddHandler b.ItemClick, AddressOf PremoBottonePOP
                T.Add(b)
                b = FM.AggiungiVocePopMenu(NT.TR("1MONTH"), {"FORZASINC1M"}, Nothing, False)
                AddHandler b.ItemClick, AddressOf PremoBottonePOP
                T.Add(b)
                b = FM.AggiungiVocePopMenu(NT.TR("TOTALFORCE"), {"FORZASINCTOT"}, Nothing, False)
                AddHandler b.ItemClick, AddressOf PremoBottonePOP
                T.Add(b)

                b = FM.AggiungiMenuPopMenu(NT.TR("FORCE"), My.Resources.Resources.cloud32, T, True)

                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)

                ' The anchor takes the button's left edge as X and its height as Y in pane
                ' coordinates, then converts to screen. A button at X=120 with height 48 anchors
                ' at pane point (120, 48).
                Dim TNK As Point = TileNavPane2.PointToScreen(New Point(BTC.X, BTC.Height))

                FM.PM.ShowPopup(TNK)

            End If
        End If
    End Sub
    ''' <summary>
    ''' This is called by a Timers.Timer on a pool thread. It marshals to the UI thread while
    ''' GiraIcona is True or the timer exists, so the UI thread can stop the timer after the spin ends.
    ''' </summary>
    Private Sub AnimazioneIconaSinc()
        ' Invoke is synchronous, so the timer thread waits while the UI thread draws each frame.
        If FM.InvokeRequired Then
            If GiraIcona Or Not IsNothing(tricona) Then
                Dim dr As New CallBackIconaSinc(AddressOf AnimazioneIconaSinc)
                FM.Invoke(dr)
            End If
        Else
            ' On the first tick after GiraIcona turns False, this stops the timer and restores the
            ' first frame. The timer object is kept, and EseguiSincroSilensioso disposes it at the
            ' next sync.
            If Not GiraIcona And Not IsNothing(tricona) Then
                tricona.Stop()
                NavButton3.Glyph = My.Resources.Resources.r1
                ContaIcona = 1
            Else
                If Not GiraIcona And IsNothing(tricona) Then
                    Try
                        NavButton3.Glyph = My.Resources.Resources.r1
                        ContaIcona = 1
                    Catch ex As Exception

                    End Try
                Else

                    ' Frames r1 to r12 are drawn while ContaIcona runs from 1 to 12. Value 13
                    ' matches no case, so r12 stays for one extra tick. The counter then becomes
                    ' 14 and wraps to 1, giving 13 ticks per turn, 650 ms at the 50 ms interval.
                    Select Case ContaIcona
                        Case 1
                            NavButton3.Glyph = My.Resources.Resources.r1
                        Case 2
                            NavButton3.Glyph = My.Resources.Resources.r2
                        Case 3
                            NavButton3.Glyph = My.Resources.Resources.r3
                        Case 4
                            NavButton3.Glyph = My.Resources.Resources.r4
                        Case 5
                            NavButton3.Glyph = My.Resources.Resources.r5
                        Case 6
                            NavButton3.Glyph = My.Resources.Resources.r6
                        Case 7
                            NavButton3.Glyph = My.Resources.Resources.r7
                        Case 8
                            NavButton3.Glyph = My.Resources.Resources.r8
                        Case 9
                            NavButton3.Glyph = My.Resources.Resources.r9
                        Case 10
                            NavButton3.Glyph = My.Resources.Resources.r10
                        Case 11
                            NavButton3.Glyph = My.Resources.Resources.r11
                        Case 12
                            NavButton3.Glyph = My.Resources.Resources.r12
                    End Select

                    ContaIcona += 1

                    If ContaIcona > 13 Then
                        ContaIcona = 1
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Marshals to the UI thread by reusing the parameterless CallBackIconaSinc delegate. It then
    ''' shows the message held in Errore and swaps PictureBox1 for TableLayoutPanel2.
    ''' </summary>
    Private Sub MostraErroreScript()
        If Me.InvokeRequired Then
            Me.Invoke(New CallBackIconaSinc(AddressOf MostraErroreScript))
            Return
        End If
        FM.VisualizzaErrore(Errore.MessaggioErrore)
        TableLayoutPanel2.Visible = True
        PictureBox1.Visible = False
    End Sub
    ''' <summary>
    ''' Script failures and a failed sync do not stop the sequence: each failing script shows its
    ''' error, and the next step still runs.
    ''' </summary>
    Sub EseguiSincroSilensioso()

        Try

            ' A sync already under way makes this call do nothing; SincronizzaSilenzioso checks
            ' the same flag before starting the thread.
            If NT.SINCRONIZZO Then
                Return
            End If

            SezioneInAggiornamento = Nothing

            ' Any timer left from an earlier sync is stopped and disposed before a new one is
            ' made, so only one timer drives the glyph.
            If Not IsNothing(tricona) Then
                tricona.Stop()
                tricona.Dispose()
                tricona = Nothing
            End If

            GiraIcona = True
            tricona = New Timers.Timer
            tricona.Interval = 50
            AddHandler tricona.Elapsed, Sub()
                                            AnimazioneIconaSinc()
                                        End Sub
            tricona.Start()


            Dim LUA As New CLUA

            ' Pre-sync scripts are keyed by program name and event number 36; for example,
            ' NomeProgramma "ABC" gives "**ABC-36". The compiled script runs first, then each Lua
            ' script in list order.
            If NT.Sistema.IndiceScript.ContainsKey("**" & NomeProgramma & "-" & 36) Then
                If NT.Sistema.IndiceScript("**" & NomeProgramma & "-" & 36).Execute(FM, NT, DB, Errore) = False Then
                    MostraErroreScript()
                End If
            End If

            If NT.Sistema.IndiceScriptLUA.ContainsKey("**" & NomeProgramma & "-" & 36) Then
                For Each S In NT.Sistema.IndiceScriptLUA("**" & NomeProgramma & "-" & 36)
                    If LUA.Esegui(S, Errore, True) = False Then
                        MostraErroreScript()
                    End If
                Next
            End If

            Dim Sinc As New CSincro

            ' A failed sync only stops the spinning early. The rewind packet, the page refresh and
            ' the post-sync scripts still run.
            If Sinc.Sincronizza(NT.AccountMCP.Item(NT.AccountAttuale), NT.Sistema, Errore, -1, Nothing, Nothing, True) = False Then
                GiraIcona = False
            End If

            ' When the sync built an anti-packet, it is saved as a rewind packet under the
            ' translated SYNC label.
            If Sinc.AntiPacchettoCreato Then
                NT.SalvaPacchettoRewind(NT.Sistema, Sinc.AntiPacchetto, NT.TR("SYNC"), Errore)
            End If

            ' LI holds each table name once, taken from the first element of every new-data and
            ' updated-data entry. A table in both lists is therefore refreshed only once.
            Dim LI As New List(Of String)

            For Each i In Sinc.ListaNuoviDati
                If Not LI.Contains(i(0)) Then
                    LI.Add(i(0))
                End If
            Next

            For Each i In Sinc.ListaAggiornamentiDati
                If Not LI.Contains(i(0)) Then
                    LI.Add(i(0))
                End If
            Next

            DB.ElencoTabelleDB.Clear()

            For Each tabella As String In LI
                For Each P As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                    ' Only the first control of each tab is examined, and only when it implements
                    ' IPagina.
                    If TypeOf P.Controls.Item(0) Is IPagina Then
                        Dim Pagina As IPagina = TryCast(P.Controls.Item(0), IPagina)
                        If TypeOf Pagina Is CDashBoard Then
                            ' Dashboards are refreshed for every changed table, with no table
                            ' check, each through a synchronous Invoke on the UI thread.
                            Me.Invoke(New MethodInvoker(Sub() TryCast(Pagina, CDashBoard).AggiornaDati(tabella)))

                        Else

                            If TypeOf Pagina Is CBenvenuto Then Continue For
                            ' Other pages react only to their module's own table. For a matching
                            ' CAnagrafica page, the page is recorded and Timer2 is started on the
                            ' UI thread, so with several matches the last one is kept.
                            If Not Pagina.VoceMenu.Modulo.NomeTabella = tabella Then
                                Continue For
                            Else
                                If TypeOf Pagina Is CAnagrafica Then
                                    SezioneInAggiornamento = Pagina
                                    Me.Invoke(New CallBackIconaSinc(AddressOf Timer2.Start))
                                End If
                            End If
                        End If
                    End If
                Next
            Next


            GiraIcona = False
            ' Timer2 was started through a synchronous Invoke, so Enabled is already True here if
            ' any page matched; otherwise the recorded section is cleared.
            If Not Timer2.Enabled Then SezioneInAggiornamento = Nothing

            AggiornaTitoloForm()

            ' Post-sync scripts use event number 37 and follow the same compiled-then-Lua order as
            ' before the sync.
            If NT.Sistema.IndiceScript.ContainsKey("**" & NomeProgramma & "-" & 37) Then
                If NT.Sistema.IndiceScript("**" & NomeProgramma & "-" & 37).Execute(FM, NT, DB, Errore) = False Then
                    MostraErroreScript()
                End If
            End If

            If NT.Sistema.IndiceScriptLUA.ContainsKey("**" & NomeProgramma & "-" & 37) Then
                For Each S In NT.Sistema.IndiceScriptLUA("**" & NomeProgramma & "-" & 37)
                    If LUA.Esegui(S, Errore, True) = False Then
                        MostraErroreScript()
                    End If
                Next
            End If


            If Not IsNothing(LUA) Then
                LUA = Nothing
            End If

        Catch ex As Exception
            ' Clearing SINCRONIZZO here keeps a failed run from blocking every later
            ' SincronizzaSilenzioso call.
            GiraIcona = False
            NT.SINCRONIZZO = False
        End Try

        ' The next timer tick sees GiraIcona False, stops the timer and restores frame r1.
        GiraIcona = False

        ' When started through SincronizzaSilenzioso, this runs on TRDSYNC itself, which is still
        ' alive here, so the interrupt targets the current thread before the field is cleared.
        If Not IsNothing(TRDSYNC) Then
            If TRDSYNC.IsAlive Then
                TRDSYNC.Interrupt()
                TRDSYNC = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' A silent sync starts only when the system is cloud-based, SincronizzaSuSalva is set and no
    ''' sync is already under way.
    ''' </summary>
    Public Sub SincronizzaSilenzioso()
        If Not NT.Sistema.SincronizzaSuSalva Or Not NT.Sistema.Cloud Then
            Return
        End If

        If NT.SINCRONIZZO Then
            Return
        End If

        ContaSinc = 0

        If Not IsNothing(TRDSYNC) Then
            TRDSYNC = Nothing
        End If

        ' A new background thread is created for each call, so a sync in progress does not keep
        ' the application alive at exit.
        TRDSYNC = New Threading.Thread(AddressOf EseguiSincroSilensioso)
        TRDSYNC.IsBackground = True

        TRDSYNC.Start()

    End Sub

End Class
