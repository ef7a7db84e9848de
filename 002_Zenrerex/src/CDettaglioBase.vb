Imports DevExpress.XtraVerticalGrid
Imports Newtonsoft.Json.Linq

''' <summary>
''' What both record cards do (CDettaglio in a tab, CDettaglioMobile in an FDettaglioA window):
''' setting TabellaDB (or NomeTabella) builds the card from the table's definition: ElencoCampi (the
''' system fields of DB.CampiBase, the table's fields and their companions), the field controls (rows
''' of a vertical grid by DB.AggiungiRigaGriglia, or controls of their own), the sub-tables
''' (TabelleAggiuntive: the rows table of a document and additionals_tables), the allocators (SPLIT),
''' the pending documents (DIS) and the external panels; setting GGUID loads the record
''' (DB.CaricaDettaglio). A change of a field goes to NT.CambioValoreCampoDettaglio (scripts,
''' triggers, expressions); Salva goes to DB.SalvaDettaglio; the toolbar's actions and closing go
''' to NT (PulsanteAzioniDettaglio, PulsanteChiudiDettaglio, PremoBottonePOPDettaglio).
''' </summary>
Friend Class CDettaglioBase
    Implements IDettaglio

    ''' <summary>
    ''' The table definition the card is built from. It is assigned only through TabellaDB, which
    ''' rebuilds the card. While it is Nothing, Costruisci leaves the card empty and setting GGUID
    ''' loads nothing.
    ''' </summary>
    Private _TabellaDB As CDati.CTabellaDB
    ''' <summary>
    ''' "" stands for a new record. GGUID reloads when it changes this value, and SettaGGUID does
    ''' not. OnLoad picks the new-card or open-card scripts by whether it is empty.
    ''' </summary>
    Private _GGUID As String = ""
    Private _Etichetta As String = ""
    ''' <summary>
    ''' Set only when the definition's DIS array has at least one entry, and set back to Nothing on
    ''' every rebuild. Carica and callers must allow for Nothing.
    ''' </summary>
    Private _DocumentiInSospeso As CDocumentiSospeso
    ''' <summary>
    ''' Keeps OnLoad's open scripts to one run per card object. Costruisci does not reset it, so a
    ''' card rebuilt for another table or schema does not run them again.
    ''' </summary>
    Private ScriptAperturaEseguiti As Boolean
    ''' <summary>Set while ChiudiDettaglio closes the card, so its window does not ask again.</summary>
    Friend InChiusura As Boolean

    ''' <summary>
    ''' Costruisci clears this dictionary and fills it again rather than replacing it, because every
    ''' separate field control holds a reference to it (C.ElencoCampi). It holds the system fields
    ''' of DB.CampiBase first, then the table's own fields, then the companion columns.
    ''' </summary>
    Public ReadOnly Property ElencoCampi As New Dictionary(Of String, CDati.CCampoControllo) Implements IDettaglio.ElencoCampi
    ''' <summary>
    ''' Keyed by the lower-cased table name, so the same table named in two cases gets one page.
    ''' </summary>
    Public ReadOnly Property TabelleAggiuntive As New Dictionary(Of String, CTabella) Implements IDettaglio.TabelleAggiuntive
    ''' <summary>
    ''' Keyed by the card's field name. The values are the shared entries of DB.SottoTabelle, not
    ''' copies made here.
    ''' </summary>
    Public ReadOnly Property SottoTabelleLocali As New Dictionary(Of String, CBOXSottoTabella) Implements IDettaglio.SottoTabelleLocali
    Public ReadOnly Property Ripartitori As New List(Of CLRipartitore) Implements IDettaglio.Ripartitori
    Public ReadOnly Property ElencoTEMPFile As New Dictionary(Of String, CDati.CTEMPFile) Implements IDettaglio.ElencoTEMPFile
    Public ReadOnly Property ListaPannelli As New List(Of IPanelE) Implements IDettaglio.ListaPannelli
    Public ReadOnly Property ElencoTemplateMail As New List(Of Object()) Implements IDettaglio.ElencoTemplateMail
    Public ReadOnly Property TabelleDuplicazioni As New List(Of Object()) Implements IDettaglio.TabelleDuplicazioni
    Public ReadOnly Property Espressioni As New List(Of JObject) Implements IDettaglio.Espressioni
    Public ReadOnly Property ChiaviEspressioni As New Dictionary(Of String, Object) Implements IDettaglio.ChiaviEspressioni
    Public Property EspressioniDiverse As Boolean Implements IDettaglio.EspressioniDiverse
    Public Property MODATT As Boolean Implements IDettaglio.MODATT
    ''' <summary>
    ''' While True, ControlloCambiato ignores control changes. Costruisci raises it during the build
    ''' so that pushing initial values does not reach NT, and Carica lowers it.
    ''' </summary>
    Public Property BLOCCAMODATT As Boolean Implements IDettaglio.BLOCCAMODATT
    Public Property BloccaSalvataggioPerScript As Boolean Implements IDettaglio.BloccaSalvataggioPerScript
    ''' <summary>
    ''' Costruisci overwrites this from the definition's permission before building. It then caps
    ''' every field control, grid row and sub-table of the card.
    ''' </summary>
    Public Property Editabile As Boolean = True Implements IDettaglio.Editabile
    Public Property VoceMenu As DevExpress.XtraBars.Navigation.AccordionControlElement Implements IDettaglio.VoceMenu
    Public Property IconaBianca As Image Implements IDettaglio.IconaBianca
    Public Property FORMD As Form Implements IDettaglio.FORMD
    Public Property PaginaTAB As DevExpress.XtraTab.XtraTabPage Implements IDettaglio.PaginaTAB
    Public Property TABPrecedente As DevExpress.XtraTab.XtraTabPage Implements IDettaglio.TABPrecedente
    ''' <summary>The assigned-users control: the card keeps them in its ElencoUtenti fields (ListaUtenti).</summary>
    Public ReadOnly Property ControlloUTA As IUTA Implements IDettaglio.ControlloUTA
    ''' <summary>A reminder is offered on every saved card.</summary>
    Public ReadOnly Property BloccaPromemoria As Boolean Implements IDettaglio.BloccaPromemoria

    Public ReadOnly Property DocumentiInSospeso As CDocumentiSospeso Implements IDettaglio.DocumentiInSospeso
        Get
            Return _DocumentiInSospeso
        End Get
    End Property

    ''' <summary>The reminders a save changes are refreshed in the main window's panel.</summary>
    Public ReadOnly Property ControlloPromemoria As CNotifiche Implements IDettaglio.ControlloPromemoria
        Get
            ' Nothing when no main window is set. VisualizzaPromemoria then skips the refresh of
            ' the reminders panel.
            Return If(IsNothing(MMain.FM), Nothing, MMain.FM.CNotifiche1)
        End Get
    End Property

    Public ReadOnly Property TriggerLettura As List(Of JObject) Implements IDettaglio.TriggerLettura
        Get
            ' With no definition, or a definition without read triggers, each read returns a new
            ' empty list, so items added to it are not kept anywhere.
            Return If(_TabellaDB?.TriggerLettura, New List(Of JObject))
        End Get
    End Property
    Public ReadOnly Property TriggerScrittura As List(Of JObject) Implements IDettaglio.TriggerScrittura
        Get
            Return If(_TabellaDB?.TriggerScrittura, New List(Of JObject))
        End Get
    End Property

#Region "Campi per ruolo"
    ''' <summary>
    ''' Companion columns added by Aggiungi are marked Speciale, so this filter keeps them out of
    ''' every role list below.
    ''' </summary>
    Private Function CampiDove(Condizione As Func(Of CDati.CCampoControllo, Boolean)) As List(Of String)
        Return ElencoCampi.Keys.Where(Function(K) Not ElencoCampi(K).Speciale AndAlso Condizione(ElencoCampi(K))).ToList
    End Function
    ''' <summary>
    ''' Each of these lists is built again on every read, so a caller that keeps one does not see a
    ''' later rebuild of the card.
    ''' </summary>
    Public ReadOnly Property Contatori As List(Of String) Implements IDettaglio.Contatori
        Get
            Return CampiDove(Function(C) C.TipoCampo = CDati.TipoCampo.ContatoreGlobale)
        End Get
    End Property
    Public ReadOnly Property Obbligatori As List(Of String) Implements IDettaglio.Obbligatori
        Get
            Return CampiDove(Function(C) C.Obbligatorio)
        End Get
    End Property
    Public ReadOnly Property CampiNONDuplicabili As List(Of String) Implements IDettaglio.CampiNONDuplicabili
        Get
            Return CampiDove(Function(C) C.NoDuplicabile)
        End Get
    End Property
    Public ReadOnly Property ListaUtenti As List(Of String) Implements IDettaglio.ListaUtenti
        Get
            Return CampiDove(Function(C) C.TipoCampo = CDati.TipoCampo.ElencoUtenti)
        End Get
    End Property
    Public ReadOnly Property ElencoMail As List(Of String) Implements IDettaglio.ElencoMail
        Get
            Return CampiDove(Function(C) C.TipoCampo = CDati.TipoCampo.Email)
        End Get
    End Property
#End Region

    ''' <summary>Rows added, changed or deleted in a sub-table or an allocator and not saved yet.</summary>
    Public ReadOnly Property MODATTTabelleAggiuntive As Boolean Implements IDettaglio.MODATTTabelleAggiuntive
        Get
            ' Sub-tables and the tables of allocators are checked alike. For example, a table with
            ' no deleted rows but one row whose NN is True makes this True.
            For Each T As CTabella In TabelleAggiuntive.Values.Concat(Ripartitori.Select(Function(R) R.CTabella1))
                ' Deleted rows are kept apart in RigheEliminate, so any entry there counts as an
                ' unsaved change.
                If T.RigheEliminate.Count > 0 Then Return True
                If IsNothing(T.TabellaDati) Then Continue For
                For Each R As DataRow In T.TabellaDati.Rows
                    ' Deleted rows are skipped because ADO.NET throws when the current values of a
                    ' deleted row are read. The checks run in order: column present, then not
                    ' null, then its truth.
                    If R.RowState <> DataRowState.Deleted AndAlso R.Table.Columns.Contains("NN") AndAlso Not IsDBNull(R("NN")) AndAlso R("NN") Then Return True
                Next
            Next
            Return False
        End Get
    End Property
    Public ReadOnly Property MODATTUTA As Boolean Implements IDettaglio.MODATTUTA
        Get
            ' A card without an assigned-users control never counts as changed here.
            Return Not IsNothing(ControlloUTA) AndAlso ControlloUTA.MODATT
        End Get
    End Property

    Public Property Etichetta As String Implements IDettaglio.Etichetta
        Get
            Return _Etichetta
        End Get
        Set(value As String)
            ' The title goes to every place that shows it; the menu element, tab page or window
            ' that is not attached is left alone.
            _Etichetta = value
            LabelTitolo.Text = value
            If Not IsNothing(VoceMenu) Then VoceMenu.Text = value
            If Not IsNothing(PaginaTAB) Then PaginaTAB.Text = value
            If Not IsNothing(FORMD) Then FORMD.Text = value
        End Set
    End Property

    Public Property NomeTabella As String Implements IDettaglio.NomeTabella
        Get
            Return If(_TabellaDB?.NomeTabella, "")
        End Get
        Set(value As String)
            ' Builds the definition and goes through TabellaDB, so setting the name rebuilds the
            ' whole card. If no definition comes back, Costruisci leaves the card empty.
            TabellaDB = MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, value)
        End Set
    End Property

    ''' <summary>Builds the card for the table; a new record until GGUID is set.</summary>
    Public Property TabellaDB As CDati.CTabellaDB Implements IDettaglio.TabellaDB
        Get
            Return _TabellaDB
        End Get
        Set(value As CDati.CTabellaDB)
            ' Any assignment rebuilds, even of the same object; CDettaglio's GGUIDSchema setter
            ' relies on this to lay the card out again.
            _TabellaDB = value
            ' Costruisci ends with Carica on the current _GGUID, which a rebuild keeps, so the
            ' same record is loaded again ("" means a new one).
            Costruisci()
        End Set
    End Property

    ''' <summary>Loads the record: "" is a new one.</summary>
    Public Property GGUID As String Implements IDettaglio.GGUID
        Get
            Return _GGUID
        End Get
        Set(value As String)
            ' Nothing becomes "". If GGUID is set before the table, nothing loads here and
            ' Costruisci loads it later.
            _GGUID = If(value, "")
            If Not IsNothing(_TabellaDB) Then Carica()
        End Set
    End Property

    ''' <summary>The gguid a save gave the record; nothing is read again.</summary>
    Public Sub SettaGGUID(GGUID As String) Implements IDettaglio.SettaGGUID
        ' Only the key changes. The values on screen stay, and no load, script or event follows.
        _GGUID = GGUID
    End Sub

    Public Sub New()
        InitializeComponent()
        ' MMain.NT must exist before a card is made, for the colours and the translated button
        ' texts.
        BackColor = MMain.NT.ColoreSfondoFinestre
        BottoneSalva.Text = MMain.NT.TR("SAVE")
        BottoneAzioni.Text = MMain.NT.TR("ACTIONS")
        BottoneChiudi.Text = MMain.NT.TR("CLOSE")
    End Sub

#Region "Costruzione"

    ''' <summary>The controls a card gives a field of this type instead of a row of its grid.</summary>
    Protected Overridable Function ControlloSeparato(Tipo As CDati.TipoCampo) As Boolean
        ' CDettaglio adds sub-tables, trees, checks and document states to this set. CreaControllo
        ' must have a case for every type that either version returns.
        Return Tipo = CDati.TipoCampo.Immagine OrElse Tipo = CDati.TipoCampo.Firma OrElse Tipo = CDati.TipoCampo.File OrElse Tipo = CDati.TipoCampo.PosizioneGeografica
    End Function

    ''' <summary>The fields the card shows, in order, each with its label.</summary>
    Protected Overridable Function CampiVisibili() As List(Of KeyValuePair(Of String, String))
        ' Fields are ordered by panel index, then by their index within the panel. Overrides may
        ' replace the list and its labels.
        Return _TabellaDB.ListaCampi.Select(Function(N) _TabellaDB.Campi(N)).OrderBy(Function(C) C.IndicePannello).ThenBy(Function(C) C.Indice) _
            .Select(Function(C) New KeyValuePair(Of String, String)(C.NomeCampo, C.EtichettaCampo)).ToList
    End Function

    Private Sub Aggiungi(Nome As String, Tipo As CDati.TipoCampo)
        ' A name that is already a field keeps its own definition, so a companion never overrides
        ' a real field or a system one.
        If ElencoCampi.ContainsKey(Nome) Then Exit Sub
        ' Speciale keeps the companion out of the role lists, while it is still read and saved
        ' with the record.
        Dim C As New CDati.CCampoControllo With {.NomeCampo = Nome, .NomeTabella = _TabellaDB.NomeTabella, .TipoCampo = Tipo, .Speciale = True}
        C.ValoreCampo = MMain.DB.ValoreDefaultCampo(Tipo)
        ElencoCampi.Add(Nome, C)
    End Sub

    Private Sub Costruisci()
        ' Everything is cleared in place, so references that other objects hold to these
        ' collections stay valid.
        ElencoCampi.Clear() : TabelleAggiuntive.Clear() : SottoTabelleLocali.Clear() : Ripartitori.Clear()
        ElencoTEMPFile.Clear() : ListaPannelli.Clear() : Espressioni.Clear() : ChiaviEspressioni.Clear()
        ElencoTemplateMail.Clear() : TabelleDuplicazioni.Clear()
        _DocumentiInSospeso = Nothing
        ' Removing the pages takes the previous build's controls off the card before the new ones
        ' are made.
        ContenitoreTAB.TabPages.Clear()
        If IsNothing(_TabellaDB) Then Exit Sub
        Dim Sistema As CSistema = MMain.NT.Sistema
        ' Raised so that the initial values pushed into the new controls do not count as edits or
        ' start NT's change handling.
        BLOCCAMODATT = True
        Editabile = MMain.NT.NPER(_TabellaDB.Editabile)

        ' System fields go in first. The next loop skips table fields with the same name, so a
        ' system field wins over a same-named table field.
        For Each C In MMain.DB.CampiBase(_TabellaDB, Sistema)
            ElencoCampi.Add(C.Key, C.Value)
        Next
        For Each Nome As String In _TabellaDB.ListaCampi
            If ElencoCampi.ContainsKey(Nome) Then Continue For
            Dim C As CDati.CCampoControllo = MMain.DB.CreaCCampoControllo(_TabellaDB.Campi(Nome))
            C.ValoreCampo = MMain.DB.ValoreDefaultCampo(C.TipoCampo)
            ElencoCampi.Add(Nome, C)
        Next
        ' The companion columns CDati.CreaCampoInTabella adds, read and saved with their field.
        For Each C In ElencoCampi.Values.ToList
            Select Case C.TipoCampo
                Case CDati.TipoCampo.SottoTabella, CDati.TipoCampo.Albero
                    Aggiungi("gguid_" & C.NomeCampo, CDati.TipoCampo.Testo)
                Case CDati.TipoCampo.StatoDocumento
                    Aggiungi("dat_" & C.NomeCampo, CDati.TipoCampo.Testo)
                Case CDati.TipoCampo.File
                    Aggiungi("file_" & C.NomeCampo, CDati.TipoCampo.Testo)
                Case CDati.TipoCampo.PosizioneGeografica
                    Aggiungi("dat_" & C.NomeCampo, CDati.TipoCampo.Testo)
                    Aggiungi("lat_" & C.NomeCampo, CDati.TipoCampo.NumeroVirgola)
                    Aggiungi("lng_" & C.NomeCampo, CDati.TipoCampo.NumeroVirgola)
            End Select
        Next

        Espressioni.AddRange(_TabellaDB.Espressioni)
        ' Indexes which fields each expression reads, so NT can find the expressions to recompute
        ' when a field changes.
        Chiavi(Espressioni, ChiaviEspressioni)

        ' The field pages are made before the sub-table pages, so the record's fields come first
        ' among the tabs.
        CostruisciControlli()
        CostruisciTabelle()

        ' Only mail templates not marked deleted (eli=0) for this table are listed, by name. Each
        ' entry is {name, gguid, mailwindows}.
        For Each R As DataRow In Sistema.Tabella("SELECT * FROM so_mails WHERE eli=0 AND tablename='" & MMain.NT.CONVAP(_TabellaDB.NomeTabella) & "' ORDER BY mailname").Rows
            ElencoTemplateMail.Add({R("mailname"), R("gguid"), R("mailwindows")})
        Next
        If _TabellaDB.Parametri.ContainsKey("duplications_tables") Then
            For Each N As JToken In CType(_TabellaDB.Parametri("duplications_tables"), JArray)
                ' If a listed table has no definition, its raw name serves as the label. Each
                ' entry is {label, table name}.
                Dim T As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(Sistema, N.ToString)
                TabelleDuplicazioni.Add({If(T?.EtichettaTabella, N.ToString), N.ToString})
            Next
        End If

        If ContenitoreTAB.TabPages.Count > 0 Then ContenitoreTAB.SelectedTabPage = ContenitoreTAB.TabPages(0)
        ' Lowered before Carica, which lowers it again and also clears MODATT.
        BLOCCAMODATT = False
        Carica()
    End Sub

    ''' <summary>The fields an expression list reads ([field], {field}, [table.field]), as NT looks them up.</summary>
    Private Shared Sub Chiavi(Lista As IEnumerable(Of JObject), Chiavi As Dictionary(Of String, Object))
        For Each E As JObject In Lista
            ' Each field an expression reads maps to that expression's key. A field read by two
            ' expressions keeps the key of the later one, because the indexer overwrites. An
            ' expression without "exp" reads nothing.
            For Each K As String In MMain.NT.EstraiListaCondizioni(If(E("exp"), "").ToString)
                ' An expression without "key" maps its fields to Nothing.
                Chiavi(K) = E("key")?.ToString
            Next
        Next
    End Sub

    Private Function NuovaPagina(Testo As String) As DevExpress.XtraTab.XtraTabPage
        ' Every page, whether for fields, sub-tables, allocators or panels, goes through here for
        ' the window's background colour.
        Dim P As DevExpress.XtraTab.XtraTabPage = ContenitoreTAB.TabPages.Add(Testo)
        P.BackColor = MMain.NT.ColoreSfondoFinestre
        Return P
    End Function

    ''' <summary>One page per panel of the fields; on it a vertical grid for the rows, then the controls of their own.</summary>
    Private Sub CostruisciControlli()
        ' Each panel name gets one page with one FlowLayoutPanel, and at most one vertical grid
        ' for the fields that are not separate controls.
        Dim Pagine As New Dictionary(Of String, FlowLayoutPanel)
        Dim Griglie As New Dictionary(Of String, VGridControl)
        For Each Voce In CampiVisibili()
            ' Names from CampiVisibili that are not fields of the card are skipped rather than
            ' raising an error.
            If Not ElencoCampi.ContainsKey(Voce.Key) Then Continue For
            Dim Campo As CDati.CCampoControllo = ElencoCampi(Voce.Key)
            ' A non-empty label from the layout replaces the field's own label on this build only,
            ' since the next build creates the field objects anew.
            If Voce.Value <> "" Then Campo.EtichettaCampo = Voce.Value
            If Not Pagine.ContainsKey(Campo.Pannello) Then
                ' Fields with no panel name go on a page titled with the table's label.
                Dim P = NuovaPagina(If(Campo.Pannello = "", _TabellaDB.EtichettaTabella, Campo.Pannello))
                Dim F As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
                ' Children are re-fitted whenever the page resizes, so the controls follow the
                ' width of the tab.
                AddHandler F.Resize, Sub() AdattaLarghezza(F)
                P.Controls.Add(F)
                Pagine.Add(Campo.Pannello, F)
            End If
            Dim Pagina As FlowLayoutPanel = Pagine(Campo.Pannello)
            If ControlloSeparato(Campo.TipoCampo) Then
                Dim C As IControlloCampo = CreaControllo(Campo.TipoCampo)
                C.Dettaglio = Me
                C.ElencoCampi = ElencoCampi
                C.Obbligatorio = Campo.Obbligatorio
                C.Campo = Campo
                C.Etichetta = Campo.EtichettaCampo
                ' A field is editable only if the whole card is and the user's permission on the
                ' field allows it.
                C.Editabile = Editabile AndAlso MMain.NT.NPER(Campo.Editabile, MMain.NT.Sistema)
                C.Visualizzabile = MMain.NT.NPER(Campo.Visualizzabile, MMain.NT.Sistema)
                C.PaginaTab = CType(Pagina.Parent, DevExpress.XtraTab.XtraTabPage)
                Campo.Controllo = C
                Pagina.Controls.Add(CType(C, Control))
            Else
                ' The grid is created by the first grid field of a panel.
                If Not Griglie.ContainsKey(Campo.Pannello) Then
                    Dim G As New VGridControl With {.RowHeaderWidth = 180}
                    AddHandler G.CellValueChanged, AddressOf Griglia_CellValueChanged
                    AddHandler G.FocusedRowChanged, AddressOf Griglia_FocusedRowChanged
                    Pagina.Controls.Add(G)
                    ' Child index 0 keeps the grid first on the page, even when a separate control
                    ' was added there before it.
                    Pagina.Controls.SetChildIndex(G, 0)
                    Griglie.Add(Campo.Pannello, G)
                End If
                ' A failed row is reported and the build goes on with the next field. The shared
                ' MMain.Errore carries the message.
                If Not MMain.DB.AggiungiRigaGriglia(MMain.NT.Sistema, Me, Griglie(Campo.Pannello), Campo, MMain.Errore) Then VisualizzaErrore(MMain.Errore.MessaggioErrore)
                ' The row's own control, when AggiungiRigaGriglia gives it one, gets the same
                ' label and page wiring as a separate control. A read-only card forces it
                ' read-only.
                If Not IsNothing(Campo.Controllo) Then
                    Campo.Controllo.Etichetta = Campo.EtichettaCampo
                    Campo.Controllo.PaginaTab = CType(Pagina.Parent, DevExpress.XtraTab.XtraTabPage)
                    If Not Editabile Then Campo.Controllo.Editabile = False
                End If
            End If
            If Not IsNothing(Campo.Controllo) Then
                ' The handlers are attached before the initial value is pushed. BLOCCAMODATT is
                ' still up then, so ControlloCambiato returns without acting.
                AddHandler Campo.Controllo.CambioValore, AddressOf ControlloCambiato
                AddHandler Campo.Controllo.CampoLasciato, AddressOf ControlloLasciato
                Campo.Controllo(True) = Campo.ValoreCampo
            End If
            ' The lookup pop-ups of the card's own fields, whose conditions follow the other fields.
            If Campo.TipoCampo = CDati.TipoCampo.SottoTabella AndAlso Not IsNothing(Campo.Controllo) AndAlso MMain.DB.SottoTabelle.ContainsKey(Campo.Controllo.Chiave) Then
                SottoTabelleLocali(Campo.NomeCampo) = MMain.DB.SottoTabelle(Campo.Controllo.Chiave)
            End If
        Next
        For Each G As VGridControl In Griglie.Values
            ' The grid is sized to show every visible row without scrolling. Each row counts at
            ' least 22 plus 1, and 6 is added. For example, rows of 20, 22 and 40 give 23 + 23 +
            ' 41 + 6 = 93.
            G.Height = G.Rows.Cast(Of Rows.BaseRow).Where(Function(R) R.Visible).Sum(Function(R) Math.Max(R.Height, 22) + 1) + 6
        Next
        For Each F As FlowLayoutPanel In Pagine.Values
            ' Widths are set once after building, since the pages may not get a Resize before they
            ' are first shown.
            AdattaLarghezza(F)
        Next
    End Sub

    Private Function CreaControllo(Tipo As CDati.TipoCampo) As IControlloCampo
        Select Case Tipo
            Case CDati.TipoCampo.Immagine
                Return New CImmagine With {.Height = 200}
            Case CDati.TipoCampo.Firma
                Return New CFirma
            Case CDati.TipoCampo.File
                Return New CFile
            Case CDati.TipoCampo.PosizioneGeografica
                Return New CPosizioneGeografica
            Case CDati.TipoCampo.SottoTabella
                Return New CSottoTabella
            Case CDati.TipoCampo.Albero
                Return New CAlbero
            Case CDati.TipoCampo.Check
                Return New CCheck
            Case Else
                ' Every type not listed above falls through to a document-state control, so a type
                ' added to ControlloSeparato without a case here gets one.
                Return New CStatoDocumento
        End Select
    End Function

    Private Shared Function Parametro(Parametri As Dictionary(Of String, Object), Chiave As String) As Object
        ' Missing keys give Nothing, so the TypeOf tests that follow are False instead of throwing
        ' KeyNotFoundException.
        Return If(Parametri.ContainsKey(Chiave), Parametri(Chiave), Nothing)
    End Function

    Private Shared Sub AdattaLarghezza(F As FlowLayoutPanel)
        For Each C As Control In F.Controls
            ' Each child fills the client width less its horizontal margin and 2 pixels, with at
            ' least 100. For example, a width of 600 and margins of 3 + 3 give 592.
            C.Width = Math.Max(100, F.ClientSize.Width - C.Margin.Horizontal - 2)
        Next
    End Sub

    ''' <summary>The sub-tables, allocators, pending documents and external panels, each on its page.</summary>
    Private Sub CostruisciTabelle()
        Dim Sistema As CSistema = MMain.NT.Sistema
        Dim Nomi As New List(Of String)
        ' The rows table, named as the table plus NT.SuffissoRighe, is added only for document
        ' tables and only when it exists, and it is placed first.
        If _TabellaDB.TipoTabella = CDati.TipoModulo.Documento AndAlso MMain.DB.EsisteTabella(_TabellaDB.NomeTabella & MMain.NT.SuffissoRighe, Sistema) Then Nomi.Add(_TabellaDB.NomeTabella & MMain.NT.SuffissoRighe)
        If _TabellaDB.Parametri.ContainsKey("additionals_tables") Then Nomi.AddRange(CType(_TabellaDB.Parametri("additionals_tables"), JArray).Select(Function(N) N.ToString))
        For Each Nome As String In Nomi
            Dim T As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(Sistema, Nome)
            ' Names without a definition are skipped, and so is a table already added, so a rows
            ' table listed again among the additional tables gets one page.
            If IsNothing(T) OrElse TabelleAggiuntive.ContainsKey(LCase(T.NomeTabella)) Then Continue For
            ' The sub-tables follow the card's Editabile, which was already set by Costruisci.
            Dim Tabella As CTabella = CreaTabella(T, Editabile)
            NuovaPagina(T.EtichettaTabella).Controls.Add(Tabella)
            TabelleAggiuntive.Add(LCase(T.NomeTabella), Tabella)
        Next

        If _TabellaDB.Parametri.ContainsKey("SPLIT") Then
            For Each S As JObject In CType(_TabellaDB.Parametri("SPLIT"), JArray)
                ' An allocator whose target table (DAT.TAA) is not in the system's table list gets
                ' no page.
                If Not Sistema.ListaTabelle.Contains(S("DAT")("TAA").ToString) Then Continue For
                Dim R As New CLRipartitore(Me, S("DAT")) With {.Dock = DockStyle.Fill}
                NuovaPagina(R.CTabella1.TabellaDB.EtichettaTabella).Controls.Add(R)
                Ripartitori.Add(R)
            Next
        End If

        ' A DIS parameter that is present but empty builds no pending-documents page.
        If _TabellaDB.Parametri.ContainsKey("DIS") AndAlso CType(_TabellaDB.Parametri("DIS"), JArray).Count > 0 Then
            _DocumentiInSospeso = New CDocumentiSospeso(Me, _TabellaDB.Parametri("DIS")) With {.Dock = DockStyle.Fill}
            NuovaPagina(MMain.NT.TR("DOCUMENTSOSPEND")).Controls.Add(_DocumentiInSospeso)
        End If

        ' The external panels (panel_*.dll) registered for this table.
        For Each P As Object() In Sistema.ListaPannelliEsterni
            ' P(0) holds the upper-cased table names a panel serves and P(1) the path of its
            ' assembly. The table name is upper-cased to match.
            If Not CType(P(0), String()).Contains(UCase(_TabellaDB.NomeTabella)) Then Continue For
            Try
                ' The assembly is read from its bytes, so the file on disk stays unlocked.
                Dim Assembly As Reflection.Assembly = Reflection.Assembly.Load(IO.File.ReadAllBytes(P(1)))
                ' The first type named CPanelZenrerex is used. If there is none, First throws and
                ' the message is shown, and the other panels still load.
                Dim Tipo As Type = Assembly.DefinedTypes.First(Function(T) T.Name = "CPanelZenrerex")
                Dim Pannello As IPanelE = Activator.CreateInstance(Tipo)
                Pannello.N4 = MMain.N4
                ListaPannelli.Add(Pannello)
                ' A panel that is not a Control is still kept in ListaPannelli, but it gets no
                ' page.
                If TypeOf Pannello Is Control Then
                    CType(Pannello, Control).Dock = DockStyle.Fill
                    NuovaPagina(Pannello.TableName).Controls.Add(CType(Pannello, Control))
                End If
            Catch ex As Exception
                VisualizzaErrore(ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A sub-table of a card (also the table of an allocator): its columns by CDati.AggiungiColonnaGriglia,
    ''' its rules from its own definition, and an empty table of its columns until the record is loaded.
    ''' </summary>
    Friend Function CreaTabella(T As CDati.CTabellaDB, Modificabile As Boolean) As CTabella
        Dim Tabella As New CTabella With {.NomeTabella = T.NomeTabella, .TabellaDB = T, .Dettaglio = Me, .Dock = DockStyle.Fill}
        ' One flag drives both the grid's editing and its row buttons.
        Tabella.VistaGriglia.OptionsBehavior.Editable = Modificabile
        Tabella.VisualizzaBottoni = Modificabile
        For Each Nome As String In T.ListaCampi
            Dim Campo As CDati.CCampo = T.Campi(Nome)
            ' Separators and buttons have no data, so they get no column.
            If Campo.TipoCampo = CDati.TipoCampo.Separatore OrElse Campo.TipoCampo = CDati.TipoCampo.Pulsante Then Continue For
            ' A column is editable only if the sub-table is and the user's permission on the field
            ' allows it.
            Dim Colonna = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, Tabella.VistaGriglia, Tabella, Campo, Modificabile AndAlso MMain.NT.NPER(Campo.Editabile), MMain.Errore)
            ' A field that yields no column is left out of the sub-table's ElencoCampi.
            If IsNothing(Colonna) Then Continue For
            Colonna.Visible = Campo.VisualizzaColonna AndAlso MMain.NT.NPER(Campo.Visualizzabile)
            ' ElencoCampi stores the column's Tag, the object AggiungiColonnaGriglia attaches to
            ' it.
            Tabella.ElencoCampi(Campo.NomeCampo) = Colonna.Tag
        Next
        Tabella.Espressioni.AddRange(T.Espressioni)
        Chiavi(Tabella.Espressioni, Tabella.ChiaviEspressioni)
        ' Trigger lists that are Nothing in the definition add nothing.
        Tabella.TriggerLettura.AddRange(If(T.TriggerLettura, New List(Of JObject)))
        Tabella.TriggerScrittura.AddRange(If(T.TriggerScrittura, New List(Of JObject)))
        ' Optional settings are taken only when they have the expected JSON shape; any other shape
        ' is ignored rather than raising an error.
        If TypeOf Parametro(T.Parametri, "NOTE") Is JArray Then Tabella.Commenti = T.Parametri("NOTE")
        If TypeOf Parametro(T.Parametri, "MOD") Is JArray Then Tabella.ModificatoriValori = T.Parametri("MOD")
        If TypeOf Parametro(T.Parametri, "reminder") Is JObject AndAlso TypeOf T.Parametri("reminder")("template") Is JArray Then Tabella.TemplatePromemoria = T.Parametri("reminder")("template")
        ' The query supplies the sub-table's columns before any record is loaded. CreaCopiaTabella
        ' then records this starting state, as Salva does after each save.
        Tabella.TabellaDati = MMain.NT.Sistema.Tabella("SELECT * FROM " & T.NomeTabella & " WHERE gguid=''")
        Tabella.CreaCopiaTabella()
        Return Tabella
    End Function

#End Region

#Region "Dati"

    ''' <summary>Reads the record (or sets up a new one) through DB.CaricaDettaglio.</summary>
    Private Sub Carica()
        ' A local error object is used here, not the shared MMain.Errore.
        Dim Errore As New CPocketSell.CErrore
        If Not MMain.DB.CaricaDettaglio(MMain.NT.Sistema, Me, Errore) Then VisualizzaErrore(Errore.MessaggioErrore)
        For Each R As CLRipartitore In Ripartitori
            ' An allocator's label shows only while its table has no rows.
            R.Label1.Visible = R.CTabella1.TabellaDati.Rows.Count = 0
        Next
        If Not IsNothing(_DocumentiInSospeso) Then _DocumentiInSospeso.AggiornaSchermata()
        ' Both flags are cleared after loading, so the card starts out unchanged and open to
        ' edits.
        BLOCCAMODATT = False
        MODATT = False
    End Sub

    ''' <summary>A field control changed its value: it becomes the field's value, and the card hears of it.</summary>
    Private Sub ControlloCambiato(Oggetto As Object)
        Dim Campo As CDati.CCampoControllo = TryCast(Oggetto, CDati.CCampoControllo)
        ' Changes are ignored from objects that are not fields, from fields without a control, and
        ' while the card is building or loading.
        If IsNothing(Campo) OrElse IsNothing(Campo.Controllo) OrElse BLOCCAMODATT Then Exit Sub
        Dim V As Object = Campo.Controllo(True)
        Select Case Campo.TipoCampo
            Case CDati.TipoCampo.Data
                ' An empty or blank date becomes DBNull rather than "", which a date column would
                ' not take.
                If IsNothing(V) OrElse (TypeOf V Is String AndAlso Trim(V) = "") Then V = DBNull.Value
            Case CDati.TipoCampo.NumeroIntero, CDati.TipoCampo.NumeroInteroBIG, CDati.TipoCampo.NumeroVirgola, CDati.TipoCampo.Valuta, CDati.TipoCampo.Percentuale, CDati.TipoCampo.Colore
                ' Number types become a Double, and anything not numeric becomes 0. For example,
                ' "12" gives 12.0 and "abc" gives 0.
                V = If(IsNothing(V) OrElse IsDBNull(V) OrElse Not IsNumeric(V), 0, CDbl(V))
            Case Else
                ' Other types turn Nothing or DBNull into their type's default value.
                If IsNothing(V) OrElse IsDBNull(V) Then V = MMain.DB.ValoreDefaultCampo(Campo.TipoCampo)
        End Select
        ' The value is stored before NT is told, so the scripts, triggers and expressions read the
        ' new one.
        Campo.ValoreCampo = V
        CambioValoreCampo(Campo)
    End Sub

    Private Sub ControlloLasciato(sender As Object, e As EventArgs)
        ' Only senders that are field controls are passed on, together with their field.
        If TypeOf sender Is IControlloCampo Then MMain.NT.CampoLasciato(Me, CType(sender, IControlloCampo).Campo)
    End Sub

    Private Sub Griglia_CellValueChanged(sender As Object, e As Events.CellValueChangedEventArgs)
        ' Cells of rows whose Tag is not a CRigaVerticale are ignored. The value goes in with
        ' False, unlike the True that separate controls use.
        If TypeOf e.Row.Tag Is CRigaVerticale Then CType(e.Row.Tag, CRigaVerticale)(False) = e.Value
    End Sub

    Private Sub Griglia_FocusedRowChanged(sender As Object, e As Events.FocusedRowChangedEventArgs)
        ' Leaving a row tells that row it was left. On the first focus there is no old row.
        If Not IsNothing(e.OldRow) AndAlso TypeOf e.OldRow.Tag Is CRigaVerticale Then CType(e.OldRow.Tag, CRigaVerticale).Lasciato()
    End Sub

    Public Sub CambioValoreCampo(Campo As CDati.CCampoControllo) Implements IDettaglio.CambioValoreCampo
        MMain.NT.CambioValoreCampoDettaglio(Me, Campo)
    End Sub

    ''' <summary>An editor of the grid changed: its value goes to the row at once.</summary>
    Public Sub CambioValoreRepository(sender As Object, e As EventArgs) Implements IDettaglio.CambioValoreRepository
        Dim G As VGridControl = TryCast(CType(sender, Control).Parent, VGridControl)
        ' PostEditor commits the editor's value to the cell without closing the editor, so
        ' Griglia_CellValueChanged fires at once instead of only when the row is left.
        If Not IsNothing(G) Then G.PostEditor()
    End Sub

    ''' <summary>The Plus button of a list field adds a value to its list (so_lists) and picks it.</summary>
    Public Sub BottoneElenco(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Implements IDettaglio.BottoneElenco
        ' Only the Plus button adds values; the other buttons of the editor are left to their own
        ' handlers.
        If e.Button.Kind <> DevExpress.XtraEditors.Controls.ButtonPredefines.Plus Then Exit Sub
        Dim Editor As DevExpress.XtraEditors.BaseEdit = sender
        ' The editor's Tag holds the gguid of the list in so_lists.
        Dim Lista As String = CStr(Editor.Properties.Tag)
        Dim Valore As String = Trim(MMain.NT.CINPUT(MMain.NT.TR("NEWVALUE")))
        ' An empty or blank answer cancels the addition.
        If Valore = "" Then Exit Sub
        Try
            Dim Righe As DataTable = MMain.NT.Sistema.Tabella("SELECT listvalue FROM so_lists WHERE gguid='" & MMain.NT.CONVAP(Lista) & "'")
            Dim Valori As JArray = If(Righe.Rows.Count > 0, Newtonsoft.Json.JsonConvert.DeserializeObject(Of JArray)(CStr(Righe.Rows(0)("listvalue"))), Nothing)
            If IsNothing(Valori) Then Valori = New JArray
            ' Values are compared as text after trimming. For example, with ["Red"] in the list, "
            ' Blue " appends {"v":"Blue","c":-1}, while "Red" writes nothing and only picks Red.
            If Not Valori.Any(Function(V) V("v").ToString = Valore) Then
                Valori.Add(New JObject From {{"v", Valore}, {"c", -1}})
                MMain.NT.Sistema.ComandoSQL("UPDATE so_lists SET tid=@p0, ut=@p1, listvalue=@p2 WHERE gguid=@p3", MMain.NT.NTID, MMain.NT.Sistema.NomeUtente, Newtonsoft.Json.JsonConvert.SerializeObject(Valori), Lista).ExecuteNonQuery()
                ' Marks the database as having changes to synchronise.
                MMain.DB.DASINCRONIZZARE = True
                If TypeOf Editor.Properties Is DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox Then
                    ' The new value is also added to the open editor's items, so it can be picked
                    ' without rebuilding the card.
                    CType(Editor.Properties, DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox).Items.Add(New DevExpress.XtraEditors.Controls.ImageComboBoxItem With {.Description = Valore, .Value = Valore})
                ElseIf TypeOf Editor.Properties Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                    CType(Editor.Properties, DevExpress.XtraEditors.Repository.RepositoryItemComboBox).Items.Add(Valore)
                End If
                If TypeOf Editor.Properties Is DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit Then CType(Editor.Properties, DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit).Items.Add(Valore)
            End If
            ' A checked combo keeps the values already ticked. Every other editor gets the new or
            ' matching value.
            If Not TypeOf Editor.Properties Is DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit Then Editor.EditValue = Valore
        Catch ex As Exception
            VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>Saves the record through DB.SalvaDettaglio; the editors open in the grids are closed first.</summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IDettaglio.Salva
        ' Open editors are closed so their pending edits reach the data before it is saved.
        For Each G As VGridControl In Griglie()
            G.CloseEditor()
        Next
        For Each T As CTabella In TabelleAggiuntive.Values
            T.VistaGriglia.CloseEditor()
        Next
        ' On failure the sub-tables keep their deleted rows and flags, so a later save sends them
        ' again.
        If Not MMain.DB.SalvaDettaglio(MMain.NT.Sistema, Me, errore) Then Return False
        For Each T As CTabella In TabelleAggiuntive.Values.Concat(Ripartitori.Select(Function(R) R.CTabella1))
            T.RigheEliminate.Clear()
            T.MODATT = False
            ' After a save, the current data becomes the new starting copy of each sub-table and
            ' allocator.
            T.CreaCopiaTabella()
        Next
        ' The title is rebuilt from the saved values only when there is no main window.
        If IsNothing(MMain.FM) Then Etichetta = MMain.DB.CreaTitolo(MMain.NT.Sistema, Me)
        Return True
    End Function

    Private Function Griglie() As List(Of VGridControl)
        Dim L As New List(Of VGridControl)
        For Each P As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
            ' The search goes page, then container, then grid, the layout CostruisciControlli
            ' builds. Grids nested deeper are not found.
            For Each F As Control In P.Controls
                L.AddRange(F.Controls.OfType(Of VGridControl))
            Next
        Next
        Return L
    End Function

    Public Function ChiudiDettaglio(ByRef errore As CPocketSell.CErrore) As Boolean Implements IDettaglio.ChiudiDettaglio
        ' Raised before NT decides, so the window's closing handler sees it and does not ask
        ' again. It is lowered if NT refuses.
        InChiusura = True
        If MMain.NT.ChiusuraDettaglio(Me, errore) Then Return True
        InChiusura = False
        Return False
    End Function

    ''' <summary>The card's open scripts (new card, open card) run once, when it is first shown.</summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The scripts are skipped for a card with no table or before a system is loaded. Either
        ' way this card never runs them later.
        If ScriptAperturaEseguiti OrElse IsNothing(_TabellaDB) OrElse IsNothing(MMain.NT.Sistema) Then Exit Sub
        ScriptAperturaEseguiti = True
        Dim Tipo As Integer = If(_GGUID = "", CEditorScript.TipoScript.NuovaScheda, CEditorScript.TipoScript.ApriScheda)
        ' The key is the table name, a dash and the integer value of the script type.
        Dim Chiave As String = NomeTabella & "-" & Tipo
        Dim Errore As New CPocketSell.CErrore
        ' The compiled script runs first, then every LUA script for the key. They all report
        ' through the same error object.
        If MMain.NT.Sistema.IndiceScript.ContainsKey(Chiave) AndAlso Not MMain.NT.Sistema.IndiceScript(Chiave).Execute(MMain.FM, MMain.NT, MMain.DB, Me, Errore) Then VisualizzaErrore(Errore.MessaggioErrore)
        If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(Chiave) Then
            For Each S As CLUA.CScriptLUA In MMain.NT.Sistema.IndiceScriptLUA(Chiave)
                ' Each LUA script's "dataview" global is pointed at this card before it runs.
                CType(S.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Me
                If Not MMain.LUA.Esegui(S, Errore, True) Then VisualizzaErrore(Errore.MessaggioErrore)
            Next
        End If
    End Sub

    ''' <summary>A reminder on this record (FPromemoria), from the table's reminder template.</summary>
    Public Sub VisualizzaPromemoria() Implements IDettaglio.VisualizzaPromemoria
        Dim F As New FPromemoria With {.Dettaglio = Me, .TabellaPadre = NomeTabella}
        ' Only the first template of the table's reminder settings prefills the dialog's date,
        ' title and description.
        If TypeOf Parametro(_TabellaDB.Parametri, "reminder") Is JObject AndAlso TypeOf _TabellaDB.Parametri("reminder")("template") Is JArray AndAlso CType(_TabellaDB.Parametri("reminder")("template"), JArray).Count > 0 Then
            Dim M As JObject = _TabellaDB.Parametri("reminder")("template")(0)
            F.CapoData = If(M("CDATA"), "").ToString
            F.Titolo = If(M("CTITLE"), "").ToString
            F.Descrizione = If(M("CDESC"), "").ToString
        End If
        F.ShowDialog()
        ' Nothing is saved when the dialog is not completed correctly.
        If Not F.PromemoriaCorretto Then Exit Sub
        ' The title and description templates are filled with this card's values through
        ' CreaAbbinamenti.
        F.Notifica.Titolo = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, Me, F.Notifica.TemplateTitolo)
        F.Notifica.Descrizione = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, Me, F.Notifica.TemplateDescrizione)
        If Not MMain.DB.SalvaNotifica(MMain.NT.Sistema, F.Notifica, MMain.Errore) Then
            VisualizzaErrore(MMain.Errore.MessaggioErrore)
        ElseIf Not IsNothing(ControlloPromemoria) AndAlso Not ControlloPromemoria.Aggiorna(MMain.Errore) Then
            VisualizzaErrore(MMain.Errore.MessaggioErrore)
        End If
    End Sub

#End Region

#Region "Messaggi e bottoni"

    ''' <summary>A card in a window shows its messages in its own bar, a card in a tab in the main window's.</summary>
    Private Sub Messaggio(Testo As String, Colore As Color)
        ' Empty text is dropped and does not clear the message already shown.
        If Testo = "" Then Exit Sub
        ' A card in a tab sends its messages to the main window. Only the three colours used by
        ' the methods below show there.
        If IsNothing(FORMD) AndAlso Not IsNothing(MMain.FM) Then
            If Colore = Color.IndianRed Then MMain.FM.VisualizzaErrore(Testo)
            If Colore = Color.DarkOrange Then MMain.FM.VisualizzaWarning(Testo)
            If Colore = Color.ForestGreen Then MMain.FM.VisualizzaConferma(Testo)
            Exit Sub
        End If
        ' In the card's own bar, errors are also written to the error log.
        If Colore = Color.IndianRed Then MMain.ScriviErrorLog(Testo)
        LabelStato.Text = Testo
        LabelStato.ForeColor = Colore
        ' Restarting the timer gives the newest message the full interval before the tick clears
        ' it.
        TimerStato.Stop()
        TimerStato.Start()
    End Sub
    Public Sub VisualizzaErrore(Messaggio As String) Implements IDettaglio.VisualizzaErrore
        Me.Messaggio(Messaggio, Color.IndianRed)
    End Sub
    Public Sub VisualizzaWarning(Messaggio As String) Implements IDettaglio.VisualizzaWarning
        Me.Messaggio(Messaggio, Color.DarkOrange)
    End Sub
    Public Sub VisualizzaConferma(Messaggio As String) Implements IDettaglio.VisualizzaConferma
        Me.Messaggio(Messaggio, Color.ForestGreen)
    End Sub
    Private Sub TimerStato_Tick(sender As Object, e As EventArgs) Handles TimerStato.Tick
        ' The timer fires once per message.
        TimerStato.Stop()
        LabelStato.Text = ""
    End Sub

    Private Sub BottoneSalva_Click(sender As Object, e As EventArgs) Handles BottoneSalva.Click
        Cursor = Cursors.WaitCursor
        Dim Errore As New CPocketSell.CErrore
        ' The outcome goes to the status bar: the translated confirmation, or the save's error
        ' message.
        If Salva(Errore) Then VisualizzaConferma(MMain.NT.TR("SAVECOMPLETE")) Else VisualizzaErrore(Errore.MessaggioErrore)
        Cursor = Cursors.Default
    End Sub

    Private Sub BottoneAzioni_Click(sender As Object, e As EventArgs) Handles BottoneAzioni.Click
        ' The actions menu is left to NT, which gets the card and the button itself.
        MMain.NT.PulsanteAzioniDettaglio(Me, BottoneAzioni)
    End Sub

    Private Sub BottoneChiudi_Click(sender As Object, e As EventArgs) Handles BottoneChiudi.Click
        ' NT decides how to close the card, given the card and the button itself.
        MMain.NT.PulsanteChiudiDettaglio(Me, BottoneChiudi)
    End Sub

#End Region

End Class
