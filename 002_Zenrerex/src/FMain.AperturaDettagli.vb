' Partial code of the main form that opens and switches the content shown in its tab container and
' in floating detail windows, and shows status messages in the bottom bar. A menu click goes to
' SelezioneVoceMenu, which first calls SalvaPagineSpeciali so the current page can save or cancel,
' then reuses or creates the tab for the chosen module. AggiungiDettaglio opens a record either
' docked through a schema (CaricaDettaglioSchema, then AggiungiDettaglioSchema) or in an
' FDettaglioA window (CaricaDettaglioMobile, then AggiungiDettaglioMobile). Both kinds get an
' entry under the lazily built MenuAperti group, and PremoVoceMenuAperti brings them back. The
' Visualizza methods share NavButton2, TileNavPane1 and Timer1.
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors

Partial Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Returns True when the selected page has nothing unsaved, or the user chose No, or the save
    ''' succeeded. It returns False when the user cancelled, when a save failed, or when an
    ''' exception occurred. Only the exception path sets E258. A cancel leaves errore as Reset left
    ''' it, so callers can tell a cancel from a failure by the error code.
    ''' </summary>
    Public Function SalvaPagineSpeciali(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' With no selected tab, or an empty one, there is nothing to save, so navigation may
            ' continue.
            If IsNothing(ContenitoreTAB.SelectedTabPage) Then Return True
            If ContenitoreTAB.SelectedTabPage.Controls.Count = 0 Then Return True
            ' Each page type is tested against Controls(0), so a hosted page must be the first
            ' control of its tab.
            If TypeOf ContenitoreTAB.SelectedTabPage.Controls(0) Is CEDettaglioMobile Then
                Dim PaginaDettaglio As CEDettaglioMobile = ContenitoreTAB.SelectedTabPage.Controls(0)
                If PaginaDettaglio.MODATT Then
                    ' Yes saves and continues, No continues without saving, and Annulla stops the
                    ' navigation.
                    Dim Risposta As FMessaggio.TipoMessaggio = MMain.NT.CBOX(NT.TR("SAVESCHEMA"), FMessaggio.TipoPulsanti.SINOAnnulla, FMessaggio.TipoIcona.Domanda)
                    If Risposta = FMessaggio.TipoMessaggio.Annulla Then
                        ' Deselects the menu entry after a cancel, so the menu does not point to a
                        ' module that was never opened.
                        Call DeselezionaVoce()
                        Return False
                    ElseIf Risposta = FMessaggio.TipoMessaggio.Si Then
                        If Not PaginaDettaglio.Salva(Errore) Then Return False
                    End If
                End If
            End If
            If TypeOf ContenitoreTAB.SelectedTabPage.Controls(0) Is CDashBoard Then
                Dim PaginaDash As CDashBoard = ContenitoreTAB.SelectedTabPage.Controls(0)
                ' Dashboards are saved for the current user with no prompt.
                PaginaDash.SalvaDashBoard(NT.Sistema.NomeUtente, True)
            End If
            If TypeOf ContenitoreTAB.SelectedTabPage.Controls(0) Is CEDettaglio Then
                Dim PaginaDettaglio As CEDettaglio = ContenitoreTAB.SelectedTabPage.Controls(0)
                If PaginaDettaglio.MODATT Then
                    Dim Risposta As FMessaggio.TipoMessaggio = MMain.NT.CBOX(NT.TR("SAVESCHEMA"), FMessaggio.TipoPulsanti.SINOAnnulla, FMessaggio.TipoIcona.Domanda)
                    If Risposta = FMessaggio.TipoMessaggio.Annulla Then
                        Call DeselezionaVoce()
                        Return False
                    ElseIf Risposta = FMessaggio.TipoMessaggio.Si Then
                        If Not PaginaDettaglio.Salva(Errore) Then Return False
                    End If
                End If
            End If
            'SALVATAGGIO OPZIONI
            If TypeOf ContenitoreTAB.SelectedTabPage.Controls(0) Is COpzioni Then
                PaginaOpzioni = ContenitoreTAB.SelectedTabPage.Controls(0)
                Dim Modificati As Boolean = False
                ' Changes are pending if the Info part or any single options panel is in edit
                ' mode; the loop stops at the first changed panel it finds.
                If PaginaOpzioni.Info.MODATT Then Modificati = True
                For Each PannelloOpzioni In PaginaOpzioni.PannelliOpzioni
                    If PannelloOpzioni.MODATT Then
                        Modificati = True
                        Exit For
                    End If
                Next
                If Modificati Then
                    Dim Risposta As FMessaggio.TipoMessaggio = MMain.NT.CBOX(NT.TR("SAVEOPTIONMOD"), FMessaggio.TipoPulsanti.SINOAnnulla, FMessaggio.TipoIcona.Domanda)
                    If Risposta = FMessaggio.TipoMessaggio.Annulla Then
                        Call DeselezionaVoce()
                        Return False
                    ElseIf Risposta = FMessaggio.TipoMessaggio.Si Then
                        ' Only the parts that are in edit mode are saved, Info first. The first
                        ' failure stops the sequence, so panels after it remain unsaved.
                        If PaginaOpzioni.Info.MODATT Then
                            If Not PaginaOpzioni.Info.Salva(Errore) Then Return False
                        End If
                        For Each PannelloOpzioni In PaginaOpzioni.PannelliOpzioni
                            If PannelloOpzioni.MODATT Then
                                If Not PannelloOpzioni.Salva(Errore) Then
                                    ' A panel save failure is shown here before returning False.
                                    MMain.FM.VisualizzaErrore(Errore.MessaggioErrore)
                                    Return False
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Errore.CodiceErrore = "E258"
            Errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Sub PremoVoceMenu(ByVal sender As Object, ByVal e As EventArgs)
        ' The menu element's Tag holds the CVoceMenu it was built for.
        Dim Voce As DevExpress.XtraBars.Navigation.AccordionControlElement = sender
        Call SelezioneVoceMenu(Voce.Tag)
    End Sub

    Public Sub SelezioneVoceMenu(Voce As CVoceMenu)
        Me.Cursor = Cursors.WaitCursor
        ' The check against E000 lets a user cancel pass silently, while real save errors are
        ' shown. The wait cursor is reset on both paths.
        If Not SalvaPagineSpeciali(Errore) Then
            If Errore.CodiceErrore <> "E000" Then
                MMain.FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        AccordionControl1.BeginUpdate()
        For Each VoceDoc In VociMenu
            ' The whole list is scanned by Equals, so every entry equal to Voce is processed, not
            ' just the first.
            If VoceDoc.Equals(Voce) Then
                ' The menu selection moves only for entries whose archive number or bin value is
                ' non-zero. Or evaluates both sides.
                If VoceDoc.NumeroArchivio <> 0 Or VoceDoc.Cestino <> 0 Then
                    AccordionControl1.SelectedElement = VoceDoc.Voce
                End If
                'CERCO GIA' APERTA
                VoceMenuAttuale = VoceDoc.Voce
                Dim TROVATO As Boolean = False
                For Each TabPagina As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                    ' Tabs with no controls are skipped here.
                    If TabPagina.Controls.Count = 0 Then Continue For
                    Dim Pagina As Control = TabPagina.Controls(0)
                    If TypeOf Pagina Is IPagina Then
                        Dim PaginaIPagina As IPagina = Pagina
                        ' IPagina pages are matched by module, not by menu entry. A second entry
                        ' for the same module therefore reuses the existing tab, and that tab's
                        ' VoceMenu is switched to the clicked entry.
                        If PaginaIPagina.VoceMenu.Modulo.Equals(VoceDoc.Modulo) Then
                            PaginaIPagina.VoceMenu = VoceDoc
                            ContenitoreTAB.SelectedTabPage = TabPagina
                            TROVATO = True
                            Exit For
                        End If
                    Else
                        ' Pages that do not implement IPagina, such as external DLL panels, are
                        ' recognised by the table name stored in the tab Tag at creation.
                        If Not IsNothing(TabPagina.Tag) Then
                            If TabPagina.Tag = VoceDoc.Modulo.NomeTabella Then
                                ContenitoreTAB.SelectedTabPage = TabPagina
                                TROVATO = True
                                Exit For
                            End If
                        End If
                    End If
                Next
                If Not TROVATO Then
                    'LO CREO
                    Dim NuovaPagina As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.TabPages.Add
                    ' DLL modules are matched to an external section by table name with its first
                    ' two characters removed, ignoring case. For example, a NomeTabella of
                    ' "XXOrders" matches a SectionName of "orders". If nothing matches, the new
                    ' tab stays empty, has no Tag, and is still selected.
                    If VoceDoc.Modulo.TipoModulo = CDati.TipoModulo.DLL Then
                        Dim ListaCompleta As List(Of String) = (New List(Of String)(NT.Sistema.ListaSezioniEsterne.Keys))
                        For Each k As String In ListaCompleta
                            If UCase(NT.Sistema.ListaSezioniEsterne(k).SectionName) = UCase(Mid(VoceDoc.Modulo.NomeTabella, 3)) Then
                                Dim Pannello As Control = NT.Sistema.ListaSezioniEsterne(k).Panel
                                Dim ERR As New CZenrerex.CError
                                ' An initialisation failure is only reported; the panel is still
                                ' added to the tab.
                                If Not NT.Sistema.ListaSezioniEsterne(k).Initialize(ERR) Then
                                    MMain.FM.VisualizzaErrore(ERR.Message)
                                End If
                                Pannello.Margin = New Padding(0)
                                NuovaPagina.Controls.Add(Pannello)
                                ' This Tag value is what lets the matching at the Tag comparison
                                ' above find the tab again on the next click.
                                NuovaPagina.Tag = VoceDoc.Modulo.NomeTabella
                                Pannello.Dock = DockStyle.Fill
                                Exit For
                            End If
                        Next
                    ElseIf VoceDoc.Modulo.TipoModulo = CDati.TipoModulo.DashBoard Then
                        'MODULO DASHBOARD
                        Dim NuovoPannello As New CDashBoard()
                        NuovoPannello.VoceMenu = VoceDoc
                        NuovoPannello.TipoModulo = VoceDoc.Modulo.TipoModulo
                        NuovoPannello.Dock = DockStyle.Fill
                        NuovaPagina.Controls.Add(NuovoPannello)
                        ' PaginaTAB is assigned after the panel is added to the page, so the panel
                        ' can refer back to its own tab.
                        NuovoPannello.PaginaTAB = NuovaPagina
                    ElseIf VoceDoc.Modulo.TipoModulo = CDati.TipoModulo.Benvenuto Then
                        'MODULO BENVENUTO
                        Dim NuovoPannello As New CBenvenuto()
                        NuovoPannello.VoceMenu = VoceDoc
                        NuovoPannello.TipoModulo = VoceDoc.Modulo.TipoModulo
                        NuovoPannello.Dock = DockStyle.Fill
                        NuovaPagina.Controls.Add(NuovoPannello)
                        NuovoPannello.PaginaTAB = NuovaPagina
                    Else
                        'MODULO ANAGRAFICA
                        Dim NuovoPannello As New CAnagrafica()
                        NuovoPannello.VoceMenu = VoceDoc
                        NuovoPannello.TipoModulo = VoceDoc.Modulo.TipoModulo
                        NuovoPannello.Dock = DockStyle.Fill
                        NuovaPagina.Controls.Add(NuovoPannello)
                        ' Only Tabella modules open as editable; every other kind of anagrafica is
                        ' read-only.
                        If VoceDoc.Modulo.TipoModulo = CDati.TipoModulo.Tabella Then
                            NuovoPannello.Editabile = True
                        Else
                            NuovoPannello.Editabile = False
                        End If
                        NuovoPannello.PaginaTAB = NuovaPagina
                    End If
                    ' A newly created page is always selected. An existing page was already
                    ' selected in the search loop.
                    ContenitoreTAB.SelectedTabPage = NuovaPagina
                End If
            End If
        Next
        AccordionControl1.EndUpdate()
        Me.Cursor = Cursors.Default
    End Sub

    Public Sub CreaMenuAperti()
        ' The group is created only once, and every later open detail is added under it.
        If IsNothing(MenuAperti) Then
            ' BeginUpdate and EndUpdate group the element's setup so the accordion redraws only
            ' once.
            AccordionControl1.BeginUpdate()
            MenuAperti = New DevExpress.XtraBars.Navigation.AccordionControlElement
            MenuAperti.Appearance.Normal.BackColor = Color.ForestGreen
            MenuAperti.Appearance.Hovered.BackColor = Color.ForestGreen
            MenuAperti.Appearance.Pressed.BackColor = Color.ForestGreen
            MenuAperti.Appearance.Normal.Font = New Font("Calibri", 11)
            MenuAperti.Appearance.Hovered.Font = New Font("Calibri", 11)
            MenuAperti.Appearance.Pressed.Font = New Font("Calibri", 11)
            MenuAperti.Text = NT.TR("OPENCARDS")
            MenuAperti.Expanded = True
            AccordionControl1.Elements.Add(MenuAperti)
            MenuAperti.Expanded = True
            AccordionControl1.EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Returns the existing or newly opened detail. If GGUID is non-empty and a detail for the same
    ''' table and GGUID is already open, docked or floating, that detail is brought to front and
    ''' returned instead of opening a second one.
    ''' </summary>
    Public Function AggiungiDettaglio(Sender As Object, GGUID As String, Modulo As CDati.CModulo, TabPartenza As DevExpress.XtraTab.XtraTabPage, Oggetto As Object, ByRef errore As CPocketSell.CErrore) As IDettaglio
        errore.Reset()
        Try
            ' An empty GGUID skips the duplicate search, so every call with an empty GGUID opens a
            ' new detail.
            If GGUID <> "" Then
                For Each TabPagina As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                    If TabPagina.Controls.Count > 0 Then
                        If TypeOf TabPagina.Controls(0) Is IDettaglio Then
                            Dim CDettaglio As IDettaglio = TabPagina.Controls(0)
                            If CDettaglio.TabellaDB.NomeTabella = Modulo.NomeTabella And
                            CDettaglio.GGUID = GGUID Then
                                ContenitoreTAB.SelectedTabPage = TabPagina
                                Return CDettaglio
                            End If
                        End If
                    End If
                Next
                'VEDO SE E' STATO IMMESSO DA UN FORM MOBILE
                For Each FormM As FDettaglioA In MMain.FormAttivi
                    Dim CDettaglio As CDettaglioMobile = FormM.Controls(0)
                    If CDettaglio.TabellaDB.NomeTabella = Modulo.NomeTabella And
                    CDettaglio.GGUID = GGUID Then
                        FormM.Activate()
                        Return CDettaglio
                    End If
                Next
            End If
            ' Each schema row is an object array. Element 2 is passed to NT.NPER as the filter,
            ' element 0 is the schema id passed on to the loader, and element 1 is the caption
            ' shown in the chooser.
            Dim ListaSchemi As List(Of Object()) = NT.Sistema.ElencoSchemi(Modulo.NomeTabella)
            Dim AprireDirettamente As Boolean = False
            ' With no schemas, or none that pass the NPER filter, the record opens in a floating
            ' window without a schema.
            If ListaSchemi.Count = 0 Then
                AprireDirettamente = True
            Else
                Dim ListaSchemiIngresso As New List(Of Object())
                For Each Schema In ListaSchemi
                    If NT.NPER(Schema(2)) Then
                        ListaSchemiIngresso.Add(Schema)
                    End If
                Next
                If ListaSchemiIngresso.Count = 0 Then
                    AprireDirettamente = True
                Else
                    ' With exactly one usable schema, the current page is given the chance to save
                    ' first, and the record then opens docked. Callers still receive Nothing on
                    ' this path, because only the floating-window path returns the created detail.
                    If ListaSchemiIngresso.Count = 1 Then
                        'SALVO EVENTUALE MODIFICA RIFERIMENTO MODULI AFFIANCATI
                        If Not SalvaPagineSpeciali(errore) Then
                            If errore.CodiceErrore <> "E000" Then
                            End If
                            Return Nothing
                        End If
                        Dim CDettaglioD As CDettaglio = AggiungiDettaglioSchema(Modulo.NomeTabella, GGUID, ListaSchemiIngresso(0)(0), errore)
                        If Not IsNothing(CDettaglioD) Then
                            ' TabPartenza is stored on the detail as its previous tab.
                            If Not AggiungiDettaglioSchema(CDettaglioD, TabPartenza, errore) Then
                                Return Nothing
                            End If
                        Else
                            'errore
                            Return Nothing
                        End If
                    Else
                        ' With several schemas, the popup menu is rebuilt at the mouse position
                        ' with one item per schema. Each item carries {"APRISCHEMA", schema row,
                        ' module, start tab, GGUID, object}, so PremoBottonePOP can open the
                        ' chosen one. No detail exists yet, so the function returns Nothing.
                        MMain.FM.ResettaPopMenu()
                        MMain.FM.AggiungiTestoPopMenu("Apri con", My.Resources.Resources.folder232, True)
                        For Each Schema In ListaSchemiIngresso
                            AddHandler MMain.FM.AggiungiVocePopMenu(Schema(1), {"APRISCHEMA", Schema, Modulo, TabPartenza, GGUID, Oggetto}, My.Resources.Resources.cms32, True).ItemClick, AddressOf PremoBottonePOP
                        Next
                        MMain.FM.PM.AddItems(MMain.FM.BottoniMenuPop.ToArray)
                        MMain.FM.PM.ShowPopup(Control.MousePosition)
                        Return Nothing
                    End If
                End If
            End If

            If AprireDirettamente Then
                ' The string overload builds the unattached detail, and the overload taking the
                ' detail then adds its menu entry and window.
                Dim CDettaglioM As CDettaglioMobile = AggiungiDettaglioMobile(Modulo.NomeTabella, GGUID, errore)
                If Not IsNothing(CDettaglioM) Then
                    If Not AggiungiDettaglioMobile(CDettaglioM, errore) Then
                        Return Nothing
                    End If
                Else
                    'errore
                    Return Nothing
                End If
                Return CDettaglioM
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E101"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Only creates the detail control and sets its table, schema and record ids. It is not placed
    ''' anywhere. On an exception it records E259 and returns Nothing.
    ''' </summary>
    Public Function CaricaDettaglioSchema(NomeTabella As String, GGUID As String, GGUIDSchema As String, ByRef errore As CPocketSell.CErrore) As CDettaglio
        errore.Reset()
        Try
            Dim CDettaglio As New CDettaglio()
            CDettaglio.TabellaDB = DB.CreaCTabellaDB(NT.Sistema, NomeTabella)
            CDettaglio.GGUIDSchema = GGUIDSchema
            CDettaglio.GGUID = GGUID
            Return CDettaglio
        Catch ex As Exception
            errore.CodiceErrore = "E259"
            errore.MessaggioErrore = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Docks an already loaded detail in a new tab and registers an entry for it under MenuAperti.
    ''' CreaMenuAperti must run first, because the entry is added to that group.
    ''' </summary>
    Public Function AggiungiDettaglioSchema(Dettaglio As CDettaglio, TabPartenza As DevExpress.XtraTab.XtraTabPage, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            CreaMenuAperti()
            Dim NuovaPagina As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.TabPages.Add
            Dettaglio.PaginaTAB = NuovaPagina
            Dettaglio.TABPrecedente = TabPartenza
            Dettaglio.Dock = DockStyle.Fill
            NuovaPagina.Controls.Add(Dettaglio)
            ' The entry's Tag holds the detail itself, which is how PremoVoceMenuAperti finds the
            ' tab to show when the entry is clicked.
            Dim NuovaVoce As DevExpress.XtraBars.Navigation.AccordionControlElement = MenuAperti.Elements.Add
            Dim ContextButton1 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
            ContextButton1.Glyph = My.Resources.Resources.close24
            ' The close context button is identified by the Tag value 99.
            ContextButton1.Tag = 99
            NuovaVoce.ContextButtons.Add(ContextButton1)
            NuovaVoce.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
            NuovaVoce.Tag = Dettaglio
            ' The new entry becomes both the selected accordion element and VoceMenuAttuale, and
            ' its tab is selected last.
            AccordionControl1.SelectedElement = NuovaVoce
            Dettaglio.VoceMenu = NuovaVoce
            Dettaglio.VoceMenu.Image = Dettaglio.IconaBianca
            Dettaglio.Etichetta = Dettaglio.Etichetta
            AddHandler NuovaVoce.Click, AddressOf PremoVoceMenuAperti
            VoceMenuAttuale = NuovaVoce
            ContenitoreTAB.SelectedTabPage = NuovaPagina
            Return True
        Catch ex As Exception
            errore.CodiceErrore = "E260"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the icon of the first non-dashboard module with this table name. If that module has
    ''' no icon, the search stops and Nothing is returned, even if a later module with the same name
    ''' has one. And evaluates both conditions.
    ''' </summary>
    Public Function TrovaIconaBianca(NomeTabella As String) As Image
        For Each d In Moduli
            If d.NomeTabella = NomeTabella And (d.TipoModulo <> CDati.TipoModulo.DashBoard) Then
                If Not IsNothing(d.IconaBianca) Then
                    Return d.IconaBianca
                End If
                Exit For
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads a schema detail and attaches the module icon. On failure it returns Nothing, with
    ''' errore set either by CaricaDettaglioSchema or by E261 here.
    ''' </summary>
    Public Function AggiungiDettaglioSchema(NomeTabella As String, GGUID As String, GGUIDSchema As String, ByRef errore As CPocketSell.CErrore) As IDettaglio
        errore.Reset()
        Try
            Dim CDettaglio As CDettaglio
            CDettaglio = CaricaDettaglioSchema(NomeTabella, GGUID, GGUIDSchema, errore)
            If IsNothing(CDettaglio) Then
                Return Nothing
            Else
                CDettaglio.IconaBianca = TrovaIconaBianca(NomeTabella)
                Return CDettaglio

            End If
        Catch ex As Exception
            errore.CodiceErrore = "E261"
            errore.MessaggioErrore = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Floating counterpart of CaricaDettaglioSchema with no schema id. It returns Nothing with
    ''' E262 on an exception.
    ''' </summary>
    Public Function CaricaDettaglioMobile(NomeTabella As String, GGUID As String, ByRef errore As CPocketSell.CErrore) As CDettaglioMobile
        errore.Reset()
        Try
            Dim CDettaglio As New CDettaglioMobile()
            CDettaglio.TabellaDB = DB.CreaCTabellaDB(NT.Sistema, NomeTabella)
            CDettaglio.GGUID = GGUID
            Return CDettaglio
        Catch ex As Exception
            errore.CodiceErrore = "E262"
            errore.MessaggioErrore = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers the detail under MenuAperti the same way as the docked version, but hosts it in a
    ''' new FDettaglioA window instead of a tab. PaginaTAB stays unset, so clicking the entry only
    ''' restores and focuses FORMD.
    ''' </summary>
    Public Function AggiungiDettaglioMobile(Dettaglio As CDettaglioMobile, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            CreaMenuAperti()
            Dim NuovaVoce As DevExpress.XtraBars.Navigation.AccordionControlElement = MenuAperti.Elements.Add
            Dim ContextButton1 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
            ContextButton1.Glyph = My.Resources.Resources.close24
            ContextButton1.Tag = 99
            NuovaVoce.ContextButtons.Add(ContextButton1)
            NuovaVoce.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
            NuovaVoce.Tag = Dettaglio
            AccordionControl1.SelectedElement = NuovaVoce
            Dettaglio.VoceMenu = NuovaVoce
            Dettaglio.VoceMenu.Image = Dettaglio.IconaBianca
            AddHandler NuovaVoce.Click, AddressOf PremoVoceMenuAperti
            VoceMenuAttuale = NuovaVoce
            ' The window receives the detail's table name and is shown non-modally, so several
            ' records can stay open side by side.
            Dim NuovaForm As New FDettaglioA(Dettaglio.NomeTabella)
            NuovaForm.Controls.Add(Dettaglio)
            Dettaglio.Aggancio = DockStyle.Fill
            ' FORMD links the detail back to its window, which PremoVoceMenuAperti needs in order
            ' to restore the window.
            Dettaglio.FORMD = NuovaForm
            Dettaglio.Etichetta = Dettaglio.Etichetta
            NuovaForm.Show()
        Catch ex As Exception
            errore.CodiceErrore = "E263"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Floating counterpart of the string overload of AggiungiDettaglioSchema. It returns Nothing
    ''' with E264 on an exception.
    ''' </summary>
    Public Function AggiungiDettaglioMobile(NomeTabella As String, GGUID As String, ByRef errore As CPocketSell.CErrore) As IDettaglio
        errore.Reset()
        Try
            Dim CDettaglio As CDettaglioMobile
            CDettaglio = CaricaDettaglioMobile(NomeTabella, GGUID, errore)
            If IsNothing(CDettaglio) Then
                Return Nothing
            Else
                CDettaglio.IconaBianca = TrovaIconaBianca(NomeTabella)
                Return CDettaglio
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E264"
            errore.MessaggioErrore = ex.Message
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' A detail can have a tab, a window, or both. The tab is selected first, then a minimised
    ''' window is restored before it is focused.
    ''' </summary>
    Public Sub PremoVoceMenuAperti(ByVal sender As Object, ByVal e As EventArgs)
        Dim Voce As DevExpress.XtraBars.Navigation.AccordionControlElement = sender
        Dim CPagina As IDettaglio = Voce.Tag
        If Not IsNothing(CPagina.PaginaTAB) Then ContenitoreTAB.SelectedTabPage = CPagina.PaginaTAB
        If Not IsNothing(CPagina.FORMD) Then
            If CPagina.FORMD.WindowState = FormWindowState.Minimized Then
                CPagina.FORMD.WindowState = FormWindowState.Normal
            End If
            CPagina.FORMD.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Empty messages are ignored. Stopping and restarting Timer1 makes each new message restart
    ''' the timer interval.
    ''' </summary>
    Public Sub VisualizzaWarning(Messaggio As String)
        If Messaggio <> "" Then
            If Timer1.Enabled Then Timer1.Stop()
            NavButton2.Caption = Messaggio
            TileNavPane1.BeginUpdate()
            ' Orange marks a warning, red an error and green a confirmation. VisualizzaNormale
            ' restores the default colour.
            TileNavPane1.Appearance.BackColor = Color.DarkOrange
            TileNavPane1.EndUpdate()
            TileNavPane1.Refresh()
            Timer1.Start()
        End If
    End Sub

    Public Sub VisualizzaErrore(Messaggio As String)
        ' When called from a worker thread, the call is marshalled to the main form's thread
        ' through the CallBackVisualizzaErrore delegate and runs again there.
        If MMain.FM.InvokeRequired Then
            Dim d As New CallBackVisualizzaErrore(AddressOf VisualizzaErrore)
            MMain.FM.Invoke(d, New Object() {Messaggio})
        Else
            Me.Cursor = Cursors.Default
            ' Messages that contain both "cross-thread" and "memoedit1", ignoring case, are
            ' neither logged nor shown. All other non-empty messages are written to the error log
            ' before being displayed.
            If Not (InStr(Messaggio.ToLower, "cross-thread") > 0 And InStr(Messaggio.ToLower, "memoedit1") > 0) Then
                If Messaggio <> "" Then
                    If Timer1.Enabled Then Timer1.Stop()
                    MMain.ScriviErrorLog(Messaggio)
                    NavButton2.Caption = Messaggio
                    TileNavPane1.BeginUpdate()
                    TileNavPane1.Appearance.BackColor = Color.IndianRed
                    TileNavPane1.EndUpdate()
                    TileNavPane1.Refresh()
                    Timer1.Start()
                End If
            End If
        End If
    End Sub

    Public Sub VisualizzaConferma(Messaggio As String)
        If Messaggio <> "" Then
            If Timer1.Enabled Then Timer1.Stop()
            NavButton2.Caption = Messaggio
            TileNavPane1.BeginUpdate()
            TileNavPane1.Appearance.BackColor = Color.ForestGreen
            TileNavPane1.EndUpdate()
            TileNavPane1.Refresh()
            Timer1.Start()
        End If
    End Sub

    ''' <summary>
    ''' Resets the bar to the translated READY caption and an explicit opaque background colour. It
    ''' leaves Timer1 as it is.
    ''' </summary>
    Public Sub VisualizzaNormale()
        NavButton2.Caption = NT.TR("READY")
        TileNavPane1.Appearance.BackColor = Color.FromArgb(255, 70, 73, 88)
    End Sub

End Class
