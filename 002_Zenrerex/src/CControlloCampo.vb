Imports DevExpress.XtraEditors

''' <summary>
''' What the card's own field controls (CSottoTabella, CAlbero, CPosizioneGeografica, CFirma, CFile,
''' CStatoDocumento, CCheck) share, as CImmagine does it: a label over an editor (the derived
''' control's TextEdit1, given by Editor), the layout and colours of NT, and the value. Setting
''' ValoreCampo(False) is a change made by the user or a script: the control shows it and raises
''' CambioValore, which the card turns into the field's new value; ValoreCampo(True) only shows it.
''' </summary>
Friend Class CControlloCampo
    Implements IControlloCampo

    ''' <summary>
    ''' Raised from the Leave handler that Collega attaches to the editor, after the control's
    ''' background has taken the editor's colour again.
    ''' </summary>
    Public Event CampoLasciato(sender As Object, e As EventArgs) Implements IControlloCampo.CampoLasciato
    ''' <summary>
    ''' The argument is the field descriptor (Campo), not the new value; a listener reads the value
    ''' back through ValoreCampo.
    ''' </summary>
    Public Event CambioValore(ByVal Campo As Object) Implements IControlloCampo.CambioValore

    Public Property PaginaTab As DevExpress.XtraTab.XtraTabPage Implements IControlloCampo.PaginaTab
    Public Property ContenitoreScroll As XtraScrollableControl
    Public Property Cella As CCella Implements IControlloCampo.Cella
    Public Property AltezzaControllo As Integer = -1 Implements IControlloCampo.AltezzaControllo
    ''' <summary>
    ''' The default comes from NT when the control is built; the Paint handler draws it as a solid
    ''' border.
    ''' </summary>
    Public Property ColoreBordo As Color = MMain.NT.ColoreBordoControllo Implements IControlloCampo.ColoreBordo
    Public Property Dettaglio As IDettaglio Implements IControlloCampo.Dettaglio
    Public Property Chiave As String = "" Implements IControlloCampo.Chiave
    Public Property Bloccato As Boolean Implements IControlloCampo.Bloccato
    Public Property Obbligatorio As Boolean Implements IControlloCampo.Obbligatorio
    Public Property ElencoCampi As New Dictionary(Of String, CDati.CCampoControllo) Implements IControlloCampo.ElencoCampi

    ''' <summary>The derived control's editor (its TextEdit1).</summary>
    Protected Overridable ReadOnly Property Editor As Control
        Get
            ' Each derived control must override this. Collega, ImpostaFocus, Visualizzabile and
            ' the colour and font properties use Editor without checking it; only the Resize
            ' handler tests for Nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>Called by the derived control after its InitializeComponent, once Editor exists.</summary>
    Protected Sub Collega()
        ' Only a DevExpress editor (BaseEdit) gets NT's setup; any other editor gets just the
        ' handlers below.
        If TypeOf Editor Is BaseEdit Then MMain.NT.InizializzaControlloCampo(Editor, LabelControl1, Me)
        AddHandler Editor.Leave, Sub(s, e)
                                     BackColor = Editor.BackColor
                                     RaiseEvent CampoLasciato(Me, e)
                                 End Sub
        ' ContenitoreScroll stays Nothing unless the card sets it before the editor gets focus.
        AddHandler Editor.GotFocus, Sub(s, e) If TypeOf Editor Is BaseEdit Then MMain.NT.FocusCampo(Me, Editor, ContenitoreScroll)
        ' A click on the label focuses the editor, but only while the editor is shown.
        AddHandler LabelControl1.Click, Sub(s, e) If Editor.Visible Then Editor.Focus()
    End Sub

    Public Sub ImpostaFocus() Implements IControlloCampo.ImpostaFocus
        ' NT.TabCampo runs before the editor takes focus.
        MMain.NT.TabCampo(Me)
        Editor.Focus()
    End Sub

    Public Property Visualizzabile As Boolean Implements IControlloCampo.Visualizzabile
        Get
            ' This reads the editor's visibility, not the control's own Visible, which VisibleC
            ' reads.
            Return Editor.Visible
        End Get
        Set(value As Boolean)
            ' Only False has an effect: NT restyles the editor and label as not visible, and
            ' setting True afterwards leaves that style in place.
            If Not value Then MMain.NT.StileControlloCampoNONVisualizzabile(Editor, LabelControl1, Me)
        End Set
    End Property

    Private _Editabile As Boolean = True
    ''' <summary>A control that is not editable shows its value and keeps the buttons that only read it.</summary>
    Public Overridable Property Editabile As Boolean Implements IControlloCampo.Editabile
        Get
            Return _Editabile
        End Get
        Set(value As Boolean)
            _Editabile = value
            ' For an editor that is not a BaseEdit, only the flag changes, and the derived control
            ' must check Editabile itself, as CCheck does before it writes a value.
            If TypeOf Editor Is BaseEdit Then CType(Editor, BaseEdit).Properties.ReadOnly = Not value
        End Set
    End Property

    Private _ValoreCampo As Object = Nothing
    ''' <summary>
    ''' Trace: ValoreCampo(True) = 5 shows 5 with Bloccato True and raises nothing.
    ''' ValoreCampo(False) = 5 shows 5 and then raises CambioValore(Campo). Either way Bloccato is
    ''' False afterwards.
    ''' </summary>
    Default Public Property ValoreCampo(BloccoMODATT As Boolean) As Object Implements IControlloCampo.ValoreCampo
        Get
            Return _ValoreCampo
        End Get
        Set(value As Object)
            ' Bloccato holds the flag only while the set runs, so code that reacts to the shown
            ' value can tell whether the change came from a load.
            Bloccato = BloccoMODATT
            _ValoreCampo = value
            ' Mostrando makes the editor's own change events, such as CCheck's EditValueChanged,
            ' ignore the value being shown. Finally clears the flag even if MostraValore throws.
            Mostrando = True
            Try
                MostraValore(value)
            Finally
                Mostrando = False
            End Try
            ' The event fires after Mostrando is cleared, so the card sees a finished display.
            If Not BloccoMODATT Then RaiseEvent CambioValore(Campo)
            Bloccato = False
        End Set
    End Property

    ''' <summary>True while a value is being shown, so that the editor's own change events are not taken for the user's.</summary>
    Protected Mostrando As Boolean

    ''' <summary>Shows a value in the editor; each control shows it in its own way.</summary>
    Protected Overridable Sub MostraValore(Valore As Object)
        ' Nothing and DBNull show as empty text, and every other value shows through ToString.
        ' CCheck overrides this to show 1 or 0.
        Editor.Text = If(IsNothing(Valore) OrElse IsDBNull(Valore), "", Valore.ToString)
    End Sub

    ''' <summary>What a control prepares once it knows its field (buttons, pop-ups).</summary>
    Protected Overridable Sub CampoImpostato()
    End Sub

    ''' <summary>
    ''' The field starts as an empty CCampoControllo rather than Nothing, so readers such as
    ''' CambioValore get an object even before the card sets one.
    ''' </summary>
    Private _Campo As New CDati.CCampoControllo
    Public Property Campo As CDati.CCampoControllo Implements IControlloCampo.Campo
        Get
            Return _Campo
        End Get
        Set(value As CDati.CCampoControllo)
            _Campo = value
            ' NT styles a BaseEdit editor and its label from the field, while any other editor
            ' only takes the field's label text. CampoImpostato runs last, so a derived control
            ' sees the field already applied.
            If TypeOf Editor Is BaseEdit Then MMain.NT.StileControlloCampoMobile(Editor, LabelControl1, _Campo, Me) Else LabelControl1.Text = _Campo.EtichettaCampo
            CampoImpostato()
        End Set
    End Property

    Private _Etichetta As String = ""
    ''' <summary>Obbligatorio must be set first: a required field's label ends with "*".</summary>
    Public Property Etichetta As String Implements IControlloCampo.Etichetta
        Get
            Return _Etichetta
        End Get
        Set(value As String)
            ' With Obbligatorio True and value "Name", the label reads "Name*". Changing
            ' Obbligatorio later does not update a label that is already set.
            _Etichetta = value & If(Obbligatorio, "*", "")
            LabelControl1.Text = _Etichetta
            ' A blank label hides LabelControl1, and nothing here shows it again when a later
            ' label is not blank.
            If Trim(_Etichetta) = "" Then LabelControl1.Visible = False
        End Set
    End Property

    Public Property ColoreCampo As Color Implements IControlloCampo.ColoreCampo
        Get
            Return Editor.ForeColor
        End Get
        Set(value As Color)
            Editor.ForeColor = value
        End Set
    End Property
    Public Property ColoreEtichetta As Color Implements IControlloCampo.ColoreEtichetta
        Get
            Return LabelControl1.ForeColor
        End Get
        Set(value As Color)
            LabelControl1.ForeColor = value
        End Set
    End Property
    Public Property ColoreSfondoCampo As Color Implements IControlloCampo.ColoreSfondoCampo
        Get
            Return Editor.BackColor
        End Get
        Set(value As Color)
            Editor.BackColor = value
            ' The control's own background follows the editor's so the area inside the drawn
            ' border matches it.
            BackColor = value
        End Set
    End Property
    Public Property FontEtichetta As Font Implements IControlloCampo.FontEtichetta
        Get
            Return LabelControl1.Font
        End Get
        Set(value As Font)
            LabelControl1.Font = value
        End Set
    End Property
    Public Property FontCampo As Font Implements IControlloCampo.FontCampo
        Get
            Return Editor.Font
        End Get
        Set(value As Font)
            Editor.Font = value
        End Set
    End Property

    ''' <summary>
    ''' The C properties map the IControlloCampo layout members directly onto the control's own
    ''' Control properties, with no conversion.
    ''' </summary>
    Public Property HeightC As Integer Implements IControlloCampo.HeightC
        Get
            Return Height
        End Get
        Set(value As Integer)
            Height = value
        End Set
    End Property
    Public Property WidthC As Integer Implements IControlloCampo.WidthC
        Get
            Return Width
        End Get
        Set(value As Integer)
            Width = value
        End Set
    End Property
    Public Property TopC As Integer Implements IControlloCampo.TopC
        Get
            Return Top
        End Get
        Set(value As Integer)
            Top = value
        End Set
    End Property
    Public Property LeftC As Integer Implements IControlloCampo.LeftC
        Get
            Return Left
        End Get
        Set(value As Integer)
            Left = value
        End Set
    End Property
    Public Property AnchorC As AnchorStyles Implements IControlloCampo.AnchorC
        Get
            Return Anchor
        End Get
        Set(value As AnchorStyles)
            Anchor = value
        End Set
    End Property
    Public Property Margini As Padding Implements IControlloCampo.Margini
        Get
            Return Margin
        End Get
        Set(value As Padding)
            Margin = value
        End Set
    End Property
    Public Property DockC As DockStyle Implements IControlloCampo.DockC
        Get
            Return Dock
        End Get
        Set(value As DockStyle)
            Dock = value
        End Set
    End Property
    Public Property VisibleC As Boolean Implements IControlloCampo.VisibleC
        Get
            Return Visible
        End Get
        Set(value As Boolean)
            Visible = value
        End Set
    End Property

    Private Sub CControlloCampo_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' The border is drawn over DisplayRectangle in ColoreBordo on every paint, so a new
        ' ColoreBordo appears at the next repaint.
        ControlPaint.DrawBorder(e.Graphics, DisplayRectangle, ColoreBordo, ButtonBorderStyle.Solid)
    End Sub

    Private Sub CControlloCampo_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Editor is Nothing in the base class and, in a derived control, until its editor exists.
        ' Once it exists, NT lays out the label and editor for the new size.
        If Not IsNothing(Editor) Then MMain.NT.RidimensionaCampo(Editor, LabelControl1, Me)
    End Sub

End Class
