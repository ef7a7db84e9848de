Imports Newtonsoft.Json.Linq

''' <summary>
''' "My &lt;program&gt;": the page of the online account (NT.AccountAttuale, signed in through
''' FLoginServer). Its header shows the account's mail and support minutes; CTabella1 lists, read
''' only, what the account holds on the server (action user_items: the type as DB.TipiMyIxrirex names
''' it, name, description, date). Aggiorna reads the account again, then its items; CaricaDati reads
''' the items.
''' </summary>
Friend Class CMyIxrirex

    Public PaginaTAB As DevExpress.XtraTab.XtraTabPage = Nothing
    ''' <summary>
    ''' Each pair is the name of a grid column and the translation key of its caption; both the grid
    ''' columns and NuovaTabella are built from this one list, so the table's columns always match
    ''' the grid's.
    ''' </summary>
    Private Shared ReadOnly Colonne()() As String = {New String() {"tipo", "TYPE"}, New String() {"nome", "NAME"}, New String() {"descrizione", "DESCRIPTION"}, New String() {"data", "DATE"}}

    Public Sub New()
        InitializeComponent()
        BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
        ' Every built-in button of the table is hidden, so the update button added next is the
        ' only action the page offers.
        For Each Tipo As CTabella.TipoBottone In [Enum].GetValues(GetType(CTabella.TipoBottone))
            CTabella1.VisualizzaBottone(Tipo) = False
        Next
        CTabella1.AggiungiBottone(NT.TR("UPDATE"), "AGGIORNA", My.Resources.refresh16)
        For Each Colonna As String() In Colonne
            DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, Colonna(0), NT.TR(Colonna(1)), 200, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, Errore)
        Next
        ' An empty table with the same columns, so the grid is laid out before the server is asked
        ' for anything.
        CTabella1.TabellaDati = NuovaTabella()
        LabelControl1.Text = NT.AccountMCP(NT.AccountAttuale).MailAccount
    End Sub

    Private Function NuovaTabella() As DataTable
        Dim Tabella As New DataTable
        For Each Colonna As String() In Colonne
            Tabella.Columns.Add(Colonna(0), GetType(String))
        Next
        Return Tabella
    End Function

    Public Sub Aggiorna()
        Dim Account As CPocketSell.CSettaggi = NT.AccountMCP(NT.AccountAttuale)
        Try
            ' The server's answer to user_login, read with the account's token escaped for the
            ' query string; if the call throws or gives no "user", the catch shows the error and
            ' returns before the items are read.
            Dim Utente As JObject = NT.ChiamaServer("user_login", "&token=" & Uri.EscapeDataString(Account.TokenAccount))("user")
            Account.MailAccount = Utente.Value(Of String)("user_mail")
            Account.MinutiAssistenza = Utente.Value(Of Single)("assistenza_minuti")
            LabelControl1.Text = Account.MailAccount & "    " & NT.TR("TIMEASSIST") & ": " & Account.MinutiAssistenza & " " & NT.TR("MINUASS")
        Catch ex As Exception
            Errore.CodiceErrore = "E472"
            Errore.MessaggioErrore = ex.Message
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End Try
        CaricaDati()
    End Sub

    Public Sub CaricaDati()
        Try
            ' The items go into a new table, which replaces the grid's only after every item was
            ' read, so a failure leaves the previous list on screen.
            Dim Tabella As DataTable = NuovaTabella()
            For Each Elemento As JObject In NT.ChiamaServer("user_items", "&token=" & Uri.EscapeDataString(NT.AccountMCP(NT.AccountAttuale).TokenAccount))("items")
                Dim Tipo As Integer = Elemento.Value(Of Integer)("type")
                ' A type outside the list DB.TipiMyIxrirex shows as empty text: with three names,
                ' type 3 or -1 gives "".
                Tabella.Rows.Add(If(Tipo >= 0 And Tipo < DB.TipiMyIxrirex.Count, DB.TipiMyIxrirex(Tipo), ""), Elemento.Value(Of String)("name"), Elemento.Value(Of String)("description"), Elemento.Value(Of String)("date"))
            Next
            CTabella1.TabellaDati = Tabella
        Catch ex As Exception
            Errore.CodiceErrore = "E473"
            Errore.MessaggioErrore = ex.Message
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End Try
    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        ' The update button is the only one shown, and it reads both the account and its items
        ' again.
        If Verbo = "AGGIORNA" Then Aggiorna()
    End Sub

End Class
