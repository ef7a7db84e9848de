Imports DevExpress.XtraBars

Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Handles every item of FMain's popup menus (sync, add, actions, help, databases, schema
    ''' choice). Tag(0) is the verb; the other elements are the values the menu put after it.
    ''' </summary>
    Public Sub PremoBottonePOP(sender As Object, e As ItemClickEventArgs)
        Try
            ' Tag is an object array read late-bound. A missing Tag throws and reaches the Catch,
            ' and a verb not listed below does nothing.
            Dim Verbo As String = e.Item.Tag(0)
            Select Case Verbo
                Case "SINCRONIZZA", "FORZASINC3G", "FORZASINC7G", "FORZASINC1M", "FORZASINCTOT"
                    ' A forced sync starts again from 3 days, 7 days or a month ago, or from the start (TID 0).
                    Dim TIDInizio As Double = -1
                    ' Plain SINCRONIZZA keeps -1, the same value ApriDatabase passes to
                    ' CSincro.Sincronizza. E.g. FORZASINC7G gives TidToNum of now minus 7 days.
                    If Verbo = "FORZASINC3G" Then TIDInizio = NT.TidToNum(NT.ORA.AddDays(-3))
                    If Verbo = "FORZASINC7G" Then TIDInizio = NT.TidToNum(NT.ORA.AddDays(-7))
                    If Verbo = "FORZASINC1M" Then TIDInizio = NT.TidToNum(NT.ORA.AddMonths(-1))
                    If Verbo = "FORZASINCTOT" Then TIDInizio = 0
                    ' No new sync starts while one is running, but the title is refreshed either
                    ' way so it shows the latest sync time.
                    If Not NT.SINCRONIZZO AndAlso Not SincronizzaMAIN(Errore, NavButton2, TileNavPane1, False, False, TIDInizio) Then
                        VisualizzaErrore(Errore.MessaggioErrore)
                    End If
                    AggiornaTitoloForm()
                Case "RINNOVACLOUD"
                    RinnovaAbbonamentoCloud()
                Case "AUMENTACLOUD", "PASSAALCLOUD"
                    UpgradeCloud()
                Case "TRASFORMALOCALE"
                    If Not TrasformaInLocale(Errore) Then VisualizzaErrore(Errore.MessaggioErrore)
                    AggiornaTitoloForm()
                Case "SPAZIOCLOUD", "SPAZIOGRATIS"
                    VisualizzaLimiti()
                Case "PASSSAABASIC"
                    UpgradeVersione()
                Case "NUOVODATABASE"
                    Dim Start As New FStart With {.Storia = FStart.TipoStoria.AggiungiDataBase, .SAccount = NT.AccountMCP(NT.AccountAttuale)}
                    Start.ShowDialog()
                    ' The open question is asked only when FStart produced a system. NuovoDatabase
                    ' is passed on, so ApriDatabase proposes the current user as default.
                    If Not IsNothing(Start.SSistema) AndAlso NT.CBOX(NT.TR("OPENDATABASE"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.Si Then
                        ApriDatabase(Start.SSistema.NomeSistema, NT.AccountAttuale, Start.NuovoDatabase)
                    End If
                Case "NUOVODATABASECLOUD"
                    Dim Etichetta As String = NT.CINPUT(NT.TR("INSERTNAMEDBTOCREATE"), "", False)
                    ' An empty name, as from cancelling the input, creates nothing. With Converti
                    ' False, GeneraCloudZero creates a new cloud database and may open it.
                    If Etichetta <> "" AndAlso Not GeneraCloudZero(NT.Sistema, False, "", Etichetta, Errore) Then VisualizzaErrore(Errore.MessaggioErrore)
                Case "APRIDATABASE"
                    ApriDatabase(e.Item.Tag(1), NT.AccountAttuale)
                Case "AGGIUNGID"
                    ' Only the first module that has a table, is not deleted and has the clicked
                    ' GGUID gets a detail. Exit For stops the search there.
                    For Each Modulo In Moduli
                        If Not IsNothing(Modulo.TabellaDB) And Not Modulo.Eliminato And Modulo.GGUIDModulo = e.Item.Tag(1) Then
                            AggiungiDettaglio(sender, "", Modulo, Nothing, Nothing, Errore)
                            If Errore.CodiceErrore <> "E000" Then VisualizzaErrore(Errore.MessaggioErrore)
                            Exit For
                        End If
                    Next
                Case "AGGIUNGIDLL"
                    Dim ER As New CZenrerex.CError
                    ' Tag(1) is the key into ListaSezioniEsterne; an unknown key throws and is
                    ' shown by the Catch.
                    If Not NT.Sistema.ListaSezioniEsterne.Item(CStr(e.Item.Tag(1))).Add(ER) Then VisualizzaErrore(ER.Message)
                Case "APRISCHEMA"
                    ' Tag: verb, schema, module, starting tab, GGUID, object (AggiungiDettaglio).
                    If Not SalvaPagineSpeciali(Errore) Then
                        ' Special pages are saved first. A failure whose code is still E000 exits
                        ' without a message.
                        If Errore.CodiceErrore <> "E000" Then VisualizzaErrore(Errore.MessaggioErrore)
                        Exit Sub
                    End If
                    ' The detail is created for the module's table with GGUID Tag(4) and the first
                    ' element of Tag(1) as schema. The second overload then places it on starting
                    ' tab Tag(3), and a failure of either shows the error.
                    Dim Dettaglio As CDettaglio = AggiungiDettaglioSchema(CType(e.Item.Tag(2), CDati.CModulo).NomeTabella, e.Item.Tag(4), e.Item.Tag(1)(0), Errore)
                    If IsNothing(Dettaglio) OrElse Not AggiungiDettaglioSchema(Dettaglio, e.Item.Tag(3), Errore) Then VisualizzaErrore(Errore.MessaggioErrore)
                Case "SCRIPTAZIONEPROGRAMMA"
                    ' Tag(1) is itself an array, and its element 3 is the script object, executed
                    ' late-bound.
                    If CType(e.Item.Tag(1), Object())(3).Execute(FM, NT, DB, Errore) = False Then VisualizzaErrore(Errore.MessaggioErrore)
                Case "SCRIPTAZIONEPROGRAMMALUA"
                    If Not LUA.Esegui(e.Item.Tag(1), Errore) Then VisualizzaErrore(Errore.MessaggioErrore)
                Case "TOOLPROGRAMMA"
                    Dim ER As New CZenrerex.CError
                    ' Tag(1) must be an IToolE; any other object makes the cast throw into the
                    ' Catch.
                    If Not CType(e.Item.Tag(1), IToolE).ExecuteProgram(ER) Then VisualizzaErrore(ER.Message)
                Case "INSTALLAPACCHETTO"
                    ' The filter comes from FILETYPE2 with "*n*" replaced by the package
                    ' extension. Cancelling or an empty name ends the handler.
                    Dim Apri As New OpenFileDialog With {.Filter = Replace(NT.TR("FILETYPE2"), "*n*", EstensionePacchetto), .Title = NT.TR("NAMEFILEIMPORT"), .CheckPathExists = True}
                    If Apri.ShowDialog <> DialogResult.OK OrElse Apri.FileName = "" Then Exit Sub
                    If Not NT.InstallaFilePacchetto(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, Apri.FileName, Errore) Then
                        VisualizzaErrore(Errore.MessaggioErrore)
                    Else
                        VisualizzaConferma(NT.TR("PACKSUCCESFULINSTALL"))
                    End If
                Case "ESPORTASTRUTTURAEDATI"
                    ' The current database, structure and data.
                    CEditorDataBase.EsportaPacchetto(NT.Sistema, True)
                Case "DEVELOPERNIOS4"
                    ' Process.Start hands the address to the system's default handler, so these
                    ' verbs open pages outside the program.
                    Process.Start(NT.IndirizzoServer & "/developer")
                Case "YOUTUBE"
                    Process.Start(LinkCanaleYOUTUBE)
                Case "RICHIEDIASSISTENZA"
                    Process.Start(LinkSupporto)
                Case "ASSISTENZAREMOTA"
                    Process.Start(LinkSupportoOnLine)
                Case "CAMBIOUTENTE"
                    CambiaUtente()
                Case "INFOPROGRAMMA"
                    ' Shows the program name, the assembly version and the program's own version
                    ' number.
                    NT.CBOX(NomeProgramma & "  " & My.Application.Info.Version.ToString & vbCrLf & NT.TR("INFOPROG") & ": " & NT.VersioneProgramma, FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Info)
            End Select
        Catch ex As Exception
            ' Any exception from a menu action is shown as a message instead of escaping the click
            ' event.
            VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>The records used and left in each group of tables (DB.EstraiLimitiGratis).</summary>
    Private Sub VisualizzaLimiti()
        ' A Nothing table means the extraction failed, with the reason left in Errore.
        Dim Limiti As DataTable = DB.EstraiLimitiGratis(NT.Sistema, Errore)
        If IsNothing(Limiti) Then
            VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If
        Dim F As New FSceltaSuTabella With {.Text = NT.TR("SPACEUTILES"), .Width = 500}
        F.CTabella1.VisualizzaBottoni = False
        ' The field names dati, usato and liberi match the columns of the table returned by
        ' EstraiLimitiGratis.
        DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "dati", NT.TR("GROUP"), 200), False, Errore)
        DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "usato", NT.TR("NUMBERREC"), 100), False, Errore)
        DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "liberi", NT.TR("FREE"), 100), False, Errore)
        F.CTabella1.TabellaDati = Limiti
        F.ShowDialog()
    End Sub

    ''' <summary>
    ''' Logs in again through the login window (another user, or another database). The open
    ''' database's settings are saved first; when the login is left, the session goes on as it was.
    ''' </summary>
    Private Sub CambiaUtente()
        ' The user cannot be changed while any menu card is open.
        If Not IsNothing(MenuAperti) AndAlso MenuAperti.Elements.Count > 0 Then
            VisualizzaErrore(NT.TR("CLOSECARDCHANGEDB"))
            Exit Sub
        End If
        ' A failed save of the special pages cancels the change without a further message.
        If Not SalvaPagineSpeciali(Errore) Then Exit Sub
        ' The old system is kept so its connection can be reopened if the login is abandoned, or
        ' closed if another system is chosen.
        Dim Precedente As CSistema = NT.Sistema
        For Each p As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
            ' Dashboards are saved under the current user name before the login can change it.
            If p.Controls.Count > 0 AndAlso TypeOf p.Controls(0) Is CDashBoard Then CType(p.Controls(0), CDashBoard).SalvaDashBoard(NT.Sistema.NomeUtente, True)
        Next
        NT.Sistema.SalvaSettaggi(Errore)
        NT.Sistema.SalvaSettaggiSO(Errore)
        Dim Login As New FSplash
        Login.ShowDialog()
        ' Login left unfinished: the previous connection is reopened if it is not open, and the
        ' session continues.
        If Not Login.Accesso Then
            If Precedente.CN.State <> ConnectionState.Open Then Precedente.CN.Open()
            Exit Sub
        End If
        ' The connection is closed only when the login switched to a different CSistema object;
        ' the same object keeps its connection.
        If Precedente IsNot NT.Sistema AndAlso Precedente.CN.State <> ConnectionState.Closed Then Precedente.CN.Close()
        ' The table cache is emptied before reloading, so tables of the previous database do not
        ' linger.
        DB.ElencoTabelleDB.Clear()
        DB.CaricaTabelleBase(NT.Sistema, Errore)
        AggiornaTitoloForm()
        If Not GeneraMenu(True, Errore) Then VisualizzaErrore(Errore.MessaggioErrore)
        ' Only the event-26 script runs here, not event 27 as at startup.
        If NT.Sistema.IndiceScript.ContainsKey("**" & NomeProgramma & "-" & 26) Then
            If CObj(NT.Sistema.IndiceScript("**" & NomeProgramma & "-" & 26)).Execute(FM, NT, DB, Errore) = False Then VisualizzaErrore(Errore.MessaggioErrore)
        End If
    End Sub

End Class
