''' <summary>
''' A field's control on a record card. The value is its Default property, so callers write
''' Controllo(BloccoMODATT) = valore; BloccoMODATT True sets the value without marking the card
''' as modified.
''' </summary>
Friend Interface IControlloCampo
    Sub ImpostaFocus()
    Event CampoLasciato(sender As Object, e As EventArgs)
    Property Visualizzabile As Boolean
    Property HeightC As Integer
    Property WidthC As Integer
    Property TopC As Integer
    Property LeftC As Integer
    Property AnchorC As AnchorStyles
    Property Margini As Padding
    Property DockC As DockStyle
    Property Cella As CCella
    Property AltezzaControllo As Integer
    Property ColoreCampo As Color
    Property ColoreEtichetta As Color
    Property ColoreBordo As Color
    Property FontEtichetta As Font
    Property FontCampo As Font
    Property Dettaglio As IDettaglio
    Property ColoreSfondoCampo As Color
    Property Chiave As String
    Property Bloccato As Boolean
    Event CambioValore(Campo As Object)
    Property Obbligatorio As Boolean
    Default Property ValoreCampo(BloccoMODATT As Boolean) As Object
    Property Editabile As Boolean
    Property Campo As CDati.CCampoControllo
    Property ElencoCampi As Dictionary(Of String, CDati.CCampoControllo)
    Property Etichetta As String
    Property VisibleC As Boolean
    ''' <summary>
    ''' The card's tab page that holds the control; TabCampo selects it before the focus moves.
    ''' </summary>
    Property PaginaTab As DevExpress.XtraTab.XtraTabPage
End Interface
