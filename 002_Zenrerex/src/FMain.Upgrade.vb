Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Alerter
Imports DevExpress.XtraBars.Navigation

Imports System.Drawing.Printing
Imports DevExpress.Utils.Menu
Imports Newtonsoft.Json
Imports System.IO
Imports System.Threading
Imports System.Net

Partial Friend Class FMain

    Inherits DevExpress.XtraEditors.XtraForm
    Private Sub NavButton10_ElementClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton10.ElementClick
        ' The cursor's screen position is turned into TileNavPane2 client coordinates, because
        ' CalcHitInfo measures against the pane itself.
        Dim mousePosition As Point = TileNavPane2.PointToClient(Cursor.Position)

        ' Calculating TileNavPane hit info.  
        Dim hitInfo As TileNavPaneHitInfo = TileNavPane2.ViewInfo.CalcHitInfo(mousePosition)

        ' Checking that the TileNavPane button area was clicked.
        If (hitInfo.InButton) Then

            ' Adding code to handle the TileNavPane click event.
            Dim r As Rectangle = hitInfo.ButtonInfo.Bounds
            ' versione standard

            FM.ResettaPopMenu()
            ' Both version flags are cleared here, so the checks on them below see False and the
            ' upgrade and free-space items depend only on the system being local and the user an
            ' administrator.
            NT.VersioneStandard = False
            NT.VersionePro = False
            If Not NT.Sistema.Cloud And NT.Sistema.Amministratore Then

                If NT.VersioneStandard = False Or NT.VersionePro = False Then
                    ' Every item is routed to the same PremoBottonePOP handler; items differ only
                    ' in caption, the one-string array and icon. The bold font marks the upgrade
                    ' offers.
                    With FM.AggiungiVocePopMenu(NT.TR("EXECUTEUPGRADEVERS"), {"PASSSAABASIC"}, My.Resources.database_up32, True)
                        .ItemAppearance.Normal.Font = New Drawing.Font("Calibri", 10, FontStyle.Bold)
                        AddHandler .ItemClick, AddressOf PremoBottonePOP
                    End With
                End If

                ' Moving to the cloud is offered only to an administrator of a system that is not
                ' already on the cloud.
                With FM.AggiungiVocePopMenu(NT.TR("UPGRADETOCLOUD"), {"PASSAALCLOUD"}, My.Resources.cloud_up32, True)
                    .ItemAppearance.Normal.Font = New Drawing.Font("Calibri", 10, FontStyle.Bold)
                    AddHandler .ItemClick, AddressOf PremoBottonePOP
                End With
            End If

            ' Installing a package and exporting the database need administrator rights but are
            ' offered on cloud systems too.
            If NT.Sistema.Amministratore Then
                With FM.AggiungiVocePopMenu(NT.TR("INSTALLPACK"), {"INSTALLAPACCHETTO"}, My.Resources.cube_add32, True)
                    AddHandler .ItemClick, AddressOf PremoBottonePOP
                End With
                ' export database
                With FM.AggiungiVocePopMenu(NT.TR("EXPORTDB"), {"ESPORTASTRUTTURAEDATI"}, My.Resources.storage_432, True)
                    AddHandler .ItemClick, AddressOf PremoBottonePOP
                End With
            End If

            ' This caption is the literal text, not passed through NT.TR, and the item is added
            ' for every user.
            With FM.AggiungiVocePopMenu("developer.example", {"DEVELOPERNIOS4"}, My.Resources.book32, True)
                AddHandler .ItemClick, AddressOf PremoBottonePOP
            End With
            With FM.AggiungiVocePopMenu(NT.TR("ASKFORASSISTANCE"), {"RICHIEDIASSISTENZA"}, My.Resources.help32b, True)
                AddHandler .ItemClick, AddressOf PremoBottonePOP
            End With
            With FM.AggiungiVocePopMenu(NT.TR("REMOTEASSISTANCE"), {"ASSISTENZAREMOTA"}, My.Resources.stick_man32, True)
                AddHandler .ItemClick, AddressOf PremoBottonePOP
            End With
            With FM.AggiungiVocePopMenu(NT.TR("CHANGEUSER"), {"CAMBIOUTENTE"}, My.Resources.anonymous_1_32, True)
                AddHandler .ItemClick, AddressOf PremoBottonePOP
            End With
            ' The video item appears only when a channel link is set.
            If LinkCanaleYOUTUBE <> "" Then
                With FM.AggiungiVocePopMenu(NT.TR("VIDEOTUTOR"), {"YOUTUBE"}, My.Resources.youtube32, True)
                    AddHandler .ItemClick, AddressOf PremoBottonePOP
                End With
            End If


            If Not NT.Sistema.Cloud And NT.Sistema.Amministratore Then
                If Not NT.VersionePro And Not NT.VersioneStandard Then
                    With FM.AggiungiVocePopMenu(NT.TR("SPACEUTILES"), {"SPAZIOGRATIS"}, My.Resources.database_zoom32, True)
                        .ItemAppearance.Normal.Font = New Drawing.Font("Calibri", 10, FontStyle.Bold)
                        AddHandler .ItemClick, AddressOf PremoBottonePOP
                    End With
                End If
            End If


            With FM.AggiungiVocePopMenu(NT.TR("INFOPROG"), {"INFOPROGRAMMA"}, My.Resources.razzo32, True)
                AddHandler .ItemClick, AddressOf PremoBottonePOP
            End With


            ' The collected items are handed to FM.PM in one call from FM.BottoniMenuPop, after
            ' all the conditional additions above.
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)

            ' The popup opens at the clicked button's left edge and at its height in pane
            ' coordinates. For example, a button at X=120 and 40 pixels high puts the popup at
            ' client point (120, 40), turned into screen coordinates.
            Dim pp As Point = TileNavPane2.PointToScreen(New Point(r.X, r.Height))
            FM.PM.ShowPopup(pp)
        End If
    End Sub

    Private Sub FMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' If the special pages cannot be saved, closing is cancelled. The error is shown only when
        ' its code is not E000, so an E000 failure still stops closing but shows nothing.
        If Not SalvaPagineSpeciali(Errore) Then
            If Errore.CodiceErrore <> "E000" Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If
            e.Cancel = True
            Exit Sub
        End If
        Dim modificati As Boolean = False
        If Not IsNothing(MenuAperti) Then
            ' Each open detail keeps its IDettaglio in the element's Tag. One detail with MODATT
            ' set is enough to ask the question below.
            For Each nd As AccordionControlElement In MenuAperti.Elements

                If CType(nd.Tag, IDettaglio).MODATT Then
                    modificati = True
                    Exit For
                End If
            Next
        End If
        If modificati Then
            ' Annulla keeps the form open. Si saves and closes the changed details. No falls
            ' through and closes without saving them.
            Dim sce As FMessaggio.TipoMessaggio = NT.CBOX(NT.TR(""), FMessaggio.TipoPulsanti.SINOAnnulla, FMessaggio.TipoIcona.Domanda)
            If sce = FMessaggio.TipoMessaggio.Annulla Then
                e.Cancel = True
                Exit Sub
            Else
                If sce = FMessaggio.TipoMessaggio.Si Then
                    Dim MenuChiusiCorrettamente As Boolean = True
                    ' Each pass saves and closes the first changed detail, then leaves the For
                    ' Each and starts again. This is needed because closing a detail can change
                    ' MenuAperti.Elements while it is being walked. The loop ends after a pass
                    ' that finds no changed detail.
                    While MenuChiusiCorrettamente = True
                        MenuChiusiCorrettamente = False
                        If Not IsNothing(MenuAperti) Then
                            For Each nd As AccordionControlElement In MenuAperti.Elements

                                Dim d As IDettaglio = nd.Tag
                                If d.MODATT Then
                                    ' A failed save or close cancels the form's closing at that
                                    ' detail; details already saved stay saved.
                                    If Not d.Salva(Errore) Then
                                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                                        e.Cancel = True
                                        Exit Sub
                                    End If
                                    If d.ChiudiDettaglio(Errore) Then
                                        MenuChiusiCorrettamente = True
                                        Exit For
                                    Else
                                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                                        e.Cancel = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    End While
                End If
            End If

        End If
        If Not IsNothing(Orologio) Then
            ' Setting both due time and period to Timeout.Infinite stops the threading timer from
            ' firing while the form shuts down.
            Orologio.Change(Timeout.Infinite, Timeout.Infinite)
        End If

        ' From here on, errors are only shown; they no longer stop the form from closing.
        If Not NT.Sistema.SalvaSettaggiSO(Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If

        If Not IsNothing(PaginaOpzioni) Then
            If PaginaOpzioni.CElencoStampe1.ContenitoreTAB.TabPages.Count > 0 Then
                PaginaOpzioni.CElencoStampe1.ContenitoreTAB.TabPages.Clear()
            End If
        End If
        ' An automatic backup runs only for an Access database, with a backup folder set and
        ' TipoBackup 1. It replaces bk_<NomeSistema>.zip in that folder, so NomeSistema "shop"
        ' gives bk_shop.zip.
        If NT.Sistema.CartellaBackup <> "" And NT.Sistema.TipoBackup = 1 And NT.Sistema.TipoDB = CDati.TipoDataBase.Access Then
            Try
                FM.VisualizzaWarning(NT.TR("EXECUTEBACKUP"))
                Threading.Thread.Sleep(500)
                Timer1.Stop()
                If File.Exists(NT.Sistema.CartellaBackup & "\bk_" & NT.Sistema.NomeSistema & ".zip") Then
                    File.Delete(NT.Sistema.CartellaBackup & "\bk_" & NT.Sistema.NomeSistema & ".zip")
                End If
                Using zip As New Ionic.Zip.ZipFile
                    ' The database file goes at the root of the archive, because its directory
                    ' inside the zip is empty.
                    zip.AddFile(NT.Sistema.PercorsoDataBase, "")
                    zip.Save(NT.Sistema.CartellaBackup & "\bk_" & NT.Sistema.NomeSistema & ".zip")
                End Using
                FM.VisualizzaConferma(NT.TR("CONFIRMBACKUP"))
                Timer1.Stop()
                Threading.Thread.Sleep(1000)
            Catch ex As Exception
                FM.VisualizzaErrore(ex.Message)

            End Try
        End If
        If NT.ElencoMessaggiErrori.Count > 0 Then
            ' Any errors gathered during the session are sent before shutdown.
            InviaErrori()
        End If


        ' salva tutti i contenitoritab da salvare
        ' Salvo le dashboard
        For Each rTAB2 As DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
            ' Only tabs whose first control is a CDashBoard are saved, under the current user
            ' name.
            If rTAB2.Controls.Count > 0 Then
                If TypeOf rTAB2.Controls(0) Is CDashBoard Then
                    CType(rTAB2.Controls(0), CDashBoard).SalvaDashBoard(NT.Sistema.NomeUtente, True)
                End If
            End If
        Next


        ' The result of this save is not checked.
        NT.Sistema.SalvaSettaggi(Errore)

        ' The connection is released and cleared only when it is open; in any other state it is
        ' left as it is.
        If NT.Sistema.CN.State = ConnectionState.Open Then
            NT.Sistema.CN.Close()
            NT.Sistema.CN.Dispose()
            NT.Sistema.CN = Nothing
        End If
    End Sub

    Public Sub RinnovaAbbonamentoCloud()
        Try
            ' The renewal link carries the current account's token, the seed and the system name,
            ' with a fixed twelve months. It is escaped and opened by the shell's default handler.
            ' Failures are only shown.
            System.Diagnostics.Process.Start(Uri.EscapeUriString(LinkEcommerce & "&token=" & NT.AccountMCP(NT.AccountAttuale).TokenAccount & "&seed=" & NT.Sistema.Seme & "&renew=1&db=" & NT.Sistema.NomeSistema & "&months=12"))
        Catch ex As Exception
            VisualizzaErrore(ex.Message)
        End Try
    End Sub
    Public Sub UpgradeCloud2()
        ' The upgrade level follows the flags: neither set gives gratis, standard only gives
        ' standard, and both give pro. Pro without standard opens nothing.
        If Not NT.VersioneStandard And Not NT.VersionePro Then
            System.Diagnostics.Process.Start(Uri.EscapeUriString(LinkEcommerce & "&seed=" & NT.Sistema.Seme & "&upgrade=gratis" & "&db=" & NT.Sistema.NomeSistema & "&dblabel=" & NT.Sistema.Etichetta & "&cloud=1"))
        Else
            If NT.VersioneStandard And Not NT.VersionePro Then
                System.Diagnostics.Process.Start(Uri.EscapeUriString(LinkEcommerce & "&seed=" & NT.Sistema.Seme & "&upgrade=standard" & "&db=" & NT.Sistema.NomeSistema & "&dblabel=" & NT.Sistema.Etichetta & "&cloud=1"))
            Else
                If NT.VersioneStandard And NT.VersionePro Then
                    System.Diagnostics.Process.Start(Uri.EscapeUriString(LinkEcommerce & "&seed=" & NT.Sistema.Seme & "&upgrade=pro" & "&db=" & NT.Sistema.NomeSistema & "&dblabel=" & NT.Sistema.Etichetta & "&cloud=1"))
                End If
            End If
        End If
    End Sub
    Public Sub UpgradeCloud()
        ' SoloCloud limits the sale window to the cloud offer. It is modal, so this returns after
        ' the window closes.
        Dim f As New FVendita With {.SoloCloud = True, .Sistema = NT.Sistema}
        f.ShowDialog()
    End Sub
    Public Sub VaiAECommerce()
        System.Diagnostics.Process.Start(Uri.EscapeUriString(NT.IndirizzoServer & "/store"))
    End Sub
    Public Sub UpgradeVersione()

        Dim f As New FVendita With {.Sistema = NT.Sistema}
        f.ShowDialog()

    End Sub
    Private Sub w_DownloadDataCompleted(ByVal sender As Object, ByVal e As DownloadDataCompletedEventArgs) Handles w.DownloadDataCompleted
        Try
            ' If the download failed, reading e.Result throws, and the empty Catch leaves the
            ' assistance minutes unchanged without a message. The same happens with malformed JSON
            ' or a missing key.
            Dim jsonString As String = System.Text.Encoding.UTF8.GetString(e.Result)
            Dim resp As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(jsonString)
            ' resp("user") is a nested JSON object indexed late-bound by key. Its
            ' assistenza_minuti value is converted to Double and stored on the current account.
            NT.AccountMCP(NT.AccountAttuale).MinutiAssistenza = CDbl(resp("user")("assistenza_minuti"))
            If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            ' The form title is refreshed after the settings save so it shows the new minutes.
            FM.AggiornaTitoloForm()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub AL_BeforeFormShow(ByVal sender As Object, ByVal e As AlertFormEventArgs) Handles AL.BeforeFormShow
        ' The alert is always 300 by 100 and fully opaque, whatever AutoHeight is.
        e.AlertForm.Size = New Size(300, If(AL.AutoHeight, 100, 100))
        e.AlertForm.OpacityLevel = 1.0
    End Sub

    Private Sub AL_AlertClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.Alerter.AlertClickEventArgs) Handles AL.AlertClick
        ' The alert's Tag is an array: element 0 is the kind, and for MESSAGGIO element 1 chooses
        ' how to open and element 2 is the address.
        Dim T As String = e.AlertForm.Info.Tag(0)

        Select Case T
            Case "MESSAGGIO"
                Dim sito As String = e.AlertForm.Info.Tag(2)
                ' Mode 0 opens the address through the shell and mode 1 opens it in the program's
                ' FWeb window, shown non-modally. Any other mode does nothing.
                If e.AlertForm.Info.Tag(1) = 0 Then
                    Diagnostics.Process.Start(sito)
                End If
                If e.AlertForm.Info.Tag(1) = 1 Then
                    ' apro il mio internet browser
                    Dim f As New FWeb
                    f.WebBrowser1.Navigate(sito)
                    f.Show()
                End If

            Case "UPGRADE"
                UpgradeVersione()
            Case "AGGIORNAMENTO"

                ' Closing the form runs FMain_FormClosing, so an update alert can still be stopped
                ' by unsaved changes or by a failed save.
                MyBase.Close()


        End Select
    End Sub

    Private Sub ControllaUserPassword(Griglia As FSceltaSuVGriglia)
        If Not IsNothing(Griglia.Sistema) Then
            ' The flag is cleared first, so any early exit leaves the values unchecked. It becomes
            ' True only after ControllaUtente accepts the name and password. With no Sistema, the
            ' flag is left untouched.
            Griglia.ValoriControllati = False
            Dim NomeUtente As String = Griglia.Valore("NOME")
            Dim Password As String = Griglia.Valore("PASSWORD")
            If Not Griglia.Sistema.ControllaUtente(NomeUtente, Password, Errore) Then
                VisualizzaErrore(Errore.MessaggioErrore)
                Exit Sub
            End If
            Griglia.ValoriControllati = True
        End If
    End Sub

End Class
