Imports DevExpress.XtraVerticalGrid

''' <summary>
''' A field of a card shown as a row of the card's vertical grid (CDati.AggiungiRigaGriglia makes
''' the row and its editor: text, numbers, dates through CBoxData, lists, checks, colours, links...).
''' The row's Tag is this object and Riga is the row. The value is the row's value: setting
''' ValoreCampo(False), as the grid's edits, the date pop-up and scripts do, raises CambioValore,
''' which the card turns into the field's new value.
''' </summary>
Friend Class CRigaVerticale
    Implements IControlloCampo

    Public Event CampoLasciato(sender As Object, e As EventArgs) Implements IControlloCampo.CampoLasciato
    Public Event CambioValore(ByVal Campo As Object) Implements IControlloCampo.CambioValore

    Public Property Riga As Rows.BaseRow
    Public Property Campo As CDati.CCampoControllo Implements IControlloCampo.Campo
    Public Property Dettaglio As IDettaglio Implements IControlloCampo.Dettaglio
    Public Property ElencoCampi As Dictionary(Of String, CDati.CCampoControllo) Implements IControlloCampo.ElencoCampi
    Public Property Chiave As String = "" Implements IControlloCampo.Chiave
    Public Property Bloccato As Boolean Implements IControlloCampo.Bloccato
    Public Property Obbligatorio As Boolean Implements IControlloCampo.Obbligatorio
    Public Property PaginaTab As DevExpress.XtraTab.XtraTabPage Implements IControlloCampo.PaginaTab
    Public Property Cella As CCella Implements IControlloCampo.Cella
    Public Property AltezzaControllo As Integer = -1 Implements IControlloCampo.AltezzaControllo
    Public Property ColoreBordo As Color Implements IControlloCampo.ColoreBordo
    Public Property FontEtichetta As Font Implements IControlloCampo.FontEtichetta
    Public Property AnchorC As AnchorStyles Implements IControlloCampo.AnchorC
    Public Property Margini As Padding Implements IControlloCampo.Margini
    Public Property DockC As DockStyle Implements IControlloCampo.DockC
    Public Property WidthC As Integer Implements IControlloCampo.WidthC
    Public Property TopC As Integer Implements IControlloCampo.TopC
    Public Property LeftC As Integer Implements IControlloCampo.LeftC
    Public Property ColoreEtichetta As Color Implements IControlloCampo.ColoreEtichetta

    Default Public Property ValoreCampo(BloccoMODATT As Boolean) As Object Implements IControlloCampo.ValoreCampo
        Get
            Return Riga.Properties.Value
        End Get
        Set(value As Object)
            Bloccato = BloccoMODATT
            Riga.Properties.Value = value
            If Not BloccoMODATT Then RaiseEvent CambioValore(Campo)
            Bloccato = False
        End Set
    End Property

    ''' <summary>The row's value as text, as the date pop-up and the lookups show it.</summary>
    Public Property Text As String
        Get
            Return If(IsNothing(Riga.Properties.Value) OrElse IsDBNull(Riga.Properties.Value), "", Riga.Properties.Value.ToString)
        End Get
        Set(value As String)
            ValoreCampo(False) = value
        End Set
    End Property

    ''' <summary>Called by the card when the grid's focus leaves this row.</summary>
    Public Sub Lasciato()
        RaiseEvent CampoLasciato(Me, EventArgs.Empty)
    End Sub

    Public Sub ImpostaFocus() Implements IControlloCampo.ImpostaFocus
        MMain.NT.TabCampo(Me)
        If Not IsNothing(Riga.Grid) Then
            Riga.Grid.Focus()
            Riga.Grid.FocusedRow = Riga
        End If
    End Sub

    Private _Editabile As Boolean = True
    Public Property Editabile As Boolean Implements IControlloCampo.Editabile
        Get
            Return _Editabile
        End Get
        Set(value As Boolean)
            _Editabile = value
            Riga.Properties.ReadOnly = Not value
            If Not value Then Riga.Appearance.BackColor = MMain.NT.ColoreDisattivatoCampo
        End Set
    End Property

    Public Property Visualizzabile As Boolean Implements IControlloCampo.Visualizzabile
        Get
            Return Riga.Visible
        End Get
        Set(value As Boolean)
            Riga.Visible = value
        End Set
    End Property
    Public Property VisibleC As Boolean Implements IControlloCampo.VisibleC
        Get
            Return Riga.Visible
        End Get
        Set(value As Boolean)
            Riga.Visible = value
        End Set
    End Property
    Public Property HeightC As Integer Implements IControlloCampo.HeightC
        Get
            Return Riga.Height
        End Get
        Set(value As Integer)
            Riga.Height = value
        End Set
    End Property
    Public Property Etichetta As String Implements IControlloCampo.Etichetta
        Get
            Return Riga.Properties.Caption
        End Get
        Set(value As String)
            Riga.Properties.Caption = value & If(Obbligatorio, "*", "")
        End Set
    End Property
    Public Property ColoreSfondoCampo As Color Implements IControlloCampo.ColoreSfondoCampo
        Get
            Return Riga.Appearance.BackColor
        End Get
        Set(value As Color)
            Riga.Appearance.BackColor = value
            If Not IsNothing(Riga.Grid) Then Riga.Grid.Refresh()
        End Set
    End Property
    Public Property ColoreCampo As Color Implements IControlloCampo.ColoreCampo
        Get
            Return Riga.Appearance.ForeColor
        End Get
        Set(value As Color)
            Riga.Appearance.ForeColor = value
        End Set
    End Property
    Public Property FontCampo As Font Implements IControlloCampo.FontCampo
        Get
            Return Riga.Appearance.Font
        End Get
        Set(value As Font)
            Riga.Appearance.Font = value
        End Set
    End Property

End Class
