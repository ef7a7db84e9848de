' Part of the server stand-in (stubs/Server, see MServer.vb): the store and the orders, with no
' payment. store_list gives the add-ons laid in store.json of the data folder
' ({"items": [{"type","name","description","price"}]}) to the store page (CPaginaStore). The pages
' that the program opens in the browser: shop (an order: LinkEcommerce with GeneraOrdine's
' parameters) is recorded in orders.log and answered as not paid, so nothing is ever bought; store
' (FMain.VaiAECommerce) lists the add-ons.
Imports System.Net

Module Negozio

    Private Function Articoli() As JArray
        If Not File.Exists(Dato("store.json")) Then Return New JArray
        Return CType(JObject.Parse(File.ReadAllText(Dato("store.json")))("items"), JArray)
    End Function

    <Azione("store_list")>
    Private Sub Elenco(R As CRichiesta)
        R.Rispondi(200, New JObject From {{"items", Articoli()}})
    End Sub

    <Azione("shop")>
    Private Sub Ordine(R As CRichiesta)
        Dim Voce As JObject = R.Parametri()
        Voce("paid") = False
        Registra("orders.log", Voce)
        R.RispondiTesto(200, "<html><body><h1>Order not paid</h1><p>No payment can be made here: nothing has been bought.</p></body></html>", "text/html")
    End Sub

    <Azione("store")>
    Private Sub Pagina(R As CRichiesta)
        Dim Testo As New Text.StringBuilder("<html><body><h1>Store</h1><ul>")
        For Each Articolo As JObject In Articoli()
            Testo.Append("<li>" & WebUtility.HtmlEncode(Articolo.Value(Of String)("name") & " - " & Articolo.Value(Of String)("description") & " - " & Articolo.Value(Of String)("price")) & "</li>")
        Next
        R.RispondiTesto(200, Testo.Append("</ul></body></html>").ToString(), "text/html")
    End Sub

End Module
