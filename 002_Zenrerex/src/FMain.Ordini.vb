' Builds e-commerce upgrade links and opens them, posts queued error reports to the server, and
' handles a few buttons and timers on the main form. GeneraOrdine picks a query string from four
' inputs: the requested TipoOrdine, the licence flags MMain.NT.VersioneStandard and VersionePro,
' the cloud state of the system, and whether the current account in MMain.NT.AccountMCP has a
' token. InviaErrori walks MMain.NT.ElencoMessaggiErrori and sends each entry as its own POST.
' Timer1 and Timer2 run one deferred task and stop on their first tick. Timer3 keeps ticking until
' MMain.NT.SINCRONIZZO is False, then starts a silent sync.
Imports System.Net
Imports Newtonsoft.Json
Imports DevExpress.XtraBars
Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' The errore parameter is ByRef, so a method bound to this delegate can hand an error object
    ''' back to whoever invoked it.
    ''' </summary>
    Public Delegate Sub CallBackAggiornaAnagrafiche(ByVal NomeTabella As String, ByVal Riga As DataRow, ByRef errore As CPocketSell.CErrore)
    Public Delegate Sub CallBackVisualizzaErrore(ByVal messaggio As String)
    Public Delegate Sub CallBackTitoloForm()
    Public Delegate Sub CallBackIconaSinc()
    Public Delegate Sub CallBackScattaOrologio(ByVal state As Object)
    ''' <summary>
    ''' GeneraOrdine has branches for Standard, Professional, CloudS/M/L and NuovoCloudS/M/L only.
    ''' Nessuno, CloudZero and NuovoCloudZero (both 9) leave the URL empty, so nothing is opened for
    ''' them.
    ''' </summary>
    Public Enum TipoOrdine
        Nessuno = 0
        Standard = 1
        Professional = 2
        CloudS = 3
        CloudM = 4
        CloudL = 5
        CloudZero = 9
        NuovoCloudS = 6
        NuovoCloudM = 7
        NuovoCloudL = 8
        NuovoCloudZero = 9
    End Enum

    ''' <summary>
    ''' One node of a menu tree: Padre links upward and Archivi holds child entries by string key.
    ''' Parametri and Archivi are created with each instance, so on a new object they are empty
    ''' rather than Nothing.
    ''' </summary>
    Friend Class CVoceMenu
        Public Voce As Navigation.AccordionControlElement = Nothing
        Public Modulo As CDati.CModulo = Nothing
        Public Parametri As New List(Of Object)
        Public StringaSQL As String = ""
        Public Etichetta As String = ""
        Public SottoEtichetta As String = ""
        Public Cestino As Integer = 0
        Public NumeroArchivio As Integer = 0
        Public VisualizzaArchivi As Boolean = False
        Public Padre As CVoceMenu = Nothing
        Public Archivi As New Dictionary(Of String, CVoceMenu)
    End Class

    ''' <summary>
    ''' Every URL is LinkEcommerce followed by parameters joined with "&amp;", so it extends
    ''' whatever query LinkEcommerce already holds. Only one branch matches a given Ordine. A
    ''' combination with no matching branch leaves strUrl empty, and the method then returns without
    ''' opening anything.
    ''' </summary>
    Public Sub GeneraOrdine(ByVal Sistema As CSistema, Ordine As TipoOrdine, Optional ByVal Seme As String = "", Optional ByVal Etichetta As String = "")
        '
        Dim strUrl As String = ""

        ' An empty Seme or Etichetta falls back to the values stored on Sistema, so callers may
        ' pass only the system and the order type.
        If Seme = "" Then Seme = Sistema.Seme
        'Se e' vuota prendo la label
        If Etichetta = "" Then Etichetta = Sistema.Etichetta

        ' The three new-cloud links always include the token parameter, even when TokenAccount is
        ' empty. They carry no upgrade_from or db fields, since no existing system is named.
        ' Example: NuovoCloudM with token "abc", seed "X" and label "Shop" gives LinkEcommerce &
        ' "&token=abc&seed=X&new_cloud=cloud_m&dblabel=Shop".
        If Ordine = TipoOrdine.NuovoCloudS Then strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&new_cloud=cloud_s" & "&dblabel=" & Etichetta
        If Ordine = TipoOrdine.NuovoCloudM Then strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&new_cloud=cloud_m" & "&dblabel=" & Etichetta
        If Ordine = TipoOrdine.NuovoCloudL Then strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&new_cloud=cloud_l" & "&dblabel=" & Etichetta

        If Ordine = TipoOrdine.Standard Then
            ' With a token the link gets a token field; without one the token field is left out
            ' entirely. Example, token "abc", NomeSistema "db1":
            ' "&token=abc&seed=X&upgrade_from=gratis&upgrade_to=standard&db=db1&dblabel=Shop".
            If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=gratis&upgrade_to=standard&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
            Else
                strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=gratis&upgrade_to=standard&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
            End If
        End If
        '
        If Ordine = TipoOrdine.Professional Then
            ' The starting tier is read from the licence flag: VersioneStandard True gives
            ' upgrade_from=standard, anything else gives upgrade_from=gratis. Both lead to
            ' upgrade_to=pro.
            If MMain.NT.VersioneStandard = True Then
                If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                    strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=standard&upgrade_to=pro&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                Else
                    strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=standard&upgrade_to=pro&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                End If
            Else
                If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                    strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=gratis&upgrade_to=pro&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                Else
                    strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=gratis&upgrade_to=pro&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                End If
            End If
        End If
        '
        'NO DB E STANDARD E PROFESSIONAL
        If Ordine = TipoOrdine.CloudS Then
            ' For a system that is not cloud, the pair of flags picks the starting tier: (False,
            ' False) gives gratis, (True, False) gives standard, (True, True) gives pro. Standard
            ' False with Pro True matches none of the three tests, so no URL is built.
            If MMain.NT.Sistema.Cloud = False Then
                If MMain.NT.VersioneStandard = False And MMain.NT.VersionePro = False Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=gratis&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=gratis&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
                If MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = False Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=standard&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=standard&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
                If MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=pro&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=pro&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
            Else
                ' On a cloud system the CloudS upgrade always starts from cloud_0, whatever the
                ' licence flags say.
                If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                    strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=cloud_0&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                Else
                    strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_0&upgrade_to=cloud_s&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                End If
            End If
        End If
        '
        If Ordine = TipoOrdine.CloudM Then
            ' Same tier mapping from the licence flags as CloudS, but the cloud test here reads
            ' Sistema.Cloud from the argument.
            If Sistema.Cloud = False Then
                If MMain.NT.VersioneStandard = False And MMain.NT.VersionePro = False Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=gratis&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=gratis&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
                If MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = False Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=standard&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=standard&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
                If MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=pro&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=pro&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
            Else
                ' A cloud system is upgraded to M only when both licence flags are True.
                ' TaglioCloud "0" (exact match) gives cloud_0. "s" in either case, or an empty
                ' string, gives cloud_s. Any other size, such as "m" or "l", builds no URL.
                If Sistema.TaglioCloud = "0" AndAlso (MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True) Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=cloud_0&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_0&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
                If (LCase(Sistema.TaglioCloud) = "s" Or Sistema.TaglioCloud = "") AndAlso (MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True) Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Seme & "&upgrade_from=cloud_s&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_s&upgrade_to=cloud_m&db=" & Sistema.NomeSistema & "&dblabel=" & Etichetta
                    End If
                End If
            End If
        End If
        '
        If Ordine = TipoOrdine.CloudL Then
            ' The CloudL block reads seed and label straight from Sistema.Seme and
            ' Sistema.Etichetta. The Seme and Etichetta arguments therefore have no effect on
            ' CloudL links.
            If Sistema.Cloud = False Then
                If MMain.NT.VersioneStandard = False And MMain.NT.VersionePro = False Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Sistema.Seme & "&upgrade_from=gratis&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=gratis&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    End If
                End If
                If MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = False Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Sistema.Seme & "&upgrade_from=standard&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=standard&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    End If
                End If
                If MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Sistema.Seme & "&upgrade_from=pro&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=pro&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    End If
                End If
            Else
                ' As in CloudM, a cloud system needs both licence flags True. Here "0", "s" and
                ' "m" are accepted as starting sizes.
                If Sistema.TaglioCloud = "0" AndAlso (MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True) Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_0&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_0&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    End If
                End If
                ' Unlike the CloudM block, an empty TaglioCloud is not treated as "s" here, so a
                ' cloud system with no recorded size builds no CloudL link.
                If LCase(Sistema.TaglioCloud) = "s" AndAlso (MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True) Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_s&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_s&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    End If
                End If
                ' Starting from "m" (any case) gives upgrade_from=cloud_m. A TaglioCloud of "l"
                ' builds no link.
                If LCase(Sistema.TaglioCloud) = "m" AndAlso (MMain.NT.VersioneStandard = True And MMain.NT.VersionePro = True) Then
                    If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount <> "" Then
                        strUrl = MMain.LinkEcommerce & "&token=" & MMain.NT.AccountMCP(MMain.NT.AccountAttuale).TokenAccount & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_m&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    Else
                        strUrl = MMain.LinkEcommerce & "&seed=" & Sistema.Seme & "&upgrade_from=cloud_m&upgrade_to=cloud_l&db=" & Sistema.NomeSistema & "&dblabel=" & Sistema.Etichetta
                    End If
                End If
            End If
        End If
        '
        If strUrl <> "" Then
            ' The Uri constructor throws if strUrl is not a valid absolute URI. AbsoluteUri
            ' returns the escaped form, so a label "My Shop" reaches Process.Start as My%20Shop.
            Dim urfWeb As New System.Uri(strUrl)
            Process.Start(urfWeb.AbsoluteUri)
        End If
    End Sub
    ''' <summary>
    ''' Each entry of MMain.NT.ElencoMessaggiErrori is read by the keys ida, lingua, codice, seme,
    ''' user and descrizione. The short values go into the query string and the description goes in
    ''' a JSON body. Entries are not removed from the list here.
    ''' </summary>
    Public Async Sub InviaErrori()
        '
        System.Net.ServicePointManager.Expect100Continue = False
        '
        Try
            '
            For Each ElemError In MMain.NT.ElencoMessaggiErrori
                '
                Dim Request As HttpWebRequest
                ' When IdAccount is 0 the user_mail field is left out. Otherwise the entry's
                ' "user" value is sent as user_mail. The other fields are the same in both forms.
                If MMain.NT.AccountMCP(MMain.NT.AccountAttuale).IdAccount = 0 Then
                    'Creo il Request
                    Request = MMain.NT.CreaConnessioneHTTP(MMain.NT.IndirizzoServer & "/_master/?action=stat_error&system=" & LCase(MMain.NomeProgramma) & "&ida=" & ElemError("ida") & "&lang=" & ElemError("lingua") & "&error_code=" & ElemError("codice") & "&seed=" & ElemError("seme"))
                Else
                    'Creo il Request
                    Request = MMain.NT.CreaConnessioneHTTP(MMain.NT.IndirizzoServer & "/_master/?action=stat_error&system=" & LCase(MMain.NomeProgramma) & "&ida=" & ElemError("ida") & "&user_mail=" & ElemError("user") & "&lang=" & ElemError("lingua") & "&error_code=" & ElemError("codice") & "&seed=" & ElemError("seme"))
                End If

                '
                'Setto la richiesta
                Request.ContentType = "application/json"
                ' The request is a POST whose parameters sit in the URL, with only the message
                ' text in the body.
                Request.Method = "POST"
                '
                'Inserisco il parametro mancante qua
                Dim dati As New Dictionary(Of String, String)
                ' The dictionary serialises as a single JSON object. Example: description
                ' "Timeout" becomes {"error_message":"Timeout"}, which is then UTF-8 encoded into
                ' postBytes.
                dati.Add("error_message", ElemError("descrizione"))
                '
                Dim postBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(dati))
                '
                Request.ContentLength = postBytes.Length
                '
                Request.ContentLength = postBytes.Length
                '
                Dim requestStream As IO.Stream = Request.GetRequestStream()
                ' ContentLength was set to the exact byte count before the stream was opened, as
                ' HttpWebRequest requires. Closing the stream completes the body before
                ' GetResponse is called.
                requestStream.Write(postBytes, 0, postBytes.Length)
                requestStream.Close()
                '
                Dim Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                ' GetResponse throws WebException for error status codes. That exception goes to
                ' the outer Catch, which ends the loop, so the remaining entries are not sent in
                ' this call. The body is never read; reader and response are closed to release the
                ' connection.
                Dim sr As New IO.StreamReader(Response.GetResponseStream, System.Text.Encoding.Default)
                '
                sr.Close()
                Response.Close()
                '
            Next
            '
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' A value type: assigning it copies all three strings, and a new instance starts with each
    ''' field set to Nothing.
    ''' </summary>
    Private Structure DatMessaggio
        Public Tipo As String
        Public Messaggio As String
        Public Link As String
    End Structure

    ''' <summary>
    ''' Each click creates and shows a new modeless editor. The buttons are set up and Riga is
    ''' cleared before Show, and aggiorna runs only after the form is visible.
    ''' </summary>
    Private Sub NavButton16_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton16.ElementClick
        '
        'Apro la logica di gestione di lua
        Dim Editor As New FEditorScriptLUA
        'Aggiorno il titolo
        Editor.Label1.Text = "Script LUA"
        '
        Editor.SimpleButton2.Enabled = False
        ' Besides disabling the button, its background is turned gray so it looks unavailable.
        Editor.SimpleButton2.Appearance.BackColor = Color.Gray
        '
        'Levo il pulsante che permette di eseguire le query LUA perchè bisogna passare dall' anagrafica
        Editor.NavButton3.Visible = False
        ' Riga is cleared so the editor has no data row attached when opened from here.
        Editor.Riga = Nothing
        '
        'Lo visualizzo
        Editor.Show()
        '
        Editor.aggiorna()
        '
    End Sub

    ''' <summary>
    ''' One-shot use: the navigation code starts Timer1, the tick restores the normal view once, and
    ''' the timer stops until it is started again.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        '
        'Il timer viene chiamato nella procedura di navigazione
        'Quando aggiorno una form mi aggiorno anche il menu in alto (nascondendo e ripristinando)
        Call VisualizzaNormale()
        Timer1.Stop()
        '
    End Sub


    ''' <summary>
    ''' Runs the deferred initialisation of the section being refreshed, if one is set. The timer
    ''' stops after the first tick even when SezioneInAggiornamento is Nothing.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        '
        If IsNothing(SezioneInAggiornamento) = False Then
            SezioneInAggiornamento.Inizializza()
        End If
        '
        Timer2.Stop()
        '
    End Sub

    ''' <summary>
    ''' Polls until no sync is running. While SINCRONIZZO is True the timer keeps ticking and does
    ''' nothing. Stopping the timer before the sync starts means it will not fire again until
    ''' something restarts it, however long the sync takes.
    ''' </summary>
    Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick
        '
        If MMain.NT.SINCRONIZZO = False Then
            '
            Timer3.Stop()
            EseguiSincroSilensioso()
            '
        End If
        '
    End Sub

    ''' <summary>
    ''' Timer4 stays running on every tick, because this handler never stops it.
    ''' </summary>
    Private Sub Timer4_Tick(sender As Object, e As EventArgs) Handles Timer4.Tick
        '
        If MMain.NT.SINCRONIZZO = True Then

        End If

    End Sub

End Class
