Imports Newtonsoft.Json.Linq

''' <summary>
''' An open record card: the desktop card (CDettaglio, in a tab) or the window card
''' (CDettaglioMobile, in an FDettaglioA). ElencoCampi holds every field of the record, system and
''' companion columns included, keyed by field name; TabelleAggiuntive holds the sub-tables keyed
''' by lower-case table name.
''' </summary>
Friend Interface IDettaglio
    Property NomeTabella As String
    Property GGUID As String
    Sub SettaGGUID(GGUID As String)
    Property TabellaDB As CDati.CTabellaDB
    ReadOnly Property ElencoCampi As Dictionary(Of String, CDati.CCampoControllo)
    ReadOnly Property TabelleAggiuntive As Dictionary(Of String, CTabella)
    ReadOnly Property SottoTabelleLocali As Dictionary(Of String, CBOXSottoTabella)
    ReadOnly Property Ripartitori As List(Of CLRipartitore)
    ReadOnly Property ElencoTEMPFile As Dictionary(Of String, CDati.CTEMPFile)
    ReadOnly Property ListaPannelli As List(Of IPanelE)
    ReadOnly Property DocumentiInSospeso As CDocumentiSospeso
    ReadOnly Property ControlloUTA As IUTA
    ReadOnly Property ControlloPromemoria As CNotifiche

    ' Field names by role, and the mail targets and duplication targets offered by the card menu.
    ReadOnly Property Contatori As List(Of String)
    ReadOnly Property Obbligatori As List(Of String)
    ReadOnly Property CampiNONDuplicabili As List(Of String)
    ReadOnly Property ListaUtenti As List(Of String)
    ReadOnly Property ElencoMail As List(Of String)
    ReadOnly Property ElencoTemplateMail As List(Of Object())
    ReadOnly Property TabelleDuplicazioni As List(Of Object())

    ' Expressions ({key, exp}), their keys, and the read and write triggers of the table.
    ReadOnly Property Espressioni As List(Of JObject)
    ReadOnly Property ChiaviEspressioni As Dictionary(Of String, Object)
    Property EspressioniDiverse As Boolean
    ReadOnly Property TriggerLettura As List(Of JObject)
    ReadOnly Property TriggerScrittura As List(Of JObject)

    ' Modified flags: MODATT for the card's fields; BLOCCAMODATT set while values are loaded.
    Property MODATT As Boolean
    ReadOnly Property MODATTTabelleAggiuntive As Boolean
    ReadOnly Property MODATTUTA As Boolean
    Property BLOCCAMODATT As Boolean
    Property BloccaSalvataggioPerScript As Boolean
    ReadOnly Property BloccaPromemoria As Boolean
    Property Editabile As Boolean

    ' Where the card is shown.
    Property Etichetta As String
    Property VoceMenu As DevExpress.XtraBars.Navigation.AccordionControlElement
    Property IconaBianca As Image
    Property FORMD As Form
    Property PaginaTAB As DevExpress.XtraTab.XtraTabPage
    Property TABPrecedente As DevExpress.XtraTab.XtraTabPage

    Sub CambioValoreCampo(Campo As CDati.CCampoControllo)
    Sub CambioValoreRepository(sender As Object, e As EventArgs)
    Sub BottoneElenco(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
    Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean
    Function ChiudiDettaglio(ByRef errore As CPocketSell.CErrore) As Boolean
    Sub VisualizzaPromemoria()
    Sub VisualizzaErrore(Messaggio As String)
    Sub VisualizzaWarning(Messaggio As String)
    Sub VisualizzaConferma(Messaggio As String)
End Interface
