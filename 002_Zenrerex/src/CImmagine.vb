' Shows an image inside a labelled DevExpress editor and exposes it to host forms through
' IControlloCampo, so they can place, style and read it like other fields. The value is a JSON
' string that holds a file id ("gguidfile"), the chosen file name and a "tid". Loading or deleting
' an image rewrites that value. It also queues a CDati.CTEMPFile record in
' Dettaglio.ElencoTEMPFile, keyed by file id, and then raises CambioValore. The context button
' tags are numbered when Campo is assigned. The click handler uses them: 0 loads, 1 deletes and 2
' views the full image, which comes from local storage or, on a cloud system, from a download
' offered through a popup menu that PremoBottonePOP handles.
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu

Imports Newtonsoft.Json

''' <summary>
''' Most IControlloCampo members forward straight to the control itself, to TextEdit1 or to
''' LabelControl1, or they only keep a backing field.
''' </summary>
Class CImmagine
    Implements IControlloCampo

    'Tab Campo di appartenenza
    Private _PaginaTab As DevExpress.XtraTab.XtraTabPage = Nothing
    Public Property PaginaTab() As DevExpress.XtraTab.XtraTabPage Implements IControlloCampo.PaginaTab
        Get
            Return _PaginaTab
        End Get
        Set(ByVal value As DevExpress.XtraTab.XtraTabPage)
            _PaginaTab = value
        End Set
    End Property
    ''' <summary>
    ''' Passes this control to MMain.NT.TabCampo before giving keyboard focus to the editor.
    ''' </summary>
    Public Sub ImpostaFocus() Implements IControlloCampo.ImpostaFocus
        MMain.NT.TabCampo(Me)
        Me.TextEdit1.Focus()
    End Sub
    'Scroll Control che lo contiene
    Private _ContenitoreScroll As DevExpress.XtraEditors.XtraScrollableControl = Nothing
    ''' <summary>
    ''' Not part of the interface; its only use here is being passed to MMain.NT.FocusCampo whenever
    ''' the editor gains focus.
    ''' </summary>
    Public Property ContenitoreScroll() As DevExpress.XtraEditors.XtraScrollableControl
        Get
            Return _ContenitoreScroll
        End Get
        Set(ByVal value As DevExpress.XtraEditors.XtraScrollableControl)
            _ContenitoreScroll = value
        End Set
    End Property

    Public Event CampoLasciato(sender As Object, e As EventArgs) Implements IControlloCampo.CampoLasciato
    ''' <summary>
    ''' The getter reports the editor's visibility. The setter acts only on False, where it applies
    ''' the non-visible style; assigning True does nothing, so this property cannot bring the field
    ''' back.
    ''' </summary>
    Public Property Visualizzabile() As Boolean Implements IControlloCampo.Visualizzabile
        Get
            Return Me.TextEdit1.Visible
        End Get
        Set(ByVal value As Boolean)
            If value = False Then
                MMain.NT.StileControlloCampoNONVisualizzabile(Me.TextEdit1, Me.LabelControl1, Me)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Draws a solid one-pixel border in _ColoreBordo on every repaint. Changing ColoreBordo does
    ''' not invalidate the control, so a new colour shows only on the next paint.
    ''' </summary>
    Private Sub BordoControllo_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ControlPaint.DrawBorder(e.Graphics, Me.DisplayRectangle, Me._ColoreBordo, ButtonBorderStyle.Solid)
    End Sub
    ''' <summary>
    ''' HeightC through DockC are plain pass-throughs to the control's own layout properties, so
    ''' setting them resizes or moves the control and triggers CTesto_Resize where the size changes.
    ''' </summary>
    Public Property HeightC() As Integer Implements IControlloCampo.HeightC
        Get
            Return Me.Height
        End Get
        Set(ByVal value As Integer)
            Me.Height = value
        End Set
    End Property
    Public Property WidthC() As Integer Implements IControlloCampo.WidthC
        Get
            Return Me.Width
        End Get
        Set(ByVal value As Integer)
            Me.Width = value
        End Set
    End Property
    Public Property TopC() As Integer Implements IControlloCampo.TopC
        Get
            Return Me.Top
        End Get
        Set(ByVal value As Integer)
            Me.Top = value
        End Set
    End Property
    Public Property LeftC() As Integer Implements IControlloCampo.LeftC
        Get
            Return Me.Left
        End Get
        Set(ByVal value As Integer)
            Me.Left = value
        End Set
    End Property
    Public Property AnchorC As AnchorStyles Implements IControlloCampo.AnchorC
        Get
            Return Me.Anchor
        End Get
        Set(ByVal value As AnchorStyles)
            Me.Anchor = value
        End Set
    End Property
    Public Property Margini As Padding Implements IControlloCampo.Margini
        Get
            Return Me.Margin
        End Get
        Set(ByVal value As Padding)
            Me.Margin = value
        End Set
    End Property
    Public Property DockC As DockStyle Implements IControlloCampo.DockC
        Get
            Return Me.Dock
        End Get
        Set(ByVal value As DockStyle)
            Me.Dock = value
        End Set
    End Property
    Private _Cella As CCella = Nothing
    Public Property Cella() As CCella Implements IControlloCampo.Cella
        Get
            Return _Cella
        End Get
        Set(ByVal Value As CCella)
            _Cella = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored only; -1 is the default and nothing in this class reads it.
    ''' </summary>
    Private _AltezzaControllo As Integer = -1
    Public Property AltezzaControllo() As Integer Implements IControlloCampo.AltezzaControllo
        Get
            Return _AltezzaControllo
        End Get
        Set(ByVal Value As Integer)
            _AltezzaControllo = Value
        End Set
    End Property
    Public Property ColoreCampo() As System.Drawing.Color Implements IControlloCampo.ColoreCampo
        Get
            Return Me.TextEdit1.ForeColor
        End Get
        Set(ByVal value As Color)
            Me.TextEdit1.ForeColor = value
        End Set
    End Property
    Public Property ColoreEtichetta() As System.Drawing.Color Implements IControlloCampo.ColoreEtichetta
        Get
            Return Me.LabelControl1.ForeColor
        End Get
        Set(ByVal value As Color)
            Me.LabelControl1.ForeColor = value
        End Set
    End Property
    ''' <summary>
    ''' The default border colour is read from MMain.NT.ColoreBordoControllo when the instance is
    ''' created, not each time it is painted.
    ''' </summary>
    Private _ColoreBordo As Color = MMain.NT.ColoreBordoControllo
    Public Property ColoreBordo() As Color Implements IControlloCampo.ColoreBordo
        Get
            Return _ColoreBordo
        End Get
        Set(ByVal value As Color)
            _ColoreBordo = value
        End Set
    End Property
    Public Property FontEtichetta() As System.Drawing.Font Implements IControlloCampo.FontEtichetta
        Get
            Return Me.LabelControl1.Font
        End Get
        Set(ByVal value As Font)
            Me.LabelControl1.Font = value
        End Set
    End Property
    Public Property FontCampo() As System.Drawing.Font Implements IControlloCampo.FontCampo
        Get
            Return Me.TextEdit1.Font
        End Get
        Set(ByVal value As Font)
            Me.TextEdit1.Font = value
        End Set
    End Property
    Private _Dettaglio As IDettaglio = Nothing
    Public Property Dettaglio() As IDettaglio Implements IControlloCampo.Dettaglio
        Get
            Return _Dettaglio
        End Get
        Set(ByVal value As IDettaglio)
            _Dettaglio = value
        End Set
    End Property
    ''' <summary>
    ''' Sets both the editor and the surrounding control so that the area inside the border matches;
    ''' TextEdit1_Leave later resets the control's colour from the editor's appearance settings.
    ''' </summary>
    Public Property ColoreSfondoCampo() As System.Drawing.Color Implements IControlloCampo.ColoreSfondoCampo
        Get
            Return Me.TextEdit1.BackColor
        End Get
        Set(ByVal value As Color)
            Me.TextEdit1.BackColor = value
            Me.BackColor = value
        End Set
    End Property
    Private _Chiave As String = ""
    Public Property Chiave() As String Implements IControlloCampo.Chiave
        Get
            Return _Chiave
        End Get
        Set(ByVal Value As String)
            _Chiave = Value
        End Set
    End Property
    Private _Bloccato As Boolean = False
    Public Property Bloccato() As Boolean Implements IControlloCampo.Bloccato
        Get
            Return _Bloccato
        End Get
        Set(ByVal Value As Boolean)
            _Bloccato = Value
        End Set
    End Property
    Public Event CambioValore(ByVal Campo As Object) Implements IControlloCampo.CambioValore
    Private _Obbligatorio As Boolean = False
    Public Property Obbligatorio() As Boolean Implements IControlloCampo.Obbligatorio
        Get
            Return _Obbligatorio
        End Get
        Set(ByVal Value As Boolean)
            _Obbligatorio = Value
        End Set
    End Property
    ''' <summary>
    ''' Untyped, so comparisons are late-bound. It holds "" or a JSON string, and while it is still
    ''' Nothing it compares equal to "", so the click handler treats it as no image.
    ''' </summary>
    Private _ValoreCampo
    ''' <summary>
    ''' The getter ignores BloccoMODATT. The setter raises _Bloccato to BloccoMODATT only while
    ''' storing and then always clears it to False, discarding any earlier Bloccato value. It
    ''' neither updates the picture nor raises CambioValore.
    ''' </summary>
    Public Property ValoreCampo(BloccoMODATT As Boolean) As Object Implements IControlloCampo.ValoreCampo
        Get
            Return _ValoreCampo
        End Get
        Set(ByVal Value As Object)
            _Bloccato = BloccoMODATT
            _ValoreCampo = Value
            _Bloccato = False
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the editor's Enabled state. The setter acts only on False, hiding the
    ''' load and delete buttons (indexes 0 and 1) and leaving any view button visible; it needs at
    ''' least two context buttons to exist.
    ''' </summary>
    Public Property Editabile() As Boolean Implements IControlloCampo.Editabile
        Get
            Return Me.TextEdit1.Enabled
        End Get
        Set(ByVal value As Boolean)
            If value = False Then
                TextEdit1.Properties.ContextButtons(0).Visibility = ContextItemVisibility.Hidden
                TextEdit1.Properties.ContextButtons(1).Visibility = ContextItemVisibility.Hidden
            End If
        End Set
    End Property
    Private _Campo As New CDati.CCampoControllo
    Public Property Campo() As CDati.CCampoControllo Implements IControlloCampo.Campo
        Get
            Return _Campo
        End Get
        Set(ByVal value As CDati.CCampoControllo)
            ' Applies the field's style and then numbers each context button's Tag 0, 1, 2… in
            ' collection order. The click handler's Select depends on these tags, so reordering
            ' the buttons changes which action each one runs.
            _Campo = value
            MMain.NT.StileControlloCampoMobile(Me.TextEdit1, Me.LabelControl1, _Campo, Me)
            Dim Conta As Integer = 0
            For Each Bottone As ContextButton In Me.TextEdit1.Properties.ContextButtons
                Bottone.Tag = Conta
                Conta = Conta + 1
            Next

        End Set
    End Property
    ''' <summary>
    ''' Keyed by field name. The load path writes the new JSON into the entry for _Campo.NomeCampo,
    ''' so that key must already be present or the error handler reports the lookup failure.
    ''' </summary>
    Private _ElencoCampi As New Dictionary(Of String, CDati.CCampoControllo)
    Public Property ElencoCampi() As Dictionary(Of String, CDati.CCampoControllo) Implements IControlloCampo.ElencoCampi
        Get
            Return _ElencoCampi
        End Get
        Set(ByVal value As Dictionary(Of String, CDati.CCampoControllo))
            _ElencoCampi = value
        End Set
    End Property

    Private _Etichetta As String = ""
    ''' <summary>
    ''' The "*" is appended only if Obbligatorio is already True when this runs, so Obbligatorio
    ''' must be set first: "Foto" becomes "Foto*", and the getter returns it with the star. A blank
    ''' label is hidden and is not shown again by a later non-blank value.
    ''' </summary>
    Public Property Etichetta() As String Implements IControlloCampo.Etichetta
        Get
            Return _Etichetta
        End Get
        Set(ByVal Value As String)
            _Etichetta = Value
            If _Obbligatorio = True Then
                _Etichetta = _Etichetta & "*"
            End If
            Me.LabelControl1.Text = _Etichetta

            If Trim(_Etichetta) = "" Then
                LabelControl1.Visible = False
            End If
        End Set
    End Property
    Public Property VisibleC() As Boolean Implements IControlloCampo.VisibleC
        Get
            Return Me.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.Visible = value
        End Set
    End Property
    Public Sub New()

        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()
        ' Runs after InitializeComponent because it receives TextEdit1 and LabelControl1, which
        ' exist only once the designer code has created them.
        MMain.NT.InizializzaControlloCampo(Me.TextEdit1, Me.LabelControl1, Me)
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub

    ''' <summary>
    ''' Lays out the children inside the painted border. For a 200×100 control the editor sits at
    ''' (1,18) with size 198×81, and the label sits at (5,2) with size 198×16 and its text pinned to
    ''' the top.
    ''' </summary>
    Private Sub CTesto_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        TextEdit1.Left = 1
        TextEdit1.Width = Me.Width - 2
        Me.TextEdit1.Top = 18
        Me.TextEdit1.Height = Me.Height - Me.TextEdit1.Top - 1

        LabelControl1.Height = 16
        LabelControl1.Left = 5
        LabelControl1.Width = Me.TextEdit1.Width
        LabelControl1.Top = 2
        LabelControl1.Appearance.Options.UseTextOptions = True
        LabelControl1.Appearance.TextOptions.VAlignment = VertAlignment.Top
    End Sub

    Private Sub TextEdit1_GotFocus(sender As Object, e As EventArgs) Handles TextEdit1.GotFocus
        MMain.NT.FocusCampo(Me, Me.TextEdit1, Me._ContenitoreScroll)
    End Sub

    Private Sub LabelControl1_Click(sender As Object, e As EventArgs) Handles LabelControl1.Click
        If Me.TextEdit1.Visible Then Me.TextEdit1.Focus()
    End Sub
    Private Sub TextEdit1_Leave(sender As Object, e As EventArgs) Handles TextEdit1.Leave
        ' Restores the control's own background from the editor's appearance after any focus-time
        ' styling.
        Me.BackColor = TextEdit1.Properties.Appearance.BackColor
    End Sub
    ''' <summary>
    ''' Dispatches on the button tag set by the Campo setter. Any exception, such as bad JSON, a
    ''' missing "gguidfile" key or an unreadable image file, is shown through MMain.FM when it
    ''' exists and is otherwise dropped.
    ''' </summary>
    Private Sub TextEdit1_ContextButtonClick(sender As Object, e As ContextItemClickEventArgs) Handles TextEdit1.ContextButtonClick
        Try
            Select Case e.Item.Tag
                Case 1
                    'Elimino file immagine
                    If IsNothing(Me.TextEdit1.Image) Then
                        If Not IsNothing(MMain.FM) Then
                            MMain.FM.VisualizzaErrore(MMain.NT.TR("NOIMAGETODELETE"))
                        End If
                        Exit Sub
                    End If
                    ' Reads the current file id from the stored JSON. A deletion record with an
                    ' empty original name is queued only when the value has no "link" key and no
                    ' record for that id is pending yet; an existing record for the id is left as
                    ' it is.
                    If Not _ValoreCampo = "" Then
                        Dim _ValoreCampoDES As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(_ValoreCampo)
                        Dim GGUIDFile As String = _ValoreCampoDES("gguidfile").ToString
                        If Not _ValoreCampoDES.ContainsKey("link") Then
                            If Not Me.Dettaglio.ElencoTEMPFile.ContainsKey(GGUIDFile) Then
                                Dim TEMP As New CDati.CTEMPFile
                                TEMP.NomeFileIniziale = ""
                                TEMP.Tipo = CDati.CTEMPFile.TipoFile.Immagine
                                TEMP.GGUIDCampo = _Campo.GGUID
                                TEMP.Operazione = CDati.CTEMPFile.TipoOperazione.Eliminazione
                                TEMP.GGUIDRif = GGUIDFile
                                TEMP.GGUIDRifOLD = ""
                                TEMP.NomeCampo = _Campo.NomeCampo
                                TEMP.NomeTabella = _Campo.NomeTabella
                                Me.Dettaglio.ElencoTEMPFile.Add(GGUIDFile, TEMP)
                            End If

                        End If
                    End If
                    ' Clears the picture and the value with Bloccato held False, then notifies
                    ' listeners with the field definition.
                    Me.TextEdit1.Image = Nothing
                    ValoreCampo(False) = ""
                    RaiseEvent CambioValore(Me._Campo)
                Case 0
                    ' The filter and title are localized strings from MMain.NT.TR.
                    Dim FDialog1 As New OpenFileDialog
                    FDialog1.Filter = MMain.NT.TR("IMAGEFILELOAD")
                    FDialog1.Title = MMain.NT.TR("SELECTIMAGEOFLOAD")
                    FDialog1.FileName = ""
                    If FDialog1.ShowDialog = DialogResult.OK And FDialog1.FileName <> "" Then
                        ' The full-size bitmap is shown as it is unless both the W and H
                        ' parameters are non-zero, and it is always kept as the queued original.
                        Dim ImageOrig As Image = New Bitmap(FDialog1.FileName)
                        Me.TextEdit1.Image = ImageOrig
                        Dim WImage As Integer = 0
                        Dim HImage As Integer = 0
                        If Me._Campo.Parametri.ContainsKey("W") Then
                            WImage = Me._Campo.Parametri("W")
                        End If
                        If Me._Campo.Parametri.ContainsKey("H") Then
                            HImage = Me._Campo.Parametri("H")
                        End If
                        ' With W = H = 120, a 300×600 portrait gives ar 0.5 and a size of 120×240,
                        ' and a 600×300 landscape gives 240×120. The dimensions are rounded to
                        ' whole pixels, and the proportions hold only when W equals H.
                        If WImage <> 0 And HImage <> 0 Then
                            If ImageOrig.Width <= ImageOrig.Height Then
                                Dim ar As Single = ImageOrig.Width / ImageOrig.Height
                                TextEdit1.Image = New Bitmap(ImageOrig, New Size(WImage, HImage / ar))
                            Else
                                Dim ar As Single = ImageOrig.Height / ImageOrig.Width
                                TextEdit1.Image = New Bitmap(ImageOrig, New Size(WImage / ar, HImage))
                            End If
                        End If
                        ' Each load gets a fresh GUID. The previous file id, if any, is taken from
                        ' the old JSON and passed through MMain.DB.TogliFileInSospeso with the
                        ' pending list, and its result is recorded as GGUIDRifOLD.
                        Dim GUIDFile As Guid = Guid.NewGuid()
                        Dim GFS As String = GUIDFile.ToString()
                        Dim OLDGuidFile As String = ""
                        If Not _ValoreCampo = "" Then
                            Dim _ValoreCampoDES As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(_ValoreCampo)
                            OLDGuidFile = _ValoreCampoDES("gguidfile").ToString

                            OLDGuidFile = MMain.DB.TogliFileInSospeso(Me.Dettaglio.ElencoTEMPFile, OLDGuidFile)
                        End If
                        ' The new value stores the full path as "nomefile" together with a "tid"
                        ' from MMain.NT.NTID(). It never writes a "link" key, so a later delete of
                        ' this image queues a deletion record unless one for the id is already
                        ' pending.
                        Dim dd As New Dictionary(Of String, String)
                        dd.Add("gguidfile", GFS)
                        dd.Add("nomefile", FDialog1.FileName)

                        dd.Add("tid", MMain.NT.NTID())
                        ValoreCampo(False) = JsonConvert.SerializeObject(dd)
                        ' Mirrors the new JSON into the shared field list so the record being
                        ' edited sees the same value.
                        ElencoCampi(_Campo.NomeCampo).ValoreCampo = _ValoreCampo

                        ' The pending insert keeps both the original image and the displayed,
                        ' possibly scaled, one as its thumbnail. It is keyed by the new GUID, so
                        ' Add cannot collide with an earlier entry.
                        Dim TEMP As New CDati.CTEMPFile
                        TEMP.NomeFileIniziale = FDialog1.FileName
                        TEMP.Tipo = CDati.CTEMPFile.TipoFile.Immagine
                        TEMP.GGUIDCampo = _Campo.GGUID
                        TEMP.Operazione = CDati.CTEMPFile.TipoOperazione.Inserimento
                        TEMP.GGUIDRif = GFS
                        TEMP.GGUIDRifOLD = OLDGuidFile
                        TEMP.NomeCampo = _Campo.NomeCampo
                        TEMP.NomeTabella = _Campo.NomeTabella
                        TEMP.File = ImageOrig
                        TEMP.Thumb = TextEdit1.Image
                        Me.Dettaglio.ElencoTEMPFile.Add(GFS, TEMP)
                        RaiseEvent CambioValore(Me._Campo)
                    End If
                Case 2

                    ' Viewing is possible only when MMain.NT.Sistema is set, and it needs a stored
                    ' value; an empty value reports an error and stops.
                    If Not IsNothing(MMain.NT.Sistema) Then
                        If _ValoreCampo = "" Then
                            If Not IsNothing(MMain.FM) Then
                                MMain.FM.VisualizzaErrore(MMain.NT.TR("NOIMAGEUPLOAD"))
                            End If
                            Exit Sub
                        End If

                        Dim _ValoreCampoDES As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(_ValoreCampo)
                        ' Looks up the file bytes in local storage by table and file id; Nothing
                        ' means the file is not held locally.
                        Dim DatiImmagine As Byte() = MMain.DB.RecuperaFile(MMain.NT.Sistema, _Campo.NomeTabella, _ValoreCampoDES("gguidfile").ToString)
                        If IsNothing(DatiImmagine) Then
                            ' On a cloud system the user is asked whether to download. The Yes and
                            ' No items carry "SCARICASI" and "SCARICANO" in their Tag arrays for
                            ' PremoBottonePOP, and the menu opens at the mouse position. Otherwise
                            ' the picture already in the editor is shown instead.
                            If MMain.NT.Sistema.Cloud Then
                                MMain.FM.ResettaPopMenu()
                                MMain.FM.AggiungiTestoPopMenu(MMain.NT.TR("IMAGECLOUD?"), My.Resources.Resources.diskette32, True)
                                AddHandler MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("YES"), New Object() {"SCARICASI"}, My.Resources.Resources.checkmark32, True).ItemClick, AddressOf PremoBottonePOP
                                AddHandler MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("NO"), New Object() {"SCARICANO"}, My.Resources.Resources.close32, True).ItemClick, AddressOf PremoBottonePOP
                                MMain.FM.PM.AddItems(MMain.FM.BottoniMenuPop.ToArray)
                                MMain.FM.PM.ShowPopup(MousePosition)
                            Else
                                Dim FI As New FImmagine
                                FI.PictureEdit1.Image = TextEdit1.Image
                                FI.ShowDialog()
                                FI.Dispose()
                            End If
                            Exit Sub
                        Else
                            ' Decodes the stored bytes into an image, shows it in a modal
                            ' FImmagine and disposes it once the dialog closes.
                            Dim U As System.IO.MemoryStream = New System.IO.MemoryStream(DatiImmagine)
                            Dim fotodasalvare As Image = Image.FromStream(U)
                            Dim FI As New FImmagine
                            FI.PictureEdit1.Image = fotodasalvare
                            FI.ShowDialog()
                            FI.Dispose()
                            fotodasalvare.Dispose()

                        End If
                    End If

            End Select
        Catch ex As Exception
            If Not IsNothing(MMain.FM) Then
                MMain.FM.VisualizzaErrore(ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Handles the popup built for tag 2 by switching on the first element of the item's Tag array.
    ''' </summary>
    Sub PremoBottonePOP(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
        Select Case e.Item.Tag(0)
            Case "SCARICASI"
                Dim _ValoreCampoDES As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(_ValoreCampo)
                Dim SINC As New CSincro()
                ' Downloads the file for the current account, system, table and file id. Failures
                ' come back through MMain.Errore, and the handler stops only when nothing was
                ' returned and the error code differs from "E000".
                Dim IMG = SINC.ScaricaFile(MMain.NT.AccountMCP(MMain.NT.AccountAttuale), MMain.NT.Sistema, _Campo.NomeTabella, _ValoreCampoDES("gguidfile").ToString, False, MMain.Errore)
                If IsNothing(IMG) And MMain.Errore.CodiceErrore <> "E000" Then
                    'Visualizzazione Errore
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If
                Dim U As System.IO.MemoryStream = New System.IO.MemoryStream(IMG)
                Dim fotodasalvare As Image = Image.FromStream(U)
                ' Saves the downloaded image locally under the same id and original file name. On
                ' success it queues an insert record with no previous id, shows a 120×120 scaled
                ' copy in the editor as the thumbnail, and opens the full image. Add needs no
                ' record for this id to be pending already.
                If Not MMain.DB.InserisciFile(MMain.NT.Sistema, _Campo.NomeTabella, _ValoreCampoDES("gguidfile").ToString, _ValoreCampoDES("nomefile").ToString, fotodasalvare, CDati.CTEMPFile.TipoFile.Immagine, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                Else
                    Dim File As New CDati.CTEMPFile
                    'Inserisco il file nell'array temp file in modalità "I"
                    File.NomeFileIniziale = _ValoreCampoDES("nomefile").ToString
                    File.Tipo = CDati.CTEMPFile.TipoFile.Immagine
                    File.GGUIDCampo = _Campo.GGUID
                    File.Operazione = CDati.CTEMPFile.TipoOperazione.Inserimento
                    File.GGUIDRif = _ValoreCampoDES("gguidfile").ToString
                    File.GGUIDRifOLD = ""
                    File.NomeCampo = _Campo.NomeCampo
                    File.NomeTabella = _Campo.NomeTabella
                    File.File = fotodasalvare
                    Me.TextEdit1.Image = MMain.NT.ScalaImmagine(fotodasalvare, 120, 120, False)
                    File.Thumb = Me.TextEdit1.Image
                    Me.Dettaglio.ElencoTEMPFile.Add(File.GGUIDRif, File)

                    Dim FI As New FImmagine
                    FI.PictureEdit1.Image = fotodasalvare
                    FI.ShowDialog()
                    FI.Dispose()
                End If

            ' Choosing No does nothing further; the menu simply closes.
            Case "SCARICANO"
        End Select
    End Sub
End Class
