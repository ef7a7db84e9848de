Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports System.Diagnostics.Eventing
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraLayout
Imports NCalc
Imports TXTextControl
Imports TXTextControl.DocumentServer.PDF
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.XtraPivotGrid
Imports System.Security.Cryptography.X509Certificates
Imports System.CodeDom.Compiler
Imports DevExpress.XtraBars.Navigation

Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Switches the session to another system of the given account. The steps run in order: guards,
    ''' an optional first cloud download, a credentials dialog, saving and closing the current
    ''' system, and loading the new one. Errors are shown as they occur, and an exception is
    ''' recorded as E392A.
    ''' </summary>
    Public Sub ApriDatabase(NomeSistema As String, Account As String, Optional NuovoDatabase As Boolean = False)
        Errore.Reset()
        Try


            ' Asking for the system already open does nothing.
            If NT.Sistema.NomeSistema = NomeSistema Then
                Exit Sub
            End If


            ' Switching is refused while a sync is running.
            If NT.SINCRONIZZO Then
                NT.CBOX(NT.TR("SYNCONWORK"), FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Critico)
                Exit Sub
            End If


            ' Switching is refused while any menu card is open.
            If Not IsNothing(FM.MenuAperti) Then
                If FM.MenuAperti.Elements.Count > 0 Then
                    FM.VisualizzaErrore(NT.TR("CLOSECARDCHANGEDB"))
                    Exit Sub
                End If
            End If

            Dim sistemaDaAprire As CSistema = Nothing
            ' The loop does not stop at a match, so if two systems share a name the last one wins.
            ' No match ends the method without a message.
            For Each s As CSistema In NT.AccountMCP(Account).Sistemi
                If s.NomeSistema = NomeSistema Then
                    sistemaDaAprire = s
                End If
            Next

            If IsNothing(sistemaDaAprire) Then Exit Sub

            ' A cloud system never synced and without a connection string needs a full download
            ' first; Annulla stops here.
            If sistemaDaAprire.StringaDataBase = "" Then
                If sistemaDaAprire.Cloud And sistemaDaAprire.TID = 0 Then
                    If NT.CBOX(NT.TR("DBSYNC"), FMessaggio.TipoPulsanti.OKAnnulla, FMessaggio.TipoIcona.Info) = FMessaggio.TipoMessaggio.Annulla Then Exit Sub
                End If
            End If


            If sistemaDaAprire.StringaDataBase = "" Then
                ' Without a connection string, the database is created through CreaDataBaseBase
                ' with the current user's name and password. Failures are shown but do not stop
                ' the switch.
                If Not DB.CreaDataBaseBase(sistemaDaAprire, NT.Sistema.NomeUtente, NT.Sistema.PassWordUtente, False, Errore, False) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                End If

                If Not sistemaDaAprire.Cloud Then
                    If Not DB.CreaDataBaseBase(sistemaDaAprire, NT.Sistema.NomeUtente, NT.Sistema.PassWordUtente, False, Errore, False) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                    End If
                End If

            End If

            ' First opening of a cloud system: open its connection, show the orange sync state,
            ' run the sync, build the base structure, read SO settings and fetch the welcome file.
            ' Then system and account settings are saved. Every path after the sync sets FM's
            ' default property back to False, clearing the busy state it set to True.
            If sistemaDaAprire.Cloud And sistemaDaAprire.TID = 0 Then
                If IsNothing(sistemaDaAprire.CN) Then
                    sistemaDaAprire.CN = New System.Data.OleDb.OleDbConnection
                    ' The **VOLUME** placeholder in the stored string is replaced by the program
                    ' volume before connecting.
                    sistemaDaAprire.CN.ConnectionString = Replace(sistemaDaAprire.StringaDataBase, "**VOLUME**", NT.VolumeProgramma)
                    sistemaDaAprire.CN.Open()
                End If
                If sistemaDaAprire.CN.State = ConnectionState.Closed Then sistemaDaAprire.CN.Open()
                FM.TileNavPane1.BeginUpdate()
                FM.TileNavPane1.Appearance.BackColor = Color.DarkOrange
                FM.NavButton2.Caption = NT.TR("SYNCINPROGRESS")
                FM.TileNavPane1.EndUpdate()
                FM.TileNavPane1.Refresh()
                FM(NT.TR("SYNC"), NT.TR("SYNCINPROGRESS")) = True
                Dim syn As New CSincro
                DB.DASINCRONIZZARE = True
                If Not syn.Sincronizza(NT.AccountMCP(Account), sistemaDaAprire, Errore, -1, FM.NavButton2, FM.TileNavPane1, False) Then
                    FM("", "") = False
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' After the sync the structure is built without user credentials. A failure is
                ' shown, but the settings are still read and saved.
                If Not DB.CreaDataBaseBase(sistemaDaAprire, "", "", True, Errore, True) Then
                    FM("", "") = False
                    VisualizzaErrore(Errore.MessaggioErrore)
                End If
                sistemaDaAprire.LeggiSettaggiSO(Errore)
                syn.ScaricaWelcome(NT.AccountMCP(Account), sistemaDaAprire)
                FM("", "") = False

                If Not sistemaDaAprire.SalvaSettaggi(Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                If Not sistemaDaAprire.SalvaSettaggiSO(Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                FM.VisualizzaNormale()

            End If


            ' Credentials dialog. NOME is prefilled with the system's default user, which for a
            ' new database becomes the current user. ControllaUserPassword is attached as the
            ' values check.
            Dim us As String = ""
            Dim pas As String = ""
            Dim ricreatab As Boolean = True

            Dim scelta As New FSceltaSuVGriglia
            scelta.Text = NT.TR("ACCESSDATA")
            scelta.AggiungiRiga(NT.TR("USERNAME"), "NOME", FSceltaSuVGriglia.TipoRiga.Testo, Nothing)

            If NuovoDatabase Then
                sistemaDaAprire.UtenteDefault = NT.Sistema.NomeUtente
            End If

            scelta.Sistema = sistemaDaAprire
            scelta.Valore("NOME") = sistemaDaAprire.UtenteDefault
            scelta.UsaInvio = True


            AddHandler scelta.ControllaValori, AddressOf ControllaUserPassword


            If IsNothing(sistemaDaAprire) Then
                FM.VisualizzaErrore(NT.TR("NOFINDDB"))
                Exit Sub
            End If

            scelta.AggiungiRiga(NT.TR("PASSWORD"), "PASSWORD", FSceltaSuVGriglia.TipoRiga.Password, Nothing)


            scelta.Height = 200
            scelta.ShowDialog()

            ' Closing with X cancels the switch.
            If scelta.ChiusoConX Then Exit Sub

            us = CStr(scelta.Valore("NOME"))
            pas = CStr(scelta.Valore("PASSWORD"))

            ' The super or white-label password sets SuperU and opens the system with ricreatab
            ' True. Any other password opens it with False and clears both flags.
            If pas = SuperPassword Or pas = WhiteLabelPassword Then
                If Not DB.CreaDataBaseBase(sistemaDaAprire, us, pas, ricreatab, Errore, False) Then FM.VisualizzaErrore(Errore.MessaggioErrore)

                If Not sistemaDaAprire.ApriSistema(us, pas, Errore, ricreatab) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                NT.SuperU = True
                NT.SuperW = False


                ' SuperW ends True only for the white-label password. The title therefore shows
                ' [SU] for it and [SU.D-ONE] for the super password.
                If pas = SuperPassword Then
                    NT.SuperW = False
                Else
                    NT.SuperW = True
                End If

            Else

                If Not DB.CreaDataBaseBase(sistemaDaAprire, us, pas, ricreatab, Errore, False) Then FM.VisualizzaErrore(Errore.MessaggioErrore)

                If Not sistemaDaAprire.ApriSistema(us, pas, Errore, False) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                NT.SuperU = False
                NT.SuperW = False

            End If

            ' Before the swap, the dashboards are saved under the old user and the options page's
            ' print tabs are emptied.
            For Each p As DevExpress.XtraTab.XtraTabPage In FM.ContenitoreTAB.TabPages
                If TypeOf p.Controls(0) Is CDashBoard Then
                    CType(p.Controls(0), CDashBoard).SalvaDashBoard(NT.Sistema.NomeUtente, True)
                End If
            Next
            If Not IsNothing(PaginaOpzioni) Then
                If PaginaOpzioni.CElencoStampe1.ContenitoreTAB.TabPages.Count > 0 Then
                    PaginaOpzioni.CElencoStampe1.ContenitoreTAB.TabPages.Clear()
                End If
            End If

            ' The current system's settings are saved and its connection closed, unless the
            ' connection is already closed.
            If NT.Sistema.CN.State <> ConnectionState.Closed Then
                NT.Sistema.SalvaSettaggi(Errore)
                NT.Sistema.SalvaSettaggiSO(Errore)
                NT.Sistema.CN.Close()
            End If

            ' The version flags are cleared and ControllaChiavi rebuilds them for the new system.
            ' Then tables, title, menu and the event-26 script are reloaded, as in CambiaUtente.
            NT.Sistema = sistemaDaAprire
            NT.Sistema.VersioneStandard = False
            NT.Sistema.VersionePRO = False
            NT.ControllaChiavi(NT.Sistema)
            NT.AccountAttuale = Account
            DB.CaricaTabelleBase(NT.Sistema, Errore)
            FM.AggiornaTitoloForm()
            If Not FM.GeneraMenu(True, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            If NT.Sistema.IndiceScript.ContainsKey("**" & NomeProgramma & "-" & 26) Then
                If CObj(NT.Sistema.IndiceScript("**" & NomeProgramma & "-" & 26)).Execute(FM, NT, DB, Errore) = False Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If

        Catch ex As Exception
            Errore.CodiceErrore = "E392A"
            Errore.MessaggioErrore = ex.Message
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End Try

    End Sub

    ''' <summary>
    ''' Turns the current cloud system into a local one through CSincro. It then clears the key ring
    ''' and version flags, saves the SO settings, refreshes the account, saves the account list and
    ''' rebuilds the menu. The first failing step returns False with errore filled; an exception
    ''' gives E456C.
    ''' </summary>
    Public Function TrasformaInLocale(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim sync As New CSincro
            If Not sync.TrasformaSistemaInLocale(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, errore, False) Then Return False

            NT.Sistema.PortaChiavi.Clear()
            NT.Sistema.VersionePRO = False
            NT.Sistema.VersioneStandard = False

            If Not NT.Sistema.SalvaSettaggiSO(errore) Then Return False

            If Not sync.AggiornaAccountVeloce(NT.AccountMCP(NT.AccountAttuale), errore) Then Return False

            If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, errore) Then Return False

            If Not FM.GeneraMenu(True, errore) Then Return False


        Catch ex As Exception
            errore.CodiceErrore = "E456C"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Requires a registered account, offering the server login first; abandoning it returns False.
    ''' With Converti, the given system becomes a cloud system, and each failure clears the busy
    ''' state, shows the error and returns False. Without Converti, a new cloud system is created
    ''' from Seme and Etichetta, added and saved, and then optionally opened. An exception gives
    ''' E456A.
    ''' </summary>
    Public Function GeneraCloudZero(ByVal Sistema As CSistema, ByVal Converti As Boolean, ByVal Seme As String, ByVal Etichetta As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try

            If Not NT.AccountMCP(NT.AccountAttuale).UtenteRegistrato Then
                Dim fl As New FLoginServer
                fl.ShowDialog()

                If Not fl.UtenteConfermato Then Return False

            End If

            Dim sincro As New CSincro

            If Converti Then
                FM(NT.TR("SYNC"), NT.TR("SYNCPROGRESS")) = True
                If Not sincro.TrasformaInCloudZero(NT.AccountMCP(NT.AccountAttuale), Sistema, errore) Then
                    FM("", "") = False
                    FM.VisualizzaErrore(errore.MessaggioErrore)
                    Return False
                End If

                If Not Sistema.SalvaSettaggiSO(errore) Then
                    FM("", "") = False
                    FM.VisualizzaErrore(errore.MessaggioErrore)
                    Return False
                End If

                If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, errore) Then
                    FM("", "") = False
                    FM.VisualizzaErrore(errore.MessaggioErrore)
                    Return False
                End If
                FM.AggiornaTitoloForm()

                If Not FM.GeneraMenu(True, errore) Then
                    FM("", "") = False
                    FM.VisualizzaErrore(errore.MessaggioErrore)
                    Return False
                End If
                FM("", "") = False

                ' The confirmation text's "*U*" marker is replaced by the account name.
                NT.CBOX(Replace(NT.TR("CONFIRMCONVERTCLOUD"), "*U*", NT.AccountMCP(NT.AccountAttuale).NomeAccount), FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Info)

            Else
                Dim sis As CSistema
                sis = sincro.CreaNuovoCloudZero(NT.AccountMCP(NT.AccountAttuale), Seme, Etichetta, errore)
                If IsNothing(sis) Then Return False
                NT.AccountMCP(NT.AccountAttuale).Sistemi.Add(sis)

                If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, errore) Then Return False

                ' Answering No still returns True: the database exists but stays closed.
                If NT.CBOX(NT.TR("OPENDATABASE"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Return True

                For Each p As DevExpress.XtraTab.XtraTabPage In FM.ContenitoreTAB.TabPages
                    If TypeOf p.Controls(0) Is CDashBoard Then
                        CType(p.Controls(0), CDashBoard).SalvaDashBoard(NT.Sistema.NomeUtente, True)
                    End If
                Next


                ' The current system is saved and closed, and the table cache emptied, before
                ' ApriDatabase opens the new one as a new database.
                NT.Sistema.SalvaSettaggiSO(errore)
                NT.Sistema.SalvaSettaggi(errore)
                NT.Sistema.CN.Close()
                DB.ElencoTabelleDB.Clear()
                ApriDatabase(sis.NomeSistema, NT.AccountAttuale, True)
                ' If ApriDatabase did not switch (cancelled or failed), NT.Sistema is still the
                ' old system closed above, so its connection is reopened and its tables reloaded.
                If NT.Sistema IsNot sis Then
                    If NT.Sistema.CN.State = ConnectionState.Closed Then NT.Sistema.CN.Open()
                    DB.CaricaTabelleBase(NT.Sistema, errore)
                End If

            End If

        Catch ex As Exception
            errore.CodiceErrore = "E456A"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
