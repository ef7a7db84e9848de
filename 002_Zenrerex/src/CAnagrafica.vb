Imports DevExpress.XtraMap
Imports DevExpress.XtraScheduler

''' <summary>
''' The page of a module: the rows that its menu item's StringaSQL selects, in Tabella (XtraTabPage1),
''' and by the module's type an agenda by date (XtraTabPage2), a map of positions (XtraTabPage3) or a
''' gallery of pictures (XtraTabPage4); XtraTabPage5 stands for an empty list. The main item, its
''' archives and its recycle bin share the page: setting VoceMenu loads that item's rows. A double
''' click opens the record's card and BottoneNuovo a new one, as FMain.AggiungiDettaglio does. The
''' fields the views use come from the module's parameters, as "[field]": FIELDP the date, position or
''' picture field (else the table's first field of that type), FIELDN the end date of the agenda,
''' TOTDATA the field totalled under the list.
''' </summary>
Friend Class CAnagrafica
    Implements IPagina

    Public ReadOnly Property Tabella As CTabella Implements IPagina.Tabella
        Get
            Return CTabella1
        End Get
    End Property

    Private _VisualizzaTabella As Boolean = True
    ''' <summary>True shows the list, False the view of the module's type (agenda, map, gallery).</summary>
    Public Property VisualizzaTabella As Boolean Implements IPagina.VisualizzaTabella
        Get
            Return _VisualizzaTabella
        End Get
        Set(value As Boolean)
            _VisualizzaTabella = value
            MostraPagina()
        End Set
    End Property

    ''' <summary>The eli (0, or 1 for the recycle bin) and the arc of the rows shown, as VoceMenu gives them.</summary>
    Public Property Cestino As Integer Implements IPagina.Cestino
    Public Property NumeroArchivio As Integer Implements IPagina.NumeroArchivio

    Private _Editabile As Boolean = False
    ''' <summary>An editable list (Tabella modules) is changed in place: rows are added, removed and saved from its bar.</summary>
    Public Property Editabile As Boolean Implements IPagina.Editabile
        Get
            Return _Editabile
        End Get
        Set(value As Boolean)
            _Editabile = value
            CTabella1.Editabile = value
            CTabella1.VisualizzaBottoni = value
        End Set
    End Property

    Public Property PaginaTAB As DevExpress.XtraTab.XtraTabPage Implements IPagina.PaginaTAB

    Private _TipoModulo As CDati.TipoModulo = CDati.TipoModulo.Nessuno
    Public Property TipoModulo As CDati.TipoModulo Implements IPagina.TipoModulo
        Get
            Return _TipoModulo
        End Get
        Set(value As CDati.TipoModulo)
            If value <> _TipoModulo Then
                _TipoModulo = value
                _VisualizzaTabella = Not ConVista()
                BottoneVista.Visible = ConVista()
                MostraPagina()
            End If
        End Set
    End Property

    Private _VoceMenu As FMain.CVoceMenu = Nothing
    ''' <summary>
    ''' The menu item whose rows are shown: the module's own, one of its archives or its recycle bin.
    ''' Setting it loads the columns and the rows (when the page is not the selected tab, as soon as
    ''' it is shown).
    ''' </summary>
    Public Property VoceMenu As FMain.CVoceMenu Implements IPagina.VoceMenu
        Get
            Return _VoceMenu
        End Get
        Set(value As FMain.CVoceMenu)
            _VoceMenu = value
            Cestino = value.Cestino
            NumeroArchivio = value.NumeroArchivio
            TipoModulo = value.Modulo.TipoModulo
            EtichettaVista.Text = If(IsNothing(value.Padre), value.Etichetta, value.SottoEtichetta & " - " & value.Etichetta)
            BottoneNuovo.Text = value.Modulo.TabellaDB.EtichettaNuovo
            If BottoneNuovo.Text = "" Then BottoneNuovo.Text = NT.TR("NEWCARD")
            BottoneNuovoVuota.Text = BottoneNuovo.Text
            BottoneNuovo.Enabled = Cestino = 0 AndAlso NT.NPER(value.Modulo.TabellaDB.Editabile)
            BottoneNuovoVuota.Enabled = BottoneNuovo.Enabled
            ImpostaArchivi()
            Inizializza()
        End Set
    End Property

    Private DaInizializzare As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Tab headers are hidden: the page shown follows the module's type.
        Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False
        Me.BackColor = NT.ColoreSfondo
        CTabella1.VisualizzaBottoni = False
        CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False
        CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
        CTabella1.VisualizzaBottone(CTabella.TipoBottone.Promemoria) = False
        CTabella1.VisualizzaBottoneGuida = False
        CTabella1.AggiungiBottone(NT.TR("SAVE"), "SALVA", My.Resources.Resources.diskette32)
        CTabella1.Editabile = False
        BottoneApri.Text = NT.TR("OPEN")
        BottoneArchivi.Text = NT.TR("ARCHIVES")
        EtichettaVuota.Text = NT.TR("EMPTY2")
    End Sub

    ''' <summary>The module's type has a view of its own beside the list.</summary>
    Private Function ConVista() As Boolean
        Return _TipoModulo = CDati.TipoModulo.Agenda Or _TipoModulo = CDati.TipoModulo.Mappa Or _TipoModulo = CDati.TipoModulo.Galleria
    End Function

    Private Sub MostraPagina()
        Dim Pagina As DevExpress.XtraTab.XtraTabPage = XtraTabPage1
        If Not _VisualizzaTabella Then
            Select Case _TipoModulo
                Case CDati.TipoModulo.Agenda : Pagina = XtraTabPage2
                Case CDati.TipoModulo.Mappa : Pagina = XtraTabPage3
                Case CDati.TipoModulo.Galleria : Pagina = XtraTabPage4
            End Select
        End If
        XtraTabControl1.SelectedTabPage = Pagina
        ' The button offers the other view: the list, or the view of the module's type.
        Dim Vista As String = "LIST"
        If _VisualizzaTabella Then
            Select Case _TipoModulo
                Case CDati.TipoModulo.Agenda : Vista = "AGENDA"
                Case CDati.TipoModulo.Mappa : Vista = "MAP"
                Case CDati.TipoModulo.Galleria : Vista = "IMAGE"
            End Select
        End If
        BottoneVista.Text = NT.TR(Vista)
    End Sub

    ''' <summary>The buttons that act on the rows shown (off while the list is empty).</summary>
    Public Property AbilitaPulsanti As Boolean
        Get
            Return BottoneApri.Enabled
        End Get
        Set(value As Boolean)
            BottoneApri.Enabled = value
            BottoneVista.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the columns of the module's fields and loads the rows. A page that is not the selected
    ''' tab only takes note, and does it when it is shown.
    ''' </summary>
    Public Sub Inizializza()
        If IsNothing(_VoceMenu) Then Exit Sub
        If Not IsNothing(PaginaTAB) AndAlso TypeOf PaginaTAB.Parent Is TabControl AndAlso Not PaginaTAB.Equals(CType(PaginaTAB.Parent, TabControl).SelectedTab) Then
            DaInizializzare = True
            Exit Sub
        End If
        DaInizializzare = False
        Dim Modulo As CDati.CModulo = _VoceMenu.Modulo
        CTabella1.NomeTabella = Modulo.NomeTabella
        CTabella1.TabellaDB = Modulo.TabellaDB
        ' The table's expressions are recalculated on a row of an editable list as on a card's table.
        CTabella1.Espressioni.Clear()
        CTabella1.Espressioni.AddRange(Modulo.TabellaDB.Espressioni)
        ' Each field's own edit right decides its column; the list as a whole is editable only when Editabile.
        If Not DB.GeneraGrigliaDati(NT.Sistema, Modulo.NomeTabella, CTabella1.VistaGriglia, True, Errore) Then
            MostraErrore(Errore.MessaggioErrore)
            Exit Sub
        End If
        CTabella1.ElencoCampi.Clear()
        For Each Colonna As DevExpress.XtraGrid.Columns.GridColumn In CTabella1.VistaGriglia.Columns
            Dim Campo As CDati.CCampoControllo = TryCast(Colonna.Tag, CDati.CCampoControllo)
            If Not IsNothing(Campo) Then CTabella1.ElencoCampi(Campo.NomeCampo) = Campo
        Next
        Dim CampoTotale As String = CampoModulo("TOTDATA", CDati.TipoCampo.Nessuno)
        Dim ColonnaTotale = CTabella1.VistaGriglia.Columns.ColumnByFieldName(CampoTotale)
        CTabella1.VistaGriglia.OptionsView.ShowFooter = Not IsNothing(ColonnaTotale)
        If Not IsNothing(ColonnaTotale) Then
            ColonnaTotale.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum
            ColonnaTotale.SummaryItem.FieldName = ColonnaTotale.FieldName
        End If
        If Not CaricaDati(_VoceMenu.StringaSQL, Errore) Then MostraErrore(Errore.MessaggioErrore)
    End Sub

    Private Sub CAnagrafica_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible AndAlso DaInizializzare Then Inizializza()
    End Sub

    ''' <summary>Loads the rows that StringaSQL selects, then refreshes the view of the module's type, the empty page and the totals.</summary>
    Public Function CaricaDati(StringaSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean Implements IPagina.CaricaDati
        errore.Reset()
        Try
            Dim Righe As DataTable = NT.Sistema.Tabella(StringaSQL)
            If NT.Sistema.ErroreTabella <> "" Then
                errore.CodiceErrore = "E270"
                errore.MessaggioErrore = NT.Sistema.ErroreTabella
                Return False
            End If
            CTabella1.VistaGriglia.BeginDataUpdate()
            CTabella1.TabellaDati = Righe
            CTabella1.VistaGriglia.EndDataUpdate()
            CTabella1.CreaCopiaTabella()
            CTabella1.ValoreARC = NumeroArchivio
            CTabella1.ValoreELI = Cestino
            If _TipoModulo = CDati.TipoModulo.Agenda Then AggiornaAgenda()
            MostraPagina()
            If Not IsNothing(FM) Then FM.PostAggiornamentoAnagrafica(Me)
        Catch ex As Exception
            errore.CodiceErrore = "E271"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Sub AggiornaDati(NomeTabella As String) Implements IPagina.AggiornaDati
        If IsNothing(_VoceMenu) Then Exit Sub
        If NomeTabella = "" OrElse LCase(NomeTabella) = LCase(_VoceMenu.Modulo.NomeTabella) Then
            If Not CaricaDati(_VoceMenu.StringaSQL, Errore) Then MostraErrore(Errore.MessaggioErrore)
        End If
    End Sub

    ''' <summary>The rows shown (not deleted in the grid).</summary>
    Private Iterator Function Righe() As IEnumerable(Of DataRow)
        If IsNothing(CTabella1.TabellaDati) Then Return
        For Each R As DataRow In CTabella1.TabellaDati.Rows
            If R.RowState <> DataRowState.Deleted Then Yield R
        Next
    End Function

    ''' <summary>
    ''' The field a view uses: the module's parameter Chiave ("[field]") when it names a field of the
    ''' table, else the table's first field of type Tipo ("" when none).
    ''' </summary>
    Private Function CampoModulo(Chiave As String, Tipo As CDati.TipoCampo) As String
        Dim TabellaDB As CDati.CTabellaDB = _VoceMenu.Modulo.TabellaDB
        If _VoceMenu.Modulo.Parametri.ContainsKey(Chiave) AndAlso Not IsNothing(_VoceMenu.Modulo.Parametri(Chiave)) Then
            Dim Nome As String = LCase(NT.NPAR(_VoceMenu.Modulo.Parametri(Chiave).ToString))
            If TabellaDB.Campi.ContainsKey(Nome) Then Return Nome
        End If
        If Tipo = CDati.TipoCampo.Nessuno OrElse IsNothing(TabellaDB.ListaCampi) Then Return ""
        For Each Nome As String In TabellaDB.ListaCampi
            If TabellaDB.Campi.ContainsKey(Nome) AndAlso TabellaDB.Campi(Nome).TipoCampo = Tipo Then Return Nome
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The caption of a row in the agenda, the map and the gallery: the title of the table's
    ''' list_layout, else the first text field the row fills, else the table's label.
    ''' </summary>
    Private Function Titolo(Riga As DataRow) As String
        Dim TabellaDB As CDati.CTabellaDB = _VoceMenu.Modulo.TabellaDB
        Dim Testo As String = If(TabellaDB.Parametri.ContainsKey("list_layout") OrElse IsNothing(TabellaDB.ListaCampi), DB.CreaTitolo(NT.Sistema, _VoceMenu.Modulo.NomeTabella, Riga), "")
        If Testo <> "" OrElse IsNothing(TabellaDB.ListaCampi) Then Return Testo
        For Each Nome As String In TabellaDB.ListaCampi
            If TabellaDB.Campi(Nome).TipoCampo = CDati.TipoCampo.Testo AndAlso Riga.Table.Columns.Contains(Nome) AndAlso Riga(Nome).ToString <> "" Then Return Riga(Nome).ToString
        Next
        Return TabellaDB.EtichettaTabella
    End Function

    ''' <summary>One appointment per row with a date in the agenda field; date-only fields make all-day appointments.</summary>
    Public Sub AggiornaAgenda()
        SchedulerStorage1.Appointments.Clear()
        If IsNothing(_VoceMenu) Then Exit Sub
        Dim CampoInizio As String = CampoModulo("FIELDP", CDati.TipoCampo.Data)
        Dim CampoFine As String = CampoModulo("FIELDN", CDati.TipoCampo.Nessuno)
        If CampoInizio = "" OrElse Not CTabella1.TabellaDati.Columns.Contains(CampoInizio) Then Exit Sub
        Dim Stile As Dictionary(Of String, Object) = _VoceMenu.Modulo.TabellaDB.Campi(CampoInizio).Stile
        Dim SoloData As Boolean = Stile.ContainsKey("dtype") AndAlso (CStr(Stile("dtype")) = "data" Or CStr(Stile("dtype")) = "date")
        Dim Appuntamenti As New List(Of Appointment)
        For Each R As DataRow In Righe()
            If IsDBNull(R(CampoInizio)) Then Continue For
            Dim Inizio As Date = R(CampoInizio)
            Dim Fine As Date = Inizio.AddHours(1)
            If CampoFine <> "" AndAlso CTabella1.TabellaDati.Columns.Contains(CampoFine) AndAlso TypeOf R(CampoFine) Is Date AndAlso CDate(R(CampoFine)) > Inizio Then Fine = R(CampoFine)
            Dim A As New Appointment(Inizio, Fine, Titolo(R)) With {.AllDay = SoloData, .Id = R}
            Appuntamenti.Add(A)
        Next
        SchedulerStorage1.Appointments.AddRange(Appuntamenti.ToArray)
        SchedulerControl1.GoToToday()
    End Sub

    ''' <summary>One point per row whose position field has a place (lat_ and lng_ not both 0).</summary>
    Public Sub AggiornaMappa()
        Dim Strato As New VectorItemsLayer
        If Not IsNothing(_VoceMenu) Then
            Dim Campo As String = CampoModulo("FIELDP", CDati.TipoCampo.PosizioneGeografica)
            If Campo <> "" AndAlso CTabella1.TabellaDati.Columns.Contains("lat_" & Campo) AndAlso CTabella1.TabellaDati.Columns.Contains("lng_" & Campo) Then
                For Each R As DataRow In Righe()
                    If IsDBNull(R("lat_" & Campo)) OrElse IsDBNull(R("lng_" & Campo)) Then Continue For
                    If R("lat_" & Campo) = 0 And R("lng_" & Campo) = 0 Then Continue For
                    Strato.Data.Items.Add(New MapPushpin With {.Location = New GeoPoint(R("lat_" & Campo), R("lng_" & Campo)), .Text = Titolo(R), .Tag = R})
                Next
            End If
        End If
        MapControl1.Layers.Clear()
        MapControl1.Layers.Add(Strato)
        MapControl1.ZoomToFitLayerItems()
    End Sub

    ''' <summary>One picture per row, from the thumbnail (thumb_) of the gallery's picture field.</summary>
    Public Sub ImpostaGalleria()
        ListaGalleria.BeginUpdate()
        ListaGalleria.Items.Clear()
        ImmaginiGalleria.Images.Clear()
        If Not IsNothing(_VoceMenu) Then
            Dim Campo As String = CampoModulo("FIELDP", CDati.TipoCampo.Immagine)
            Dim Colonna As String = "thumb_" & Campo
            For Each R As DataRow In Righe()
                Dim Voce As New ListViewItem(Titolo(R)) With {.Tag = R}
                If Campo <> "" AndAlso CTabella1.TabellaDati.Columns.Contains(Colonna) AndAlso TypeOf R(Colonna) Is Byte() Then
                    Try
                        ImmaginiGalleria.Images.Add(NT.ScalaImmagine(Image.FromStream(New IO.MemoryStream(CType(R(Colonna), Byte()))), ImmaginiGalleria.ImageSize.Height, ImmaginiGalleria.ImageSize.Width, True))
                        Voce.ImageIndex = ImmaginiGalleria.Images.Count - 1
                    Catch ex As Exception
                        ' A thumbnail that is no picture shows the caption alone.
                    End Try
                End If
                ListaGalleria.Items.Add(Voce)
            Next
        End If
        ListaGalleria.EndUpdate()
    End Sub

    ''' <summary>Refreshes the footer sum of the total field (TOTDATA).</summary>
    Public Sub CalcolaTotali()
        If CTabella1.VistaGriglia.OptionsView.ShowFooter Then CTabella1.VistaGriglia.UpdateSummary()
    End Sub

    ''' <summary>Opens the card of a row shown (as FMain.AggiungiDettaglio does); Nothing when it opens none.</summary>
    Public Function ApriScheda(Riga As DataRow) As IDettaglio
        If IsNothing(Riga) OrElse IsNothing(FM) OrElse IsNothing(_VoceMenu) Then Return Nothing
        Dim Dettaglio As IDettaglio = FM.AggiungiDettaglio(Me, Riga("gguid").ToString, _VoceMenu.Modulo, PaginaTAB, Nothing, Errore)
        If Errore.CodiceErrore <> "E000" Then MostraErrore(Errore.MessaggioErrore)
        Return Dettaglio
    End Function

    Private Sub NuovaScheda(sender As Object, e As EventArgs) Handles BottoneNuovo.Click, BottoneNuovoVuota.Click
        If IsNothing(FM) OrElse IsNothing(_VoceMenu) Then Exit Sub
        FM.AggiungiDettaglio(Me, "", _VoceMenu.Modulo, PaginaTAB, Nothing, Errore)
        If Errore.CodiceErrore <> "E000" Then MostraErrore(Errore.MessaggioErrore)
    End Sub

    Private Sub BottoneApri_Click(sender As Object, e As EventArgs) Handles BottoneApri.Click
        Select Case XtraTabControl1.SelectedTabPage.Name
            Case XtraTabPage2.Name
                If SchedulerControl1.SelectedAppointments.Count > 0 Then ApriScheda(SchedulerControl1.SelectedAppointments(0).Id)
            Case XtraTabPage4.Name
                If ListaGalleria.SelectedItems.Count > 0 Then ApriScheda(ListaGalleria.SelectedItems(0).Tag)
            Case Else
                ApriScheda(CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle))
        End Select
    End Sub

    Private Sub CTabella1_DoppioClickRiga(Sender As CTabella, Riga As DataRow) Handles CTabella1.DoppioClickRiga
        ApriScheda(Riga)
    End Sub

    Private Sub SchedulerControl1_EditAppointmentFormShowing(sender As Object, e As AppointmentFormEventArgs) Handles SchedulerControl1.EditAppointmentFormShowing
        e.Handled = True
        ApriScheda(TryCast(e.Appointment.Id, DataRow))
    End Sub

    Private Sub MapControl1_MapItemClick(sender As Object, e As MapItemClickEventArgs) Handles MapControl1.MapItemClick
        ApriScheda(TryCast(e.Item.Tag, DataRow))
    End Sub

    Private Sub ListaGalleria_DoubleClick(sender As Object, e As EventArgs) Handles ListaGalleria.DoubleClick
        If ListaGalleria.SelectedItems.Count > 0 Then ApriScheda(ListaGalleria.SelectedItems(0).Tag)
    End Sub

    Private Sub BottoneVista_Click(sender As Object, e As EventArgs) Handles BottoneVista.Click
        VisualizzaTabella = Not _VisualizzaTabella
    End Sub

    Private Sub BottoneAggiorna_Click(sender As Object, e As EventArgs) Handles BottoneAggiorna.Click
        If Not IsNothing(_VoceMenu) AndAlso Not CaricaDati(_VoceMenu.StringaSQL, Errore) Then MostraErrore(Errore.MessaggioErrore)
    End Sub

    ''' <summary>
    ''' The module's complete list, archives and recycle bin (the menu items FMain.GeneraMenu keeps in
    ''' the main item's Archivi), each opened through FMain.SelezioneVoceMenu.
    ''' </summary>
    Private Sub ImpostaArchivi()
        Dim Principale As FMain.CVoceMenu = If(IsNothing(_VoceMenu.Padre), _VoceMenu, _VoceMenu.Padre)
        BottoneArchivi.DropDownItems.Clear()
        BottoneArchivi.Visible = Principale.VisualizzaArchivi
        If Not Principale.VisualizzaArchivi Then Exit Sub
        Dim Voci As New List(Of FMain.CVoceMenu) From {Principale}
        Voci.AddRange(Principale.Archivi.Values)
        For Each Voce As FMain.CVoceMenu In Voci
            Dim Testo As String = If(Voce Is Principale, NT.TR("COMPLETELIST"), Voce.Etichetta)
            Dim Immagine As Image = If(Voce.Cestino <> 0, My.Resources.Resources.trash_can32, My.Resources.Resources.box32)
            Dim Elemento As New ToolStripMenuItem(Testo, Immagine) With {.Tag = Voce, .Checked = Voce Is _VoceMenu}
            AddHandler Elemento.Click, AddressOf ApriArchivio
            BottoneArchivi.DropDownItems.Add(Elemento)
        Next
    End Sub

    Private Sub ApriArchivio(sender As Object, e As EventArgs)
        If Not IsNothing(FM) Then FM.SelezioneVoceMenu(CType(sender, ToolStripItem).Tag)
    End Sub

    ''' <summary>The bar of an editable list: rows are added and removed in place, and SALVA writes them (DB.SalvaTabella).</summary>
    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        If Not _Editabile Then Exit Sub
        Select Case Verbo
            Case "AGGIUNGI"
                CTabella1.AggiungiRiga(True)
            Case "ELIMINA"
                CTabella1.EliminaRighe()
            Case "SALVA"
                If Not DB.SalvaTabella(NT.Sistema, CTabella1, "", "", CStr(NT.Sistema.IDUtente), Cestino, False, Errore) Then
                    MostraErrore(Errore.MessaggioErrore)
                ElseIf Not CaricaDati(_VoceMenu.StringaSQL, Errore) Then
                    MostraErrore(Errore.MessaggioErrore)
                End If
        End Select
    End Sub

    Private Sub MostraErrore(Messaggio As String)
        If Not IsNothing(FM) Then FM.VisualizzaErrore(Messaggio)
    End Sub

End Class
