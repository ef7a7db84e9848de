' Refreshes the main window after a cloud synchronisation and keeps open list pages in step with
' single rows that change or disappear. SincronizzaMAIN freezes the screen behind a snapshot, runs
' the start-of-sync scripts, calls CSincro, reloads user, session procedures and base tables, then
' rebuilds the menu or refreshes the touched tables before reopening the page that was active and
' running the end-of-sync scripts. AggiornaAnagrafiche and both EliminaDaAnagrafiche overloads
' walk every tab in ContenitoreTAB and edit the grid DataTable of each CAnagrafica page by gguid.
' PostAggiornamentoAnagrafica then fixes the selected sub-tab, buttons, filter row and totals for
' one page.
Imports DevExpress.Charts
Imports DevExpress.Data.Async.Helpers
Imports System.Drawing.Drawing2D
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Popup.Native
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraVerticalGrid.Rows

Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm



    ''' <summary>
    ''' Returns True on success; on False the reason is in errore, and the live layout is visible
    ''' again on every return path. ChiusuraProgramma True stops after the base tables are reloaded,
    ''' so no page is refreshed or reopened and the end-of-sync scripts do not run. TIDInizio, the
    ''' two labels and Invisibile are passed through unchanged to CSincro.Sincronizza.
    ''' </summary>
    Public Function SincronizzaMAIN(ByRef errore As CPocketSell.CErrore, Optional NavEtichetta As NavButton = Nothing, Optional BarraEtichetta As TileNavPane = Nothing, Optional Invisibile As Boolean = False, Optional ChiusuraProgramma As Boolean = False, Optional TIDInizio As Double = -1) As Boolean

        ' errore is cleared first so that any code left in it afterwards comes from this call.
        errore.Reset()

        Try

            TileNavPane1.Appearance.BackColor = Color.DarkOrange

            ' Sync is refused while MenuAperti is set, so a card being edited cannot be changed
            ' underneath by incoming data.
            If IsNothing(MenuAperti) = False Then
                errore.MessaggioErrore = NT.TR("CLOSECARDFORSYNC")
                Return False
            End If

            'Copio il form visualizzato
            Dim img As Drawing.Bitmap = New Drawing.Bitmap(TableLayoutPanel2.Width, TableLayoutPanel2.Height)
            ' The visible layout is painted into a bitmap and shown in PictureBox1 while
            ' TableLayoutPanel2 is hidden, so the user sees a frozen image while grids are
            ' rebuilt; each exit path must swap the two back.
            TableLayoutPanel2.DrawToBitmap(img, New Rectangle(0, 0, TableLayoutPanel2.Width, TableLayoutPanel2.Height))
            ' Any earlier snapshot is disposed before it is replaced, so repeated syncs do not
            ' keep old bitmaps alive.
            If IsNothing(PictureBox1.Image) = False Then PictureBox1.Image.Dispose()
            PictureBox1.Image = img
            PictureBox1.Visible = True
            TableLayoutPanel2.Visible = False

            ' With Invisibile True no wait panel is shown, and the quota dialog further down is
            ' skipped too.
            If Invisibile = False Then
                Me.VisualizzaAttesa(NT.TR("SYNC"), NT.TR("SYNCPROGRESS")) = True
            End If


            ' Start scripts are looked up under "**", the program name, "-" and the script type. A
            ' failing script only shows its error and restores the layout; the sync still goes on.
            If NT.Sistema.IndiceScript.ContainsKey("**" & NomeProgramma & "-" & CEditorScript.TipoScript.InizioSincronizzazione) = True Then
                Dim Scp As Object = NT.Sistema.IndiceScript("**" & NomeProgramma & "-" & CEditorScript.TipoScript.InizioSincronizzazione)
                If Scp.Execute(FM, NT, DB, errore) = False Then
                    FM.VisualizzaErrore(errore.MessaggioErrore)
                    TableLayoutPanel2.Visible = True
                    PictureBox1.Visible = False
                End If
            End If
            ' Each LUA script stored under the same key runs in list order, and a failure in one
            ' does not stop the rest.
            If NT.Sistema.IndiceScriptLUA.ContainsKey("**" & NomeProgramma & "-" & CEditorScript.TipoScript.InizioSincronizzazione) = True Then
                For Each ScpLUA As CLUA.CScriptLUA In NT.Sistema.IndiceScriptLUA("**" & NomeProgramma & "-" & CEditorScript.TipoScript.InizioSincronizzazione)
                    If LUA.Esegui(ScpLUA, errore, True) = False Then
                        FM.VisualizzaErrore(errore.MessaggioErrore)
                        TableLayoutPanel2.Visible = True
                        PictureBox1.Visible = False
                    End If
                Next
            End If

            ' The two option rights are captured before the sync so they can be compared with the
            ' values reloaded by ProcedureInizio, to tell whether the open options page is still
            ' valid.
            Dim OpzioniAdmin As Boolean = NT.Sistema.OpzioniAdmin
            Dim OpzioniBase As Boolean = NT.Sistema.OpzioniBase

            Dim Sin As New CSincro
            ' On failure the wait panel is hidden, the layout restored and False returned before
            ' anything is reloaded.
            If Sin.Sincronizza(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, errore, TIDInizio, NavEtichetta, BarraEtichetta, Invisibile) = False Then
                Me.VisualizzaAttesa("", "") = False
                ' Only codes 413, 414 and 420 in a visible sync lead to the FSpaziofinito dialog,
                ' and only for an administrator; other users just get False.
                If (errore.CodiceErrore = "414" Or errore.CodiceErrore = "413" Or errore.CodiceErrore = "420") And Invisibile = False Then
                    If NT.Sistema.Amministratore = True Then
                        Dim FB As New FSpaziofinito With {.CodiceErrore = errore.CodiceErrore, .Tipo = FSpaziofinito.TipoFinito.Cloud}
                        FB.ShowDialog()
                        FB.Dispose()
                    End If
                End If
                TableLayoutPanel2.Visible = True
                PictureBox1.Visible = False
                Return False
            End If

            'Inserisco nell'antipacchetto il suo stato di prima perché nel cloud viene sincronizzato
            If Sin.AntiPacchettoCreato = True Then NT.SalvaPacchettoRewind(NT.Sistema, Sin.AntiPacchetto, NT.TR("SYNC"), errore)

            'ricarichiamo l'utente corrente, la sincronizzazione potrebbe averlo modificato, quindi devo rileggere la query dell'utente corrente.
            NT.Sistema.RicaricaUtenteCorrente(errore)
            'Devo rilanciare le procedure di inizio sessione perché parametri, config extra sono meglio averle aggiornate
            NT.Sistema.ProcedureInizio(NT.SuperU, errore)


            'Caricamento ElencoTab
            'pulisco elenco tabelle
            DB.ElencoTabelleDB.Clear()
            ' ElencoTabelleDB is emptied just above, so CaricaTabelleBase rebuilds it from scratch
            ' and no entry from before the sync is left behind.
            DB.CaricaTabelleBase(NT.Sistema, errore)

            If ChiusuraProgramma = False Then

                'verifico quali moduli sono aperti per Aggiornare i dati
                Dim GGUIDCurrentModulo As String = ""

                ' At most one of these flags or GGUIDCurrentModulo is set, from the control on the
                ' selected tab; they decide which page is reopened once the data is refreshed.
                Dim ApriOpzione As Boolean = False
                Dim RiapriMyIxrirex As Boolean = False
                Dim RiapriReport As Boolean = False
                ' The active page is checked only while TableLayoutPanel1 is visible; otherwise
                ' all flags stay False and GGUIDCurrentModulo stays empty.
                If TableLayoutPanel1.Visible = True Then

                    'Verifico se la pagine attiva è fra le opzioni;altrimenti verifico se è il report oppure il mynios
                    Dim Pagina As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.SelectedTabPage
                    ' Controls(0) is read directly, so the selected tab page is expected to hold
                    ' at least one control.
                    If TypeOf Pagina.Controls(0) Is COpzioni Then
                        ' ApriOpzione depends on the rights read after the sync, so a user who
                        ' lost both rights does not get the options page back.
                        If NT.Sistema.OpzioniAdmin = True Or NT.Sistema.OpzioniBase = True Then
                            ApriOpzione = True
                        End If
                        'Verifiche se il profilo ha cambiato le priorità dell'utente
                        If NT.Sistema.OpzioniAdmin <> OpzioniAdmin Or NT.Sistema.OpzioniBase <> OpzioniBase Then
                            'chiudo le opzioni perché impossibile riaggiornarlo
                            ContenitoreTAB.TabPages.Remove(Pagina)
                            ' If either right changed, the options page is removed and disposed;
                            ' ApriOpzioni further down then builds it again when ApriOpzione is
                            ' still True.
                            PaginaOpzioni.Dispose()
                            PaginaOpzioni = Nothing
                        End If

                    ElseIf TypeOf Pagina.Controls(0) Is CElencoReport Then
                        RiapriReport = True

                    ElseIf TypeOf Pagina.Controls(0) Is CMyIxrirex Then
                        RiapriMyIxrirex = True

                    ElseIf TypeOf Pagina.Controls(0) Is IPagina Then

                        'è un modulo devo recuperare la gguid
                        GGUIDCurrentModulo = CType(Pagina.Controls(0), IPagina).VoceMenu.Modulo.GGUIDModulo

                    End If

                End If

                'Recuperiamo quali tabelle vanno aggiornate
                Dim Forms As Boolean = False
                ' RicostruisciPagine marks that some "so_" table changed; Forms marks the tables
                ' that need the whole menu regenerated.
                Dim RicostruisciPagine As Boolean = False
                Dim ListaAnagraficheDaAggiornare As New List(Of String)
                ' The first item of each entry is the table name. Names starting with "so_" never
                ' reach the refresh list. Any other name is added once, even if it shows up in
                ' more than one of the three lists.
                For Each lis As List(Of String) In Sin.ListaAggiornamentiDati
                    ' In the update list both "so_forms" and "so_dashboard" set Forms; the
                    ' new-data and deleted-data lists below check only "so_forms".
                    If lis.Item(0) = "so_forms" Or lis.Item(0) = "so_dashboard" Then Forms = True
                    If Mid(lis.Item(0), 1, 3) = "so_" Then
                        RicostruisciPagine = True
                    Else
                        If ListaAnagraficheDaAggiornare.Contains(lis.Item(0)) = False Then ListaAnagraficheDaAggiornare.Add(lis.Item(0))
                    End If
                Next

                ' Example: "so_forms" sets Forms and RicostruisciPagine, while a table "articoli"
                ' that is both updated and new appears once in ListaAnagraficheDaAggiornare.
                For Each lis As List(Of String) In Sin.ListaNuoviDati
                    If lis.Item(0) = "so_forms" Then Forms = True
                    If Mid(lis.Item(0), 1, 3) = "so_" Then
                        RicostruisciPagine = True
                    Else
                        If ListaAnagraficheDaAggiornare.Contains(lis.Item(0)) = False Then ListaAnagraficheDaAggiornare.Add(lis.Item(0))
                    End If
                Next


                For Each lis As List(Of String) In Sin.ListaEliminatiDati
                    If lis.Item(0) = "so_forms" Then Forms = True
                    If Mid(lis.Item(0), 1, 3) = "so_" Then
                        RicostruisciPagine = True
                    Else
                        If ListaAnagraficheDaAggiornare.Contains(lis.Item(0)) = False Then ListaAnagraficheDaAggiornare.Add(lis.Item(0))
                    End If
                Next

                ' GeneraMenu(True) is used instead of refreshing single tables; if it fails the
                ' sync returns False before any page is reopened. On this branch the wait panel
                ' stays up until the final cleanup.
                If Forms = True Then
                    If GeneraMenu(True, errore) = False Then
                        Me.VisualizzaAttesa("", "") = False
                        TableLayoutPanel2.Visible = True
                        PictureBox1.Visible = False
                        Return False
                    End If
                Else
                    ' The wait panel is hidden before the tables are refreshed, and a failure in
                    ' ForzaAggiornaAnagrafica is left in errore without stopping the loop.
                    Me.VisualizzaAttesa("", "") = False
                    For Each nome As String In ListaAnagraficheDaAggiornare
                        ForzaAggiornaAnagrafica(nome, errore)
                    Next
                End If


                ' The page is reopened in this order of priority: options, report, MyIxrirex, then
                ' the module whose GGUID was noted above.
                If ApriOpzione = True Then
                    ' The options content is reloaded only when a "so_" table changed and
                    ' PaginaOpzioni exists after ApriOpzioni.
                    ApriOpzioni()
                    'riapro le opzioni se non ho cambiare qualcosa
                    If RicostruisciPagine = True AndAlso Not IsNothing(PaginaOpzioni) Then
                        If PaginaOpzioni.CaricaOpzioni(errore) = False Then
                            FM.VisualizzaErrore(errore.MessaggioErrore)
                        End If
                    End If
                ElseIf RiapriReport = True Then
                    ' The report list is reopened and reloaded; a load failure is shown but does
                    ' not make the sync fail.
                    ApriReport()
                    If Not IsNothing(PaginaReport) AndAlso PaginaReport.CaricaReport(errore) = False Then
                        FM.VisualizzaErrore(errore.MessaggioErrore)
                    End If
                ElseIf RiapriMyIxrirex = True Then
                    ApriMyIxrirex()

                Else

                    'Recupero il menu attivo precedente
                    For Each V As CVoceMenu In VociMenu
                        ' The first menu entry whose module GGUID matches is selected and clicked
                        ' as if by the user, which reopens that module with fresh data.
                        If V.Modulo.GGUIDModulo = GGUIDCurrentModulo Then
                            AccordionControl1.SelectedElement = V.Voce
                            PremoVoceMenu(V.Voce, Nothing)
                            Exit For
                        End If
                    Next

                End If

                ' End-of-sync scripts use the same key scheme and the same error handling as the
                ' start scripts.
                If NT.Sistema.IndiceScript.ContainsKey("**" & NomeProgramma & "-" & CEditorScript.TipoScript.FineSincronizzazione) = True Then
                    Dim Scp As Object = NT.Sistema.IndiceScript("**" & NomeProgramma & "-" & CEditorScript.TipoScript.FineSincronizzazione)
                    If Scp.Execute(FM, NT, DB, errore) = False Then
                        FM.VisualizzaErrore(errore.MessaggioErrore)
                        TableLayoutPanel2.Visible = True
                        PictureBox1.Visible = False
                    End If
                End If
                If NT.Sistema.IndiceScriptLUA.ContainsKey("**" & NomeProgramma & "-" & CEditorScript.TipoScript.FineSincronizzazione) = True Then
                    For Each ScpLUA As CLUA.CScriptLUA In NT.Sistema.IndiceScriptLUA("**" & NomeProgramma & "-" & CEditorScript.TipoScript.FineSincronizzazione)
                        If LUA.Esegui(ScpLUA, errore, True) = False Then
                            FM.VisualizzaErrore(errore.MessaggioErrore)
                            TableLayoutPanel2.Visible = True
                            PictureBox1.Visible = False
                        End If
                    Next
                End If

            End If


            ' This cleanup runs only after a full pass; the confirmation shows the system TID
            ' turned into a local time.
            Me.VisualizzaAttesa("", "") = False
            TableLayoutPanel2.Visible = True
            PictureBox1.Visible = False
            VisualizzaConferma(NT.TR("LASTSYNC") & NT.NumToTid(NT.Sistema.TID).ToLocalTime)

        Catch ex As Exception
            ' Any exception becomes code E102 with the exception text, and the layout is restored
            ' before False is returned.
            errore.CodiceErrore = "E102"
            errore.MessaggioErrore = ex.Message
            Me.VisualizzaAttesa("", "") = False
            TableLayoutPanel2.Visible = True
            PictureBox1.Visible = False
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Pushes one changed row into every open page that shows its table. When called from another
    ''' thread it re-invokes itself on FM's thread through CallBackAggiornaAnagrafiche. When not
    ''' called from another thread, it returns False only on an exception, coded E103.
    ''' </summary>
    Public Function AggiornaAnagrafiche(NomeTabella As String, Riga As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean

        If FM.InvokeRequired Then
            Dim d As New CallBackAggiornaAnagrafiche(AddressOf AggiornaAnagrafiche)
            FM.Invoke(d, NomeTabella, Riga, errore)
        Else
            errore.Reset()
            Try

                ' A CDashBoard is told about every table and a CBenvenuto is skipped. Any other
                ' page is touched only when its module's NomeTabella matches, and then only if it
                ' is a CAnagrafica.
                For Each TabPageA As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                    If TypeOf TabPageA.Controls(0) Is IPagina Then
                        Dim Modulo As IPagina = TabPageA.Controls(0)
                        If TypeOf Modulo Is CDashBoard Then
                            CType(Modulo, CDashBoard).AggiornaDati(NomeTabella)
                        ElseIf TypeOf Modulo Is CBenvenuto Then
                        ElseIf Modulo.VoceMenu.Modulo.NomeTabella = NomeTabella Then

                            'Se la tabella è ancora presente.....Situazione normale
                            If TypeOf Modulo Is CAnagrafica Then
                                Dim Anagrafica As CAnagrafica = Modulo
                                Dim Tabella As DataTable = Anagrafica.Tabella.Griglia.DataSource

                                ' Rows are found by gguid with a DataTable.Select filter built by
                                ' putting the gguid value between single quotes.
                                Dim Righe() As DataRow = Tabella.Select("gguid='" & Riga("gguid") & "'")
                                If Righe.Count > 0 Then
                                    ' A matching row whose arc and eli still equal the page's
                                    ' NumeroArchivio and Cestino is overwritten in place. Otherwise
                                    ' it has left the current view and is removed.
                                    If Riga("arc") = Anagrafica.NumeroArchivio And Riga("eli") = Anagrafica.Cestino Then
                                        'ricarica solo la riga
                                        For Each R As DataRow In Righe
                                            ' A matching row that is the incoming DataRow object
                                            ' itself is left alone. Other matches take all its
                                            ' values, and NN and CC are then reset to False and 0.
                                            If R.Equals(Riga) = False Then
                                                R.ItemArray = Riga.ItemArray
                                                R("NN") = False
                                                R("CC") = 0
                                            End If
                                        Next
                                    Else
                                        ' The rows are removed inside BeginDataUpdate and
                                        ' EndDataUpdate, so the grid view redraws once after all
                                        ' of them are gone.
                                        Anagrafica.Tabella.VistaGriglia.BeginDataUpdate()
                                        For Each R As DataRow In Righe
                                            Anagrafica.Tabella.TabellaDati.Rows.Remove(R)
                                        Next
                                        Anagrafica.Tabella.VistaGriglia.EndDataUpdate()
                                    End If
                                End If

                                'Se non ho cancellato la riga verifico se questa appartiene ad archivio e cestino corrente
                                If Righe.Count = 0 AndAlso (Riga("arc") = Anagrafica.NumeroArchivio And Riga("eli") = Anagrafica.Cestino) Then
                                    'aggiungo la riga
                                    Anagrafica.Tabella.VistaGriglia.BeginDataUpdate()
                                    ' Example: a page with NumeroArchivio 0 and Cestino 0 that
                                    ' gets a new gguid with arc 0 and eli 0 adds it here; with eli
                                    ' 1 the row is not added.
                                    Dim newrow As DataRow = Tabella.NewRow
                                    newrow.ItemArray = Riga.ItemArray
                                    newrow("NN") = False
                                    newrow("CC") = 0
                                    Tabella.Rows.Add(newrow)
                                    Anagrafica.Tabella.VistaGriglia.EndDataUpdate()
                                End If

                                ' Runs for every matching CAnagrafica page, whether the row was
                                ' replaced, removed, added or ignored.
                                PostAggiornamentoAnagrafica(Anagrafica)
                            End If
                        Else

                            'Se è una tabella di sistema ma non è lei è perché la Dashboard è impostata su di un'altra tabelle.

                        End If
                    End If
                Next

                ' Runs after the page loop whatever the pages did, and only when no exception was
                ' thrown.
                Call AggiornaSezioniSpecifiche(NomeTabella, Riga, errore)

            Catch ex2 As Exception
                errore.CodiceErrore = "E103"
                errore.MessaggioErrore = ex2.Message
                Return False
            End Try
        End If

        Return True

    End Function

    ''' <summary>
    ''' Brings a CAnagrafica page's controls in line with its data after rows were changed; it reads
    ''' only the page and its module type.
    ''' </summary>
    Public Sub PostAggiornamentoAnagrafica(Anagrafica As CAnagrafica)

        '**************************************** aggiornamento interfaccia *******************************************

        If Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Mappa Then
            Anagrafica.AggiornaMappa()
        End If

        If Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Galleria Then
            Anagrafica.ImpostaGalleria()
        End If

        ' Despite its name, Vuota becomes True as soon as one row is found that is not Deleted, so
        ' False means the table holds no live row.
        Dim Vuota As Boolean = False
        For Each Riga As DataRow In Anagrafica.Tabella.TabellaDati.Rows
            If Riga.RowState <> DataRowState.Deleted Then
                Vuota = True
                Exit For
            End If
        Next

        ' With no live rows, XtraTabPage5 is selected only for Anagrafica, Galleria and Documento
        ' modules showing archive 0 and Cestino 0; buttons are disabled for those three module
        ' types only.
        If Vuota = False Then
            If Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Anagrafica Or Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Galleria Or Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Documento Then
                If Anagrafica.Cestino = 0 And Anagrafica.NumeroArchivio = 0 Then
                    Anagrafica.XtraTabControl1.SelectedTabPage = Anagrafica.XtraTabPage5
                End If
                Anagrafica.AbilitaPulsanti = False
            End If
        Else
            'ripristino
            If Anagrafica.XtraTabControl1.SelectedTabPage.Equals(Anagrafica.XtraTabPage5) = True Then
                ' The default tab for the module type replaces XtraTabPage5 only if that page is
                ' the one showing; buttons are enabled for every module type.
                Select Case Anagrafica.VoceMenu.Modulo.TipoModulo
                    Case CDati.TipoModulo.Anagrafica, CDati.TipoModulo.Documento : Anagrafica.XtraTabControl1.SelectedTabPage = Anagrafica.XtraTabPage1
                    Case CDati.TipoModulo.Agenda : Anagrafica.XtraTabControl1.SelectedTabPage = Anagrafica.XtraTabPage2
                    Case CDati.TipoModulo.Galleria : Anagrafica.XtraTabControl1.SelectedTabPage = Anagrafica.XtraTabPage4
                    Case CDati.TipoModulo.Mappa : Anagrafica.XtraTabControl1.SelectedTabPage = Anagrafica.XtraTabPage3
                End Select
            End If
            Anagrafica.AbilitaPulsanti = True
        End If

        ' This count is taken on the grid's DataSource, so rows in Deleted state still count and
        ' can keep the auto-filter row visible.
        If CType(Anagrafica.Tabella.Griglia.DataSource, DataTable).Rows.Count > 0 Then
            Anagrafica.Tabella.VistaGriglia.OptionsView.ShowAutoFilterRow = True
        Else
            Anagrafica.Tabella.VistaGriglia.OptionsView.ShowAutoFilterRow = False
        End If

        ' Totals are recalculated last, after the rows and view settings are final.
        Anagrafica.CalcolaTotali()
    End Sub

    ''' <summary>
    ''' Removes the row with Riga's gguid from every open CAnagrafica page, whatever its table;
    ''' NomeTabella is not used to filter pages.
    ''' </summary>
    Public Function EliminaDaAnagrafiche(NomeTabella As String, Riga As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()

        Try

            ' A Deleted or Detached row returns True at once, before its gguid is read.
            If Riga.RowState = DataRowState.Deleted Or Riga.RowState = DataRowState.Detached Then
                Return True
            End If

            Dim Gguid As String = Riga("gguid")

            'E come se fosse stata creata una nuova riga
            For Each TabPageA As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                ' Pages without controls are skipped here, unlike in AggiornaAnagrafiche.
                If TabPageA.Controls.Count > 0 AndAlso TypeOf TabPageA.Controls(0) Is IPagina Then
                    Dim Modulo As IPagina = TabPageA.Controls(0)
                    If TypeOf Modulo Is CAnagrafica Then
                        Dim Anagrafica As CAnagrafica = Modulo
                        Dim Tabella As DataTable = Anagrafica.Tabella.Griglia.DataSource

                        Dim Righe() As DataRow = Tabella.Select("gguid='" & Gguid & "'")
                        If Righe.Count > 0 Then
                            Anagrafica.Tabella.VistaGriglia.BeginDataUpdate()
                            For Each R As DataRow In Righe
                                ' Only rows that are neither Deleted nor Detached are removed. A
                                ' failure on one row is ignored, so the others are still removed
                                ' and EndDataUpdate is still reached.
                                If R.RowState = DataRowState.Deleted = False And R.RowState <> DataRowState.Detached Then
                                    Try
                                        Anagrafica.Tabella.TabellaDati.Rows.Remove(R)
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                            Anagrafica.Tabella.VistaGriglia.EndDataUpdate()
                        End If

                        ' Map pages redraw their map after removal, even when no row matched.
                        If Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Mappa Then
                            Anagrafica.AggiornaMappa()
                        End If
                    End If
                End If
            Next
        Catch ex2 As Exception
            ' Any other exception becomes code E104 and returns False.
            errore.CodiceErrore = "E104"
            errore.MessaggioErrore = ex2.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Same removal keyed on Dettaglio.GGUID, without row-state checks or a per-row catch, so one
    ''' failed removal ends the loop with code E105.
    ''' </summary>
    Public Function EliminaDaAnagrafiche(Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()

        Try

            For Each TabPageA As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                If TabPageA.Controls.Count > 0 AndAlso TypeOf TabPageA.Controls(0) Is IPagina Then
                    Dim Modulo As IPagina = TabPageA.Controls(0)
                    If TypeOf Modulo Is CAnagrafica Then
                        Dim Anagrafica As CAnagrafica = Modulo
                        Dim Tabella As DataTable = Anagrafica.Tabella.Griglia.DataSource

                        Dim Righe() As DataRow = Tabella.Select("gguid='" & Dettaglio.GGUID & "'")
                        If Righe.Count > 0 Then
                            Anagrafica.Tabella.VistaGriglia.BeginDataUpdate()
                            For Each R As DataRow In Righe
                                Anagrafica.Tabella.TabellaDati.Rows.Remove(R)
                            Next
                            Anagrafica.Tabella.VistaGriglia.EndDataUpdate()
                        End If

                        If Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Mappa Then
                            Anagrafica.AggiornaMappa()
                        End If

                        ' Agenda pages are also refreshed here, which the DataRow overload does
                        ' not do.
                        If Anagrafica.VoceMenu.Modulo.TipoModulo = CDati.TipoModulo.Agenda Then
                            Anagrafica.AggiornaAgenda()
                        End If
                    End If
                End If
            Next
        Catch ex2 As Exception
            errore.CodiceErrore = "E105"
            errore.MessaggioErrore = ex2.Message
            Return False
        End Try

        Return True

    End Function

End Class
