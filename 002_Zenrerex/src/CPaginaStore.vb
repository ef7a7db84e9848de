Imports Newtonsoft.Json.Linq

''' <summary>
''' The add-ons page: CaricaStore lists in CTabella1, read only, what the server's store offers
''' (action store_list: the type as DB.TipiMyIxrirex names it, name, description, price). Its button
''' opens the store in the browser (FMain.VaiAECommerce), where nothing is paid.
''' </summary>
Friend Class CPaginaStore

    Public PaginaTAB As DevExpress.XtraTab.XtraTabPage = Nothing
    ''' <summary>
    ''' Each pair holds a DataTable column name and the translation key for its header. The same
    ''' order sets both the grid columns built in New and the four values CaricaStore adds to each
    ''' row.
    ''' </summary>
    Private Shared ReadOnly Colonne()() As String = {New String() {"tipo", "TYPE"}, New String() {"nome", "NAME"}, New String() {"descrizione", "DESCRIPTION"}, New String() {"prezzo", "PRICE"}}

    Public Sub New()
        InitializeComponent()
        BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
        LabelControl1.Text = NT.TR("ADDCOMPONENTS")
        ' Every built-in table button is hidden, so the ORDINA button added next is the only one
        ' shown.
        For Each Tipo As CTabella.TipoBottone In [Enum].GetValues(GetType(CTabella.TipoBottone))
            CTabella1.VisualizzaBottone(Tipo) = False
        Next
        CTabella1.AggiungiBottone(NT.TR("ORDER"), "ORDINA", My.Resources.rete16)
        For Each Colonna As String() In Colonne
            DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, Colonna(0), NT.TR(Colonna(1)), 200, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, Errore)
        Next
    End Sub

    Public Function CaricaStore(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' A new DataTable is built on every call, so the grid's rows are replaced rather than
            ' appended to.
            Dim Tabella As New DataTable
            For Each Colonna As String() In Colonne
                Tabella.Columns.Add(Colonna(0), GetType(String))
            Next
            For Each Articolo As JObject In NT.ChiamaServer("store_list")("items")
                ' A type outside the bounds of DB.TipiMyIxrirex shows as an empty cell. For
                ' example, with three names, type 3 or -1 gives "".
                Dim Tipo As Integer = Articolo.Value(Of Integer)("type")
                Tabella.Rows.Add(If(Tipo >= 0 And Tipo < DB.TipiMyIxrirex.Count, DB.TipiMyIxrirex(Tipo), ""), Articolo.Value(Of String)("name"), Articolo.Value(Of String)("description"), Articolo.Value(Of String)("price"))
            Next
            CTabella1.TabellaDati = Tabella
        Catch ex As Exception
            errore.CodiceErrore = "E474"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Try
            ' Only the ORDINA verb has an effect here.
            If Verbo = "ORDINA" Then FM.VaiAECommerce()
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

End Class
