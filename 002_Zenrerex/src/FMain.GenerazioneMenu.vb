' Rebuilds the main form's navigation from the database: it closes tab pages, rebuilds the
' quick-add buttons on the bottom pane, and rebuilds the accordion menu, giving each menu entry
' the SQL it will run. GeneraMenu works in a fixed order. It clears tabs and cached side pages,
' adds the database header, and reads so_forms into module objects. It then checks that at least
' one module survives and creates one menu entry per surviving module, with archive and garbage
' sub-entries taken from so_archives. It shares state with the rest of FMain through the Moduli
' and VociMenu lists, EtichettaDB and the cached page fields, and it finishes by passing the first
' entry to PremoVoceMenu. Failures come back as a False return with details in errore, and every
' exit after BeginUpdate calls EndUpdate.
Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Funzioni e Sub"
    ''' <summary>
    ''' Returns True on success, and also when no module is visible and a placeholder page is shown.
    ''' It returns False with errore filled when a table definition can't be loaded or an exception
    ''' is raised. With ChiudiTutto False, tab pages hosting a COpzioni control are kept and the
    ''' last one found is reselected at the end; with True every page is closed.
    ''' </summary>
    Public Function GeneraMenu(ChiudiTutto As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean

        ' Clears any code or message left from an earlier call, so a caller that reuses the same
        ' error object sees only this run's outcome.
        errore.Reset()

        ' True only between BeginUpdate and the matching EndUpdate, so the Catch block ends the
        ' update only when one is still pending.
        Dim aggiornamentoAperto As Boolean = False

        Try
            CercoMessaggio = True

            NavButton4.Visible = MMain.NT.VersionePro Or MMain.NT.SuperU
            NavButton16.Visible = MMain.NT.SuperU

            VisualizzaPulsanteScript()

            ' The quick-add buttons are created again from the so_forms rows below; clearing first
            ' keeps repeated calls from stacking duplicates.
            TileNavPane4.Buttons.Clear()

            ' Suspends accordion repainting while all elements are removed and re-added; each
            ' later exit path calls EndUpdate to match.
            AccordionControl1.BeginUpdate()
            aggiornamentoAperto = True

            AccordionControl1.Elements.Clear()

            'chiusura Pagine aperte tabulatore, totale o lasciamo il registro
            Dim daCancellare As Boolean = True
            Dim Pagineopzioni As DevExpress.XtraTab.XtraTabPage = Nothing

            ' Each pass removes at most one page and then restarts the For Each, because removing
            ' from TabPages while enumerating it would break the enumeration; the loop ends after
            ' a pass that removes nothing. Example with pages [Options, A, B] and ChiudiTutto
            ' False: pass one records Options and removes A, pass two removes B, pass three
            ' removes nothing and ends.
            Do While daCancellare = True
                daCancellare = False

                For Each tb As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
                    If ChiudiTutto = False Then
                        ' Only the first hosted control decides whether a page survives a partial
                        ' close; a surviving page is remembered so it can be reselected after the
                        ' rebuild.
                        If TypeOf tb.Controls(0) Is COpzioni = False Then
                            ' The hosted control is disposed before its page is detached, so its
                            ' resources are released rather than just unparented.
                            tb.Controls(0).Dispose()
                            tb.Controls.Clear()
                            ContenitoreTAB.TabPages.Remove(tb)
                            daCancellare = True
                            Exit For
                        Else
                            Pagineopzioni = tb
                        End If
                    Else
                        'chiudi tutto
                        If tb.Controls.Count > 0 Then
                            ' On a full close a page with no controls is still removed; only the
                            ' dispose step depends on Count.
                            tb.Controls(0).Dispose()
                            tb.Controls.Clear()
                        End If
                        ContenitoreTAB.TabPages.Remove(tb)
                        daCancellare = True
                        Exit For
                    End If
                Next
            Loop

            ' The cached options page field is a separate variable from the local Pagineopzioni,
            ' and it is disposed only on a full close.
            If ChiudiTutto AndAlso IsNothing(PaginaOpzioni) = False Then
                PaginaOpzioni.Dispose()
                PaginaOpzioni = Nothing
            End If

            ' The report, MyIxrirex and store pages are disposed on every rebuild, whatever
            ' ChiudiTutto says.
            If IsNothing(PaginaReport) = False Then
                PaginaReport.Dispose()
                PaginaReport = Nothing
            End If

            If IsNothing(PaginaMyIxrirex) = False Then
                PaginaMyIxrirex.Dispose()
                PaginaMyIxrirex = Nothing
            End If
            If IsNothing(PaginaStore) = False Then
                PaginaStore.Dispose()
                PaginaStore = Nothing
            End If
            ' The database header is added first, so every module entry and group created later
            ' sits below it; its colors and text come from the system settings.
            EtichettaDB = AccordionControl1.Elements.Add
            EtichettaDB.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
            EtichettaDB.Appearance.Normal.Font = New Font("Calibri", 11, FontStyle.Bold)
            EtichettaDB.Appearance.Hovered.Font = New Font("Calibri", 11, FontStyle.Bold)
            EtichettaDB.Appearance.Pressed.Font = New Font("Calibri", 11, FontStyle.Bold)

            EtichettaDB.Appearance.Normal.BackColor = MMain.NT.Sistema.ColoreSfondoFasciaDB
            EtichettaDB.Appearance.Hovered.BackColor = MMain.NT.Sistema.ColoreSfondoFasciaDB
            EtichettaDB.Appearance.Pressed.BackColor = MMain.NT.Sistema.ColoreSfondoFasciaDB

            EtichettaDB.ImageLayoutMode = DevExpress.XtraBars.Navigation.ImageLayoutMode.OriginalSize

            EtichettaDB.Appearance.Normal.ForeColor = MMain.NT.Sistema.ColoreTestoFasciaDB
            EtichettaDB.Appearance.Hovered.ForeColor = MMain.NT.Sistema.ColoreTestoFasciaDB
            EtichettaDB.Appearance.Pressed.ForeColor = MMain.NT.Sistema.ColoreTestoFasciaDB

            EtichettaDB.Text = NT.Sistema.Etichetta

            ' A context button with a database glyph is attached to the header but starts hidden.
            Dim contextb As New DevExpress.XtraBars.Navigation.AccordionContextButton
            contextb.Glyph = My.Resources.Resources.databasew24
            contextb.Tag = 2
            contextb.Visibility = DevExpress.Utils.ContextItemVisibility.Hidden
            EtichettaDB.ContextButtons.Add(contextb)

            ' Only form definitions with eli=0 are read, ordered by ind, so the menu follows the
            ' ind column.
            Dim dttable As DataTable = MMain.NT.Sistema.Tabella(
               "Select * FROM so_forms WHERE eli=0 ORDER by ind")

            ' Moduli and VociMenu are form-level lists that other members read; clearing them here
            ' makes every call a full rebuild rather than an append.
            Moduli.Clear()
            VociMenu.Clear()
            Dim VoceIniziale As CVoceMenu = Nothing

            Dim HoAlmenoUnModulo As Boolean = False

            ' Group name to accordion group element. Keys are registered with Nothing in the first
            ' pass, and the element is created only in the second pass when a surviving module
            ' needs it, so a group whose modules were all dropped never appears.
            Dim elementi As New Dictionary(Of String, DevExpress.XtraBars.Navigation.AccordionControlElement)

            ' The welcome module gets a fixed GGUID instead of one from so_forms and is added
            ' before any row, so it becomes the first menu entry; it counts as a module even
            ' though it has no table.
            If MMain.NT.Sistema.VediBenvenuto AndAlso IsBenvenutoCompilato() Then
                Dim c As New CDati.CModulo
                c.GGUIDModulo = "00000"
                c.TipoModulo = CDati.TipoModulo.Benvenuto
                Moduli.Add(c)
                HoAlmenoUnModulo = True
            End If


            ' Holds "tablename-formtype" keys of rows already accepted. A later row with the same
            ' key is dropped unless it is a dashboard or DLL row, e.g. a second row for table
            ' "orders" with the same formtype is skipped.
            Dim listadlls As New List(Of String)
            Dim hodlladisplayeble As Boolean = False

            For Each row As DataRow In dttable.Rows
                ' Rows of type Nessuno are ignored entirely; every other row starts out
                ' displayable, subject to the checks below.
                If row.RowState <> DataRowState.Deleted AndAlso row("formtype") <> CDati.TipoModulo.Nessuno Then
                    hodlladisplayeble = True
                    If (row("formtype") <> CDati.TipoModulo.DashBoard And row("formtype") <> CDati.TipoModulo.DLL) AndAlso listadlls.Contains(row("tablename") & "-" & row("formtype")) Then
                        hodlladisplayeble = False
                    End If
                    Dim chiaveesterna As String = ""
                    ' A DLL row is displayable only if an external section's SectionName matches
                    ' the table name from its third character on, ignoring case: tablename
                    ' "X_orders" is compared as "ORDERS" against the upper-cased section name.
                    If row("formtype") = CDati.TipoModulo.DLL Then
                        hodlladisplayeble = False
                        Dim lista As New List(Of String)(NT.Sistema.ListaSezioniEsterne.Keys)
                        For Each dllname As String In lista
                            If UCase(MMain.NT.Sistema.ListaSezioniEsterne(dllname).SectionName) = UCase(Mid(row("tablename"), 3)) Then
                                chiaveesterna = dllname
                                hodlladisplayeble = True
                                Exit For
                            End If
                        Next
                    End If
                    ' A row becomes a module only if NPER accepts its displayable value, bit 1 of
                    ' clienttype is set, and the duplicate and DLL checks passed: clienttype 3
                    ' gives 3 And 1 = 1 and passes, while clienttype 2 gives 0 and is skipped.
                    If NT.NPER(row("displayable")) And (row("clienttype") And 1) And hodlladisplayeble Then

                        ' An empty formgroup means a top-level entry; the first row naming a group
                        ' registers its key.
                        If row("formgroup") <> "" AndAlso elementi.ContainsKey(row("formgroup")) = False Then
                            elementi.Add(row("formgroup"), Nothing)
                        End If

                        Dim c As New CDati.CModulo
                        c.GGUIDModulo = row("gguid")
                        c.NomeTabella = row("tablename")
                        c.Visualizzabile = row("displayable")
                        c.EtichettaModulo = row("formlabel")
                        c.Gruppo = row("formgroup")
                        ' An ungrouped row with icon 0 gets no white icon, which also makes its
                        ' bar button keep a text caption instead of a glyph; otherwise entry 1 of
                        ' the icon table is used as the white icon and entry 2 as the black one.
                        If c.Gruppo = "" And row("formicon") = 0 Then
                            c.IconaBianca = Nothing
                        Else
                            c.IconaBianca = MMain.DB.TipiIconeMenu(row("formicon").ToString)(1)
                        End If

                        c.IconaNera = MMain.DB.TipiIconeMenu(row("formicon").ToString)(2)

                        ' The param column is JSON; when it deserializes to Nothing, an empty
                        ' dictionary takes its place so later ContainsKey and Add calls have an
                        ' object to work on.
                        c.Parametri = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(row("param"))


                        If IsNothing(c.Parametri) Then
                            c.Parametri = New Dictionary(Of String, Object)
                            Dim rawvalue As String = Newtonsoft.Json.JsonConvert.SerializeObject(c.Parametri)
                            c.Parametri = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(rawvalue)
                        End If

                        c.TipoClient = row("clienttype")

                        c.TipoModulo = CInt(row("formtype"))
                        c.Indice = CInt(row("ind"))

                        ' Only table modules (not welcome, DLL or dashboard) that name a table
                        ' load its definition. A load failure aborts the whole rebuild with
                        ' PROBLEMREADDATATABLE plus the table name, after ending the accordion
                        ' update. A table that NPER rejects as not visible marks the module
                        ' Eliminato, but the module is still added to Moduli.
                        If c.TipoModulo <> CDati.TipoModulo.Benvenuto And c.TipoModulo <> CDati.TipoModulo.DLL Then

                            If c.TipoModulo <> CDati.TipoModulo.DashBoard Then

                                If c.NomeTabella <> "" Then
                                    c.TabellaDB = MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, c.NomeTabella)
                                    If IsNothing(c.TabellaDB) Then
                                        errore.MessaggioErrore = MMain.NT.TR("PROBLEMREADDATATABLE") & " " & c.NomeTabella
                                        AccordionControl1.EndUpdate()
                                        Return False
                                    Else
                                        If MMain.NT.NPER(c.TabellaDB.Visualizzabile) = False Then
                                            c.Eliminato = True
                                        End If

                                    End If
                                End If
                            End If

                        End If

                        ' Table modules flagged barbutton=1 and not eliminated get a quick-add
                        ' button. With a white icon the button becomes icon-only and
                        ' right-aligned, with the label moved into a tooltip.
                        If row("barbutton") = 1 And c.TipoModulo <> CDati.TipoModulo.DashBoard And c.TipoModulo <> CDati.TipoModulo.DLL And c.TipoModulo <> CDati.TipoModulo.Benvenuto And c.Eliminato = False Then

                            Dim Bottone As New DevExpress.XtraBars.Navigation.NavButton
                            Bottone.Caption = row("formlabel")

                            If IsNothing(c.IconaBianca) = False Then
                                Bottone.Glyph = c.IconaBianca
                                Bottone.Caption = ""
                                Bottone.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Right
                                Dim sup As New DevExpress.Utils.SuperToolTip()
                                Dim supt As New DevExpress.Utils.ToolTipTitleItem()
                                supt.Text = row("formlabel")
                                sup.Items.Add(supt)
                                Bottone.SuperTip = sup

                            End If
                            ' The Tag pairs an action string with the module GGUID, so the single
                            ' BottoneBarra handler shared by all bar buttons can tell them apart.
                            Bottone.Tag = {"NUOVO", c.GGUIDModulo}
                            ' The button stays visible but is disabled when NPER rejects the
                            ' table's Editabile value for this user.
                            Bottone.Enabled = MMain.NT.NPER(c.TabellaDB.Editabile)
                            AddHandler Bottone.ElementClick, AddressOf BottoneBarra
                            TileNavPane4.Buttons.Add(Bottone)
                        End If

                        ' The matched external section key is stored in the module parameters
                        ' under "chiave", next to whatever came from the param JSON.
                        If c.TipoModulo = CDati.TipoModulo.DLL Then
                            c.Parametri.Add("chiave", chiaveesterna)
                            'Add Rapido
                            If chiaveesterna <> "" AndAlso NT.Sistema.ListaSezioniEsterne(chiaveesterna).UseAdd And row("barbutton") = 1 Then
                                ' An external section gets a quick-add button when it has no
                                ' TabelName, or when its table loads and NPER accepts its
                                ' Editabile value; the Tag here carries the section key instead of
                                ' a module GGUID.
                                Dim riattiva As Boolean = False
                                If NT.Sistema.ListaSezioniEsterne(chiaveesterna).TabelName <> "" Then
                                    Dim ctb As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, NT.Sistema.ListaSezioniEsterne(chiaveesterna).TabelName)
                                    If IsNothing(ctb) = False AndAlso MMain.NT.NPER(ctb.Editabile) Then
                                        riattiva = True
                                    End If
                                Else
                                    riattiva = True
                                End If

                                If riattiva Then
                                    Dim Bottone As New DevExpress.XtraBars.Navigation.NavButton
                                    Bottone.Caption = NT.Sistema.ListaSezioniEsterne(chiaveesterna).LabelAdd

                                    If IsNothing(c.IconaBianca) = False Then
                                        Bottone.Glyph = c.IconaBianca
                                        Bottone.Caption = ""
                                        Bottone.Alignment = DevExpress.XtraBars.Navigation.NavButtonAlignment.Right
                                        Dim sup As New DevExpress.Utils.SuperToolTip()
                                        Dim supt As New DevExpress.Utils.ToolTipTitleItem()
                                        supt.Text = NT.Sistema.ListaSezioniEsterne(chiaveesterna).LabelAdd
                                        sup.Items.Add(supt)
                                        Bottone.SuperTip = sup

                                    End If
                                    Bottone.Tag = {"NUOVODLL", chiaveesterna}
                                    Bottone.Enabled = True
                                    AddHandler Bottone.ElementClick, AddressOf BottoneBarra
                                    TileNavPane4.Buttons.Add(Bottone)
                                End If

                            End If

                        End If


                        ' Only accepted rows are recorded here, so a rejected row never blocks a
                        ' later one with the same key.
                        listadlls.Add(row("tablename") & "-" & row("formtype"))
                        Moduli.Add(c)

                    End If

                End If
            Next

            ' Row 2 of TableLayoutPanel4 holds the button pane: it is given 40 pixels when at
            ' least one quick-add button exists and collapsed to 0 otherwise.
            If 0 < TileNavPane4.Buttons.Count Then
                TableLayoutPanel4.RowStyles(2).Height = 40
            Else
                TableLayoutPanel4.RowStyles(2).Height = 0
            End If

            ' Marks modules that NPER rejects as not visible as Eliminato (the welcome module is
            ' exempt) and stops at the first module that survives.
            For Each c As CDati.CModulo In Moduli

                If MMain.NT.NPER(c.Visualizzabile) = False And c.TipoModulo <> CDati.TipoModulo.Benvenuto Then
                    c.Eliminato = True
                End If

                If c.Eliminato = False Then
                    HoAlmenoUnModulo = True
                    Exit For
                End If
            Next


            ' With no surviving module a single "vuoto" tab is shown and the method returns True,
            ' so an empty configuration is not treated as an error; daCancellare is reused here to
            ' pick which content goes on that tab.
            If HoAlmenoUnModulo = False Then

                'inserisco dati modulo vuoto

                daCancellare = True
                Dim tpb As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.TabPages.Add("vuoto")
                ' An administrator whose database already has at least one table definition gets
                ' the CDBVuoto panel; everyone else gets a red NOFORMSET banner.
                If MMain.NT.Sistema.Amministratore AndAlso MMain.NT.Sistema.Tabella(
               "SELECT gguid From so_tables WHERE eli=0").Rows.Count > 0 Then
                    daCancellare = False
                End If


                If daCancellare Then
                    Dim ltitolo As New Label
                    ltitolo.Font = New Font("Calibri", 18)
                    ltitolo.Text = NT.TR("NOFORMSET")
                    ltitolo.ForeColor = Color.White
                    ltitolo.BackColor = Color.IndianRed
                    ltitolo.TextAlign = ContentAlignment.MiddleCenter
                    tpb.Controls.Add(ltitolo)
                    ltitolo.Dock = DockStyle.Fill
                    AccordionControl1.EndUpdate()
                Else
                    Dim ptext As New CDBVuoto
                    tpb.Controls.Add(ptext)
                    ptext.Dock = DockStyle.Fill
                    AccordionControl1.EndUpdate()
                End If

                Return True
            End If

            '**** prendo gli archivi

            Dim dttablearchive As DataTable = MMain.NT.Sistema.Tabella(
              "Select * FROM so_archives WHERE eli=0 " &
              " ORDER BY archivename")

            ' Second pass over Moduli in order. Only surviving modules get entries, the welcome
            ' module comes first because it was added first, and the first entry created becomes
            ' VoceIniziale.
            For Each c As CDati.CModulo In Moduli


                If c.Eliminato = False Then

                    Dim elementrx As DevExpress.XtraBars.Navigation.AccordionControlElement = Nothing

                    ' DLL and dashboard entries are built the same way: inside their group if they
                    ' have one, else at top level with height 36; they get no SQL string.
                    If c.TipoModulo = CDati.TipoModulo.DLL Then

                        If c.Gruppo <> "" Then

                            ' The group element is created the first time a surviving module needs
                            ' it and reused by later modules in the same group.
                            If IsNothing(elementi(c.Gruppo)) Then
                                elementi(c.Gruppo) = GeneraGruppoMenu(c.Gruppo)
                            End If
                            elementrx = elementi(c.Gruppo).Elements.Add()
                        Else
                            elementrx = AccordionControl1.Elements.Add()
                            elementrx.Height = 36
                        End If


                        elementrx.Image = c.IconaBianca
                        elementrx.Text = c.EtichettaModulo
                        StileVoceMenu(elementrx)
                        Dim vocemenu As New CVoceMenu
                        ' The Tag links the accordion element back to its CVoceMenu, so a handler
                        ' that receives the element can reach the module and its SQL.
                        elementrx.Tag = vocemenu

                        vocemenu.Voce = elementrx
                        vocemenu.Voce.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item

                        vocemenu.Modulo = c
                        vocemenu.Cestino = 0
                        vocemenu.NumeroArchivio = 0
                        vocemenu.Etichetta = c.EtichettaModulo
                        vocemenu.SottoEtichetta = vocemenu.Voce.Text
                        AddHandler elementrx.Click, AddressOf PremoVoceMenu
                        VociMenu.Add(vocemenu)
                        If IsNothing(VoceIniziale) Then VoceIniziale = vocemenu

                    ElseIf c.TipoModulo = CDati.TipoModulo.DashBoard Then

                        If c.Gruppo <> "" Then

                            If IsNothing(elementi(c.Gruppo)) Then
                                elementi(c.Gruppo) = GeneraGruppoMenu(c.Gruppo)
                            End If
                            elementrx = elementi(c.Gruppo).Elements.Add()
                        Else
                            elementrx = AccordionControl1.Elements.Add()
                            elementrx.Height = 36
                        End If


                        elementrx.Image = c.IconaBianca
                        elementrx.Text = c.EtichettaModulo
                        StileVoceMenu(elementrx)
                        Dim vocemenu As New CVoceMenu
                        elementrx.Tag = vocemenu

                        vocemenu.Voce = elementrx
                        vocemenu.Voce.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item

                        vocemenu.Modulo = c
                        vocemenu.Cestino = 0
                        vocemenu.NumeroArchivio = 0
                        vocemenu.Etichetta = c.EtichettaModulo
                        vocemenu.SottoEtichetta = vocemenu.Voce.Text
                        AddHandler elementrx.Click, AddressOf PremoVoceMenu
                        VociMenu.Add(vocemenu)
                        If IsNothing(VoceIniziale) Then VoceIniziale = vocemenu


                    Else


                        ' The welcome entry always sits at top level with a fixed bold style, a
                        ' translated WELCOME label and no icon, and it ignores the module's group.
                        If c.TipoModulo = CDati.TipoModulo.Benvenuto Then
                            elementrx = AccordionControl1.Elements.Add()
                            elementrx.Height = 36
                            elementrx.Text = MMain.NT.TR("WELCOME")

                            elementrx.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item

                            elementrx.Appearance.Normal.Font = New Font("Calibri", 11, FontStyle.Bold)
                            elementrx.Appearance.Hovered.Font = New Font("Calibri", 11, FontStyle.Bold)
                            elementrx.Appearance.Pressed.Font = New Font("Calibri", 11, FontStyle.Bold)

                            elementrx.Appearance.Normal.ForeColor = Color.Black

                            elementrx.Appearance.Normal.BackColor = MMain.ColoreSfondoBenvenuto
                            elementrx.Appearance.Hovered.BackColor = MMain.NT.ColoreVoceHover
                            elementrx.Appearance.Pressed.ForeColor = Color.Black
                            elementrx.Appearance.Pressed.BackColor = MMain.ColoreSfondoBenvenuto

                            Dim vocemenu As New CVoceMenu
                            elementrx.Tag = vocemenu

                            vocemenu.Voce = elementrx
                            vocemenu.Voce.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item

                            vocemenu.Modulo = c
                            vocemenu.Cestino = 0
                            vocemenu.NumeroArchivio = 0
                            vocemenu.Etichetta = MMain.NT.TR("WELCOME")
                            vocemenu.SottoEtichetta = vocemenu.Voce.Text
                            AddHandler elementrx.Click, AddressOf PremoVoceMenu
                            VociMenu.Add(vocemenu)
                            If IsNothing(VoceIniziale) Then VoceIniziale = vocemenu

                        Else

                            If c.Gruppo <> "" Then

                                If IsNothing(elementi(c.Gruppo)) Then
                                    elementi(c.Gruppo) = GeneraGruppoMenu(c.Gruppo)
                                End If
                                elementrx = elementi(c.Gruppo).Elements.Add()
                            Else
                                elementrx = AccordionControl1.Elements.Add()
                                elementrx.Height = 36
                            End If


                            elementrx.Image = c.IconaBianca
                            elementrx.Text = c.EtichettaModulo

                            StileVoceMenu(elementrx)
                            Dim seguiGesArchivi As Boolean = False

                            ' Archive and garbage sub-entries are built for non-Tabella modules in
                            ' the standard version, and for every table module when the user is
                            ' SuperU; e.g. a Tabella module in the standard version without SuperU
                            ' gets none.
                            If (MMain.NT.VersioneStandard And c.TipoModulo <> CDati.TipoModulo.Tabella) Or MMain.NT.SuperU Then
                                seguiGesArchivi = True
                            End If

                            Dim vocemenu As New CVoceMenu

                            vocemenu.Voce = elementrx
                            vocemenu.Voce.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
                            ' The Tag is set after the entry's Style is changed, but the element
                            ' is the same object, so the link is identical to the other branches.
                            elementrx.Tag = vocemenu

                            vocemenu.Modulo = c
                            vocemenu.Cestino = 0
                            vocemenu.NumeroArchivio = 0
                            vocemenu.Etichetta = c.EtichettaModulo

                            vocemenu.SottoEtichetta = vocemenu.Voce.Text

                            ' Administrators in the standard version, or with SuperU, see only
                            ' ARC=0 rows; other administrators see rows in every archive.
                            If MMain.NT.Sistema.Amministratore Then

                                If MMain.NT.VersioneStandard = False Then
                                    If MMain.NT.SuperU Then
                                        vocemenu.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI=0 AND ARC=0"
                                    Else
                                        vocemenu.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI=0"
                                    End If
                                Else
                                    vocemenu.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI=0 AND ARC=0"
                                End If

                            Else

                                ' Non-administrators see all live rows with Scaricabile_SI, only
                                ' rows assigned to them with Scaricabile_SEL, and otherwise only
                                ' the gguid '-1' filter; the standard version adds ARC=0 to the
                                ' first two.
                                If MMain.NT.NPER(c.TabellaDB.Scaricabile_SI) Then
                                    If MMain.NT.VersioneStandard = False Then
                                        vocemenu.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI=0"
                                    Else
                                        vocemenu.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI=0 AND ARC=0"
                                    End If

                                ElseIf MMain.NT.NPER(c.TabellaDB.Scaricabile_SEL) Then
                                    If MMain.NT.VersioneStandard = False Then
                                        ' Both the uta list and the pattern are wrapped in '|', so
                                        ' only whole IDs match: for user 12 and uta "112|5" the
                                        ' tested text is "|112|5|", which does not contain "|12|".
                                        vocemenu.StringaSQL = "Select * FROM " & c.NomeTabella & " WHERE ELI=0" &
                                       " And '|' + uta + '|' LIKE '%|" & MMain.NT.Sistema.IDUtente & "|%'"
                                    Else
                                        vocemenu.StringaSQL = "Select * FROM " & c.NomeTabella & " WHERE ELI=0 And ARC=0" &
                                       " And '|' + uta + '|' LIKE '%|" & MMain.NT.Sistema.IDUtente & "|%'"
                                    End If


                                Else
                                    ' Without either permission the query is narrowed to gguid
                                    ' '-1'.
                                    vocemenu.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE gguid = '-1'"
                                End If
                            End If

                            ' A FSQLV parameter is appended in parentheses so an OR inside it
                            ' can't bypass the earlier conditions: "a=1 OR b=2" gives "... WHERE
                            ' ELI=0 AND (a=1 OR b=2) ORDER BY IND".
                            If c.Parametri.ContainsKey("FSQLV") AndAlso c.Parametri("FSQLV") <> "" Then
                                vocemenu.StringaSQL &= " AND (" & c.Parametri("FSQLV") & ")"
                            End If

                            ' ORDER BY must come last, after every filter including FSQLV has been
                            ' appended.
                            vocemenu.StringaSQL &= " ORDER BY IND"


                            ' Only the main entry gets a Click handler; archive and garbage
                            ' entries share its accordion element and are reached through Archivi.
                            AddHandler vocemenu.Voce.Click, AddressOf PremoVoceMenu
                            VociMenu.Add(vocemenu)
                            If IsNothing(VoceIniziale) Then VoceIniziale = vocemenu

                            ' Each archive row for this table becomes a CVoceMenu that points to
                            ' the same element and module. All of them go into VociMenu with Padre
                            ' set to the main entry, but Archivi keeps only the first entry for
                            ' each label.
                            If seguiGesArchivi Then
                                vocemenu.VisualizzaArchivi = True

                                ' so_archives is read once before this loop and filtered in memory
                                ' by table name for each module.
                                For Each rwarch As DataRow In dttablearchive.Select("tablename='" & vocemenu.Modulo.NomeTabella & "'")

                                    Dim vara As New CVoceMenu
                                    vara.Voce = elementrx
                                    vara.Modulo = c
                                    vara.Cestino = 0
                                    vara.NumeroArchivio = rwarch("arcindex")
                                    vara.Etichetta = rwarch("archivename")
                                    vara.SottoEtichetta = vocemenu.Voce.Text

                                    ' For archive entries, administrators and SuperU users see
                                    ' that archive's live rows whatever the version; the other
                                    ' users follow the same permission rules as the main entry.
                                    If MMain.NT.Sistema.Amministratore Or MMain.NT.SuperU Then
                                        vara.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI=0 AND ARC=" & rwarch("arcindex")
                                    Else
                                        If MMain.NT.NPER(c.TabellaDB.Scaricabile_SI) Then
                                            vara.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI=0 AND ARC=" & rwarch("arcindex")
                                        ElseIf MMain.NT.NPER(c.TabellaDB.Scaricabile_SEL) Then
                                            vara.StringaSQL = "Select * FROM " & c.NomeTabella & " WHERE ELI=0 And ARC=" & rwarch("arcindex") &
                                               " And '|' + uta + '|' LIKE '%|" & MMain.NT.Sistema.IDUtente & "|%'"
                                        Else
                                            vara.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE gguid = '-1'"
                                        End If
                                    End If

                                    If c.Parametri.ContainsKey("FSQLV") AndAlso c.Parametri("FSQLV") <> "" Then
                                        vara.StringaSQL &= " AND (" & c.Parametri("FSQLV") & ")"
                                    End If

                                    vara.StringaSQL &= " ORDER BY IND"
                                    'aggiunta archivi

                                    vara.Padre = vocemenu
                                    VociMenu.Add(vara)

                                    If vocemenu.Archivi.ContainsKey(vara.Etichetta) = False Then
                                        vocemenu.Archivi.Add(vara.Etichetta, vara)
                                    End If
                                Next


                                ' The garbage entry has Cestino 1 and selects rows with ELI<>0
                                ' under the same permission rules. It is added to Archivi under
                                ' the translated GARBAGE label unless an archive already uses that
                                ' label.
                                Dim cest As New CVoceMenu

                                cest.Voce = elementrx
                                cest.Modulo = c
                                cest.Cestino = 1
                                cest.NumeroArchivio = 0
                                cest.Etichetta = MMain.NT.TR("GARBAGE")
                                cest.SottoEtichetta = vocemenu.Voce.Text
                                If MMain.NT.Sistema.Amministratore Or MMain.NT.SuperU Then
                                    cest.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI<>0"
                                Else
                                    If MMain.NT.NPER(c.TabellaDB.Scaricabile_SI) Then
                                        cest.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI<>0"
                                    ElseIf MMain.NT.NPER(c.TabellaDB.Scaricabile_SEL) Then
                                        cest.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE ELI<>0 AND '|' + uta + '|' LIKE '%|" & MMain.NT.Sistema.IDUtente & "|%'"
                                    Else
                                        cest.StringaSQL = "SELECT * FROM " & c.NomeTabella & " WHERE gguid = '-1'"
                                    End If
                                End If

                                If c.Parametri.ContainsKey("FSQLV") AndAlso c.Parametri("FSQLV") <> "" Then
                                    cest.StringaSQL &= " AND (" & c.Parametri("FSQLV") & ")"
                                End If

                                cest.StringaSQL &= " ORDER BY IND"

                                cest.Padre = vocemenu
                                VociMenu.Add(cest)
                                If vocemenu.Archivi.ContainsKey(cest.Etichetta) = False Then vocemenu.Archivi.Add(cest.Etichetta, cest)

                            End If
                        End If

                    End If

                End If

            Next

            ' The update is ended before an entry is selected so the control is current, and the
            ' flag is cleared so the Catch won't end it a second time.
            AccordionControl1.EndUpdate()
            aggiornamentoAperto = False

            ' A surviving options page stays selected and no menu entry is opened; otherwise the
            ' first entry is selected and PremoVoceMenu is called directly with Nothing as its
            ' event arguments.
            If IsNothing(Pagineopzioni) = False Then
                ContenitoreTAB.SelectedTabPage = Pagineopzioni
            Else
                If IsNothing(VoceIniziale) = False Then
                    AccordionControl1.SelectedElement = VoceIniziale.Voce
                    PremoVoceMenu(VoceIniziale.Voce, Nothing)
                End If
            End If

        Catch ex As Exception
            ' Any exception in the rebuild is reported as E100 with the exception text and turned
            ' into a False return instead of propagating.
            errore.CodiceErrore = "E100"
            errore.MessaggioErrore = ex.Message
            If aggiornamentoAperto Then AccordionControl1.EndUpdate()
            Return False
        End Try


        Return True

    End Function

#End Region


End Class
