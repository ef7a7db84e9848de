' Handles the main form's navigation buttons and accordion context buttons. It opens the options,
' store, MyIxrirex and report pages as tabs in ContenitoreTAB, toggles the notifications column,
' builds popup menus, and runs the program's closing scripts. Each page is kept in a form field
' after it is created, so later calls only reselect its tab. A failed load sets that field back to
' Nothing so the next call tries again. Every popup follows the same order: FM.ResettaPopMenu,
' then FM.AggiungiVocePopMenu for each entry with PremoBottonePOP or NT.PremoBottonePOPDettaglio
' attached, then FM.PM.AddItems from FM.BottoniMenuPop, then ShowPopup. Errors travel through the
' shared Errore object.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraTab

Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Outside DebugMode, the options are refused while MenuAperti is set, unless NT.SuperU is
    ''' true. They are also refused on a cloud system whose so_forms table is missing. Otherwise the
    ''' existing options tab is reused or a new one is built.
    ''' </summary>
    Public Sub ApriOpzioni()
        If Not DebugMode Then
            If Not IsNothing(MenuAperti) And Not NT.SuperU Then
                FM.VisualizzaErrore(NT.TR("CLOSECARDFOROPTIONS"))
                Exit Sub
            End If
        End If
        ' With AndAlso the Cloud flag is read only after the table check fails, so a local system
        ' without so_forms still continues.
        If Not DB.EsisteTabella("so_forms", NT.Sistema) AndAlso NT.Sistema.Cloud Then
            FM.VisualizzaErrore(NT.TR("SYNCMUSTFORCONTINUE"))
            Exit Sub
        End If
        DeselezionaVoce()
        ' The options page is created once; later calls only switch the selected tab to the page
        ' stored in PaginaTAB.
        If Not IsNothing(PaginaOpzioni) Then
            ContenitoreTAB.SelectedTabPage = PaginaOpzioni.PaginaTAB
        Else
            PaginaOpzioni = New COpzioni
            ' ImpostaOpzioni runs only after CaricaOpzioni succeeds, so a half-loaded page is
            ' never configured or shown.
            If PaginaOpzioni.CaricaOpzioni(Errore) Then
                PaginaOpzioni.ImpostaOpzioni()

                ' TabPages.Add with no arguments creates and returns a new page. Storing it in
                ' PaginaTAB is what lets the reuse branch above select it later.
                Dim tb As XtraTabPage = ContenitoreTAB.TabPages.Add
                PaginaOpzioni.PaginaTAB = tb
                PaginaOpzioni.Dock = DockStyle.Fill
                tb.Controls.Add(PaginaOpzioni)
                ContenitoreTAB.SelectedTabPage = tb
            Else
                ' Clearing the field means the next call builds a fresh COpzioni instead of
                ' selecting a tab that was never added.
                PaginaOpzioni = Nothing
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This is an indexed default property: assigning True with a title and description shows or
    ''' updates the wait form, and any other value closes it. Exceptions from the splash manager are
    ''' caught and ignored, so an assignment never throws.
    ''' </summary>
    Default Public WriteOnly Property VisualizzaAttesa(Titolo As String, Descrizione As String)
        Set(The As Object)
            Try
                If The = True Then
                    ' The wait form is shown only if it is not already visible, so repeated True
                    ' assignments just change its caption and description.
                    If Not SplashScreenManager1.IsSplashFormVisible Then SplashScreenManager1.ShowWaitForm()
                    SplashScreenManager1.SetWaitFormCaption(Titolo)
                    SplashScreenManager1.SetWaitFormDescription(Descrizione)
                Else
                    ' The form is closed only when visible, so a False assignment with nothing
                    ' shown does nothing.
                    If SplashScreenManager1.IsSplashFormVisible Then SplashScreenManager1.CloseWaitForm()
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Column 1 of TableLayoutPanel5 is used as a toggle. At width 250 it collapses to 0 and
    ''' returns; at any other width the list is refreshed and the column set to 250. Example: width
    ''' 0 opens and refreshes, and the next call closes.
    ''' </summary>
    Public Sub ApriNotifiche()
        If TableLayoutPanel5.ColumnStyles.Item(1).Width = 250 Then
            TableLayoutPanel5.ColumnStyles.Item(1).Width = 0
            Exit Sub
        End If
        ' Each time the panel opens, the Tutte view is switched to Prossime; any other view is
        ' kept.
        If CNotifiche1.Visualizzazione = CNotifiche.TipoVisualizzazione.Tutte Then CNotifiche1.Visualizzazione = CNotifiche.TipoVisualizzazione.Prossime
        ' A refresh failure shows the error, but the column is still widened afterwards.
        If Not CNotifiche1.Aggiorna(Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
        TableLayoutPanel5.ColumnStyles.Item(1).Width = 250
    End Sub

    ''' <summary>
    ''' Builds the "new item" popup under the clicked button. The cursor is hit-tested against
    ''' TileNavPane2, and nothing happens unless it is over a button.
    ''' </summary>
    Private Sub NavButton7_ElementClick(sender As Object, e As NavElementEventArgs) Handles NavButton7.ElementClick
        Dim pos As Point = TileNavPane2.PointToClient(Cursor.Position)
        Dim ht As TileNavPaneHitInfo = TileNavPane2.ViewInfo.CalcHitInfo(pos)
        If ht.InButton Then
            Dim bounds As Rectangle = ht.ButtonInfo.Bounds
            FM.ResettaPopMenu()
            Dim elettutti As New List(Of String)
            ' Modules of type DLL are handled by the Else branch; all other modules are handled
            ' here.
            For Each mod1 In Moduli
                If mod1.TipoModulo <> CDati.TipoModulo.DLL Then
                    ' A module is skipped when its table name is empty, when it is marked deleted,
                    ' or when it is a DashBoard or Benvenuto module.
                    If mod1.TabellaDB.NomeTabella <> "" And Not mod1.Eliminato And mod1.TipoModulo <> CDati.TipoModulo.DashBoard And mod1.TipoModulo <> CDati.TipoModulo.Benvenuto Then
                        ' Only one entry is made per table name, and the first qualifying module
                        ' wins. Example: two modules on the same table give one "new" entry.
                        ' NT.NPER on the table's Editabile value must also be true.
                        If Not elettutti.Contains(mod1.TabellaDB.NomeTabella) And NT.NPER(mod1.TabellaDB.Editabile) Then
                            Dim cm As BarItem = FM.AggiungiVocePopMenu(mod1.TabellaDB.EtichettaNuovo, {"AGGIUNGID", mod1.GGUIDModulo}, mod1.IconaNera, True)
                            AddHandler cm.ItemClick, AddressOf PremoBottonePOP
                            elettutti.Add(mod1.TabellaDB.NomeTabella)
                        End If
                    End If

                Else
                    ' For DLL modules, the "chiave" parameter selects an external section. Only
                    ' sections with UseAdd get an entry.
                    Dim add As Boolean = False
                    Dim c = CStr(mod1.Parametri.Item("chiave"))
                    If NT.Sistema.ListaSezioniEsterne.Item(c).UseAdd Then
                        ' If the section names a table, that table must be created by
                        ' DB.CreaCTabellaDB and pass NT.NPER. A section without a table name gets
                        ' its entry unconditionally.
                        If NT.Sistema.ListaSezioniEsterne.Item(c).TabelName <> "" Then
                            Dim tab As CDati.CTabellaDB = DB.CreaCTabellaDB(NT.Sistema, NT.Sistema.ListaSezioniEsterne.Item(c).TabelName)
                            If Not IsNothing(tab) AndAlso NT.NPER(tab.Editabile) Then
                                add = True
                            End If
                        Else
                            add = True
                        End If
                        If add Then
                            ' DLL entries are not deduplicated by table name, and their tag is
                            ' {"AGGIUNGIDLL", key} instead of {"AGGIUNGID", module GUID}.
                            Dim cm As BarItem = FM.AggiungiVocePopMenu(NT.Sistema.ListaSezioniEsterne.Item(c).LabelAdd, {"AGGIUNGIDLL", c}, mod1.IconaNera, True)
                            AddHandler cm.ItemClick, AddressOf PremoBottonePOP
                        End If
                    End If

                End If

            Next

            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
            ' Y uses the button's height rather than its bottom edge, so the popup lands under the
            ' button when the button starts at the pane's top.
            Dim pp = TileNavPane2.PointToScreen(New Point(bounds.X, bounds.Height))
            FM.PM.ShowPopup(pp)
        End If
    End Sub

    Private Sub FMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed


    End Sub

    ''' <summary>
    ''' Element Tag 2 opens the database menu; Tag 99 closes the detail attached to the element
    ''' under the context button.
    ''' </summary>
    Private Sub AccordionControl1_ContextButtonClick(sender As System.Object, e As DevExpress.Utils.ContextItemClickEventArgs) Handles AccordionControl1.ContextButtonClick
        Dim c As AccordionControl = CType(sender, AccordionControl)
        If e.Item.Tag = 2 Then
            FM.ResettaPopMenu()
            ' The two "create database" entries (local and cloud) appear only with OpzioniAdmin.
            If NT.Sistema.OpzioniAdmin Then
                Dim t1 As BarItem = FM.AggiungiVocePopMenu(NT.TR("CREATELOCALDB"), {"NUOVODATABASE"}, My.Resources.Resources.database_add32, True)
                AddHandler t1.ItemClick, AddressOf PremoBottonePOP
                Dim t2 As BarItem = FM.AggiungiVocePopMenu(NT.TR("CREATECLOUDDB"), {"NUOVODATABASECLOUD"}, My.Resources.Resources.cloud_add32, True)
                AddHandler t2.ItemClick, AddressOf PremoBottonePOP
            End If
            ' Other databases are listed only when the account has more than one system. Deleted
            ' systems and the current system are skipped, and cloud systems differ only by icon.
            If NT.AccountMCP(NT.AccountAttuale).Sistemi.Count > 1 Then
                FM.AggiungiTestoPopMenu(NT.TR("DATABASES"), My.Resources.Resources.database32, True)
                For Each sis In NT.AccountMCP(NT.AccountAttuale).Sistemi
                    If Not sis.Eliminato And sis.NomeSistema <> NT.Sistema.NomeSistema Then
                        If Not sis.Cloud Then
                            Dim t2 As BarItem = FM.AggiungiVocePopMenu(sis.Etichetta, {"APRIDATABASE", sis.NomeSistema}, My.Resources.Resources.database32, True)
                            AddHandler t2.ItemClick, AddressOf PremoBottonePOP
                        Else
                            Dim t2 As BarItem = FM.AggiungiVocePopMenu(sis.Etichetta, {"APRIDATABASE", sis.NomeSistema}, My.Resources.Resources.cloud32, True)
                            AddHandler t2.ItemClick, AddressOf PremoBottonePOP
                        End If
                    End If
                Next
            End If
            ' The popup opens only if something was added. Example: a non-admin whose account has
            ' a single system gets no popup.
            If FM.BottoniMenuPop.Count > 0 Then
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(System.Windows.Forms.Control.MousePosition)
            End If
        ElseIf e.Item.Tag = 99 Then
            ' The hit test uses the context button's screen location, and the element's Tag is
            ' cast to IDettaglio.
            Dim hit As DevExpress.XtraBars.Navigation.AccordionControlHitInfo = AccordionControl1.CalcHitInfo(AccordionControl1.PointToClient(e.ScreenBounds.Location))
            If hit.IsInElement Then
                Dim dett As IDettaglio = CType(hit.ItemInfo.Element.Tag, IDettaglio)
                ' And binds tighter than Or, so this reads MODATT Or (MODATTTabelleAggiuntive()
                ' And Editabile). When true, a Save? popup is shown; otherwise the detail closes
                ' directly.
                If dett.MODATT Or dett.MODATTTabelleAggiuntive() And dett.Editabile Then
                    FM.ResettaPopMenu()
                    FM.AggiungiTestoPopMenu(NT.TR("SAVE?"), My.Resources.Resources.diskette32, True)
                    ' These tags put the detail first and the command second, which is the layout
                    ' NT.PremoBottonePOPDettaglio receives: YES → SALVAECHIUDI, NO → CHIUDI.
                    Dim d As BarItem = FM.AggiungiVocePopMenu(NT.TR("YES"), {dett, "SALVAECHIUDI"}, My.Resources.Resources.checkmark32, True)
                    AddHandler d.ItemClick, AddressOf NT.PremoBottonePOPDettaglio

                    Dim d2 As BarItem = FM.AggiungiVocePopMenu(NT.TR("NO"), {dett, "CHIUDI"}, My.Resources.Resources.close32, True)
                    AddHandler d2.ItemClick, AddressOf NT.PremoBottonePOPDettaglio

                    FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                    FM.PM.ShowPopup(System.Windows.Forms.Control.MousePosition)

                Else
                    If Not dett.ChiudiDettaglio(Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                    End If
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' The accordion selection is synced to the menu item's Voce before PremoVoceMenu runs, with
    ''' this element as sender.
    ''' </summary>
    Private Sub AccordionControlElement4_Click(sender As Object, e As EventArgs) Handles AccordionControlElement4.Click
        Dim c As CVoceMenu = CType(AccordionControlElement4.Tag, CVoceMenu)
        AccordionControl1.SelectedElement = c.Voce
        PremoVoceMenu(AccordionControlElement4, Nothing)
    End Sub

    Public Sub ApriPaginaStore()

        ' SalvaPagineSpeciali gates the page. A failure with code "E000" exits without a message;
        ' any other code shows the error first.
        If Not SalvaPagineSpeciali(Errore) Then
            If Errore.CodiceErrore <> "E000" Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If
            Exit Sub
        End If

        DeselezionaVoce()
        If Not IsNothing(PaginaStore) Then
            ContenitoreTAB.SelectedTabPage = PaginaStore.PaginaTAB
        Else
            ' Same lazy creation as the options page, except that here the error is shown before
            ' the field is cleared.
            PaginaStore = New CPaginaStore
            If PaginaStore.CaricaStore(Errore) Then
                Dim tb As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.TabPages.Add
                PaginaStore.PaginaTAB = tb
                PaginaStore.Dock = System.Windows.Forms.DockStyle.Fill

                tb.Controls.Add(PaginaStore)
                ContenitoreTAB.SelectedTabPage = tb
            Else
                FM.VisualizzaErrore(Errore.MessaggioErrore)
                PaginaStore = Nothing
            End If
        End If
    End Sub

    Public Sub ApriMyIxrirex()
        If Not SalvaPagineSpeciali(Errore) Then
            If Errore.CodiceErrore <> "E000" Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If
            Exit Sub
        End If
        Dim aut As Boolean = False
        ' An unregistered account must confirm a login in FLoginServer first. If it does not, the
        ' page is not opened; the Using block disposes the dialog after its result is read.
        If Not NT.AccountMCP(NT.AccountAttuale).UtenteRegistrato Then
            Using lff As New FLoginServer()
                lff.ShowDialog()
                If lff.UtenteConfermato Then
                    aut = True
                Else
                    Exit Sub
                End If
            End Using

        End If

        DeselezionaVoce()
        If Not IsNothing(PaginaMyIxrirex) Then
            ContenitoreTAB.SelectedTabPage = PaginaMyIxrirex.PaginaTAB
        Else
            PaginaMyIxrirex = New CMyIxrirex()
            ' A new page with an empty CTabella1 is refreshed at once. After a fresh login it is
            ' refreshed again once its tab exists, so it can refresh twice.
            If PaginaMyIxrirex.CTabella1.TabellaDati.Rows.Count = 0 Then
                PaginaMyIxrirex.Aggiorna()
            End If
            Dim tb As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.TabPages.Add
            PaginaMyIxrirex.PaginaTAB = tb
            PaginaMyIxrirex.Dock = System.Windows.Forms.DockStyle.Fill
            tb.Controls.Add(PaginaMyIxrirex)
            ContenitoreTAB.SelectedTabPage = tb
            ' aut is used only when the page is created; if the page already exists, a fresh login
            ' just reselects its tab.
            If aut Then
                PaginaMyIxrirex.Aggiorna()
            End If
        End If

    End Sub

    Private Sub NavButton14_ElementClick(sender As Object, e As NavElementEventArgs) Handles NavButton14.ElementClick
        ApriMyIxrirex()
    End Sub

    Private Sub NavButton12_ElementClick(sender As Object, e As NavElementEventArgs) Handles NavButton12.ElementClick
        ' Either OpzioniAdmin or OpzioniBase is enough here; ApriOpzioni then applies its own
        ' checks.
        If Not NT.Sistema.OpzioniAdmin And Not NT.Sistema.OpzioniBase Then
            VisualizzaErrore(NT.TR("NOPERMISTTOOPTIONS"))
            Exit Sub
        End If
        ApriOpzioni()
    End Sub

    Private Sub NavButton15_ElementClick(sender As Object, e As NavElementEventArgs) Handles NavButton15.ElementClick
        ' The store needs OpzioniAdmin; OpzioniBase alone is refused.
        If Not NT.Sistema.OpzioniAdmin Then
            VisualizzaErrore(NT.TR("NOPERMADDONS"))
            Exit Sub
        End If
        ApriPaginaStore()
    End Sub

    Private Sub NavButton4_ElementClick(sender As System.Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton4.ElementClick
        ApriNotifiche()
    End Sub

    Public Sub ApriReport()

        If Not SalvaPagineSpeciali(Errore) Then
            If Errore.CodiceErrore <> "E000" Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If
            Exit Sub
        End If

        DeselezionaVoce()
        If Not IsNothing(PaginaReport) Then
            ContenitoreTAB.SelectedTabPage = PaginaReport.PaginaTAB
        Else
            PaginaReport = New CElencoReport()
            ' On failure the field is cleared and the method exits before any tab is created.
            If PaginaReport.CaricaReport(Errore) = False Then
                PaginaReport = Nothing
                FM.VisualizzaErrore(Errore.MessaggioErrore)
                Exit Sub
            End If
            Dim tb As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.TabPages.Add

            PaginaReport.PaginaTAB = tb
            PaginaReport.Dock = System.Windows.Forms.DockStyle.Fill

            tb.Controls.Add(PaginaReport)
            ContenitoreTAB.SelectedTabPage = tb
        End If

    End Sub

    Private Sub NavButton13_ElementClick(sender As Object, e As NavElementEventArgs) Handles NavButton13.ElementClick
        ApriReport()
    End Sub

    ''' <summary>
    ''' NavButton6 is shown when any program action exists. That can be a classic script whose
    ''' fields 0 and 1 are "**" &amp; NomeProgramma and AzioneProgramma, a LUA script with the same
    ''' table name and type, or an external tool of type Program. Example: NomeProgramma "X" matches
    ''' "**X". These are the same tests NavButton6_ElementClick uses to fill its popup.
    ''' </summary>
    Public Sub VisualizzaPulsanteScript()
        Dim vis As Boolean = False
        For Each script In NT.Sistema.ElencoScript
            If script(0) = "**" & NomeProgramma And script(1) = CEditorScript.TipoScript.AzioneProgramma Then
                vis = True
                Exit For
            End If
        Next
        If Not vis Then
            For Each script In NT.Sistema.ElencoScriptLUA
                If script.NomeTabella = "**" & NomeProgramma And script.TipoScript = CEditorScript.TipoScript.AzioneProgramma Then

                    vis = True
                    Exit For

                End If
            Next
        End If
        If Not vis Then
            ' The dictionary keys are copied to a list before the loop; this loop has no early
            ' exit once a match is found.
            Dim eles As New List(Of String)(NT.Sistema.ListaToolEsterni.Keys)
            For Each tool In eles
                If NT.Sistema.ListaToolEsterni.Item(tool).Type = IToolE.ToolType.Program Then vis = True

            Next
        End If
        NavButton6.Visible = vis
    End Sub

    Private Sub FMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' GiraIcona is cleared first. The sync thread is interrupted and its reference dropped
        ' only if it is still alive.
        GiraIcona = False
        If Not IsNothing(TRDSYNC) Then
            If TRDSYNC.IsAlive Then
                TRDSYNC.Interrupt()
                TRDSYNC = Nothing
            End If
        End If

        ' Program scripts are indexed under "**" & NomeProgramma & "-28", e.g. "**X-28". The
        ' classic index holds a single IScript, while the LUA index holds a list that runs in
        ' order.
        If NT.Sistema.IndiceScript.ContainsKey("**" & NomeProgramma & "-" & CStr(28)) Then
            Dim sc As IScript = NT.Sistema.IndiceScript("**" & NomeProgramma & "-" & CStr(28))
            Dim r = sc.Execute(FM, NT, DB, Errore)
            ' Script failures are only displayed; e.Cancel is never set, so the form still closes.
            If r = False Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If

        End If

        If NT.Sistema.IndiceScriptLUA.ContainsKey("**" & NomeProgramma & "-" & CStr(28)) Then

            For Each script In NT.Sistema.IndiceScriptLUA("**" & NomeProgramma & "-" & CStr(28))
                If Not LUA.Esegui(script, Errore, True) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                End If
            Next

        End If
        ' NT.SalvaSettaggiMCP runs after the scripts, and NT.InformaChiusura is called last even
        ' if the save failed.
        Dim sal = NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore)
        If Not sal Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
        NT.InformaChiusura()
    End Sub

    ''' <summary>
    ''' Collects classic scripts, LUA scripts and Program tools with the same tests as
    ''' VisualizzaPulsanteScript. Menu entries are added in that order, each tagged with its command
    ''' and the script or tool object for PremoBottonePOP.
    ''' </summary>
    Private Sub NavButton6_ElementClick(sender As Object, e As NavElementEventArgs) Handles NavButton6.ElementClick

        Dim pos As Point = TileNavPane2.PointToClient(Cursor.Position)
        Dim ht As TileNavPaneHitInfo = TileNavPane2.ViewInfo.CalcHitInfo(pos)
        If ht.InButton Then
            Dim bounds As Rectangle = ht.ButtonInfo.Bounds
            FM.ResettaPopMenu()
            Dim scriptproglocali As New List(Of Object())
            For Each script In NT.Sistema.ElencoScript
                If script(0) = "**" & NomeProgramma And script(1) = CEditorScript.TipoScript.AzioneProgramma Then
                    scriptproglocali.Add(script)
                End If
            Next

            Dim scriptprogLUA As New List(Of CLUA.CScriptLUA)
            For Each script In NT.Sistema.ElencoScriptLUA
                If script.NomeTabella = "**" & NomeProgramma And script.TipoScript = CEditorScript.TipoScript.AzioneProgramma Then
                    scriptprogLUA.Add(script)
                End If
            Next

            Dim toolprog As New List(Of IToolE)
            Dim eles As New List(Of String)(NT.Sistema.ListaToolEsterni.Keys)

            For Each tool In eles
                If NT.Sistema.ListaToolEsterni.Item(tool).Type = IToolE.ToolType.Program Then toolprog.Add(NT.Sistema.ListaToolEsterni.Item(tool))
            Next

            If scriptproglocali.Count > 0 Or scriptprogLUA.Count > 0 Or toolprog.Count > 0 Then
                Dim elencomenu As New List(Of DevExpress.XtraBars.BarItem)
                For Each script In scriptproglocali
                    ' A classic script's menu label comes from its field 2.
                    Dim cm As BarItem = FM.AggiungiVocePopMenu(CStr(script(2)), {"SCRIPTAZIONEPROGRAMMA", script}, My.Resources.Resources.script32, True)
                    AddHandler cm.ItemClick, AddressOf PremoBottonePOP
                    elencomenu.Add(cm)
                Next
                For Each script In scriptprogLUA
                    Dim cm As BarItem = FM.AggiungiVocePopMenu(script.NomeScript, {"SCRIPTAZIONEPROGRAMMALUA", script}, My.Resources.Resources.wizard32, True)
                    AddHandler cm.ItemClick, AddressOf PremoBottonePOP
                    elencomenu.Add(cm)
                Next
                For Each script In toolprog
                    Dim cm As BarItem = FM.AggiungiVocePopMenu(script.ToolName, {"TOOLPROGRAMMA", script}, My.Resources.Resources.technical_wrench32, True)
                    AddHandler cm.ItemClick, AddressOf PremoBottonePOP
                    elencomenu.Add(cm)
                Next

            End If

            ' The popup is shown only when FM.BottoniMenuPop has entries, with the same anchor
            ' point as the "new item" menu.
            If FM.BottoniMenuPop.Count > 0 Then
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                Dim pp = TileNavPane2.PointToScreen(New Point(bounds.X, bounds.Height))
                FM.PM.ShowPopup(pp)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The command is read from the NavButton's Tag as an object array. "NUOVODLL" calls Add on the
    ''' external section named by arg(1), and reports failures through its own CError and Message
    ''' instead of Errore. "NUOVO" opens a new detail for the first non-deleted module that has a
    ''' TabellaDB and whose GUID matches arg(1). Any other tag does nothing.
    ''' </summary>
    Private Sub BottoneBarra(sender As Object, e As NavElementEventArgs)
        Dim arg() = CType(CType(sender, DevExpress.XtraBars.Navigation.NavButton).Tag, Object())
        Select Case arg(0)
            Case "NUOVODLL"
                Dim er As New CZenrerex.CError
                If Not NT.Sistema.ListaSezioniEsterne.Item(CStr(arg(1))).Add(er) Then
                    FM.VisualizzaErrore(er.Message)
                End If
            Case "NUOVO"
                For Each mod1 In Moduli
                    If Not IsNothing(mod1.TabellaDB) And Not mod1.Eliminato And mod1.GGUIDModulo = arg(1) Then
                        AggiungiDettaglio(sender, "", mod1, Nothing, Nothing, Errore)
                        Exit Sub
                    End If
                Next
        End Select
    End Sub


End Class
