' The reminders: FMain's panel (CNotifiche) and the data layer's reminder path.
Public Class NotificheTests

    ''' <summary>
    ''' Builds a warning-type reminder tied to a record of 'attivita', with its notice date and
    ''' reminder date both set to Quando, and saves it at once. Callers may set further fields on
    ''' the returned object and save it again.
    ''' </summary>
    Private Shared Function Promemoria(Record As String, Titolo As String, Quando As Date, Optional Ripetizione As Integer = 0) As CDati.CNotifica
        Dim N As New CDati.CNotifica With {.Titolo = Titolo, .TabellaPadre = "attivita", .GGUIDPadre = Record, .DataNotifica = Quando, .DataPromemoria = Quando,
                                           .Tipo = CDati.CNotifica.TipiNotifica.Avviso, .Ripetizione = Ripetizione}
        Assert.True(DB.SalvaNotifica(NT.Sistema, N, Errore), Errore.MessaggioErrore)
        Return N
    End Function

    ''' <summary>
    ''' Two reminders that are already due, one plain and one repeating, go through the panel: a
    ''' refresh, their alerts, opening the record, and completion.
    ''' </summary>
    <Fact>
    Public Sub PanelShowsAReminderAtItsTimeOpensItsRecordAndDropsItOnceDone()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                ModuloDiProva.Crea(CDati.TipoModulo.Anagrafica, ModuloDiProva.Campo(CDati.TipoCampo.Testo, "nome"))
                Dim Record = ModuloDiProva.Riga(New Dictionary(Of String, Object) From {{"nome", "Rossi"}})
                Dim Pannello = fm.CNotifiche1
                ' Set one minute in the past, so the refresh finds it already due.
                Promemoria(Record, "Chiamare", Now.AddMinutes(-1))
                ' Ripetizione 1 is a daily repetition, as the next-day time checked after
                ' completion shows.
                Promemoria(Record, "Ogni giorno", Now.AddHours(-1), Ripetizione:=1)
                ' After Aggiorna the panel's Notifiche holds both reminders, and the alerts
                ' checked below are open.
                Assert.True(Pannello.Aggiorna(Errore), Errore.MessaggioErrore)
                Dim Dovuto = Pannello.Notifiche.Single(Function(N) N.Titolo = "Chiamare")
                Dim Giornaliero = Pannello.Notifiche.Single(Function(N) N.Titolo = "Ogni giorno")
                Assert.True(Pannello.InScadenza(Dovuto))
                ' Its time has come: an alert tells of each.
                Dim Avvisi = Application.OpenForms.OfType(Of DevExpress.XtraBars.Alerter.AlertForm).ToList
                ' Each alert is matched to its reminder through Info.Tag, which holds the
                ' CNotifica; sorting by title keeps the comparison independent of the order in
                ' which the forms opened.
                Assert.Equal({"Chiamare", "Ogni giorno"}, Avvisi.Select(Function(A) CType(A.Info.Tag, CDati.CNotifica).Titolo).OrderBy(Function(T) T))
                ' The alerts are closed so that they do not stay among the open forms during later
                ' steps.
                Avvisi.ForEach(Sub(A) A.Close())

                ' ApriScheda opens the record's card in a window of its own, which appears in
                ' MMain.FormAttivi and is closed right after.
                Dim Scheda = Pannello.ApriScheda(Dovuto, Errore)
                Assert.Equal(Record, Scheda.GGUID)
                MMain.FormAttivi.Single().Close()

                ' Done: gone from the next ones, greyed in the complete list; a daily one moves to its next day.
                Assert.True(Pannello.Completa(Dovuto, Errore), Errore.MessaggioErrore)
                Assert.True(Pannello.Completa(Giornaliero, Errore), Errore.MessaggioErrore)
                ' After both completions only the daily reminder remains, so a completed plain
                ' reminder leaves the default list.
                Dim Prossimo = Pannello.Notifiche.Single()
                Assert.Equal("Ogni giorno", Prossimo.Titolo)
                Assert.False(Pannello.InScadenza(Prossimo))
                ' The daily reminder was due one hour ago; moved on by 24 hours, it falls about 23
                ' hours from now, and the range allows a tenth of an hour either way for the
                ' test's own run time.
                Assert.InRange((Prossimo.DataPromemoria - Now).TotalHours, 22.9, 23.1)
                ' BottoneTutte switches the list to every reminder, completed ones included; the
                ' completed one is marked Letto and drawn in gray.
                Pannello.BottoneTutte.PerformClick()
                Assert.True(Pannello.Notifiche.Single(Function(N) N.Titolo = "Chiamare").Letto)
                Assert.Equal(Color.Gray, Pannello.ListaNotifiche.Items.Cast(Of ListViewItem).Single(Function(V) V.Text = "Chiamare").ForeColor)
            End Sub))
    End Sub

    ''' <summary>
    ''' One reminder per reminder type, each tied to the record's date field. Saving the record
    ''' after moving that date must move every reminder's time and its notice date with it.
    ''' </summary>
    <Fact>
    Public Sub SavingARecordMovesItsRemindersByEachReminderType()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                ModuloDiProva.Crea(CDati.TipoModulo.Tabella, ModuloDiProva.Campo(CDati.TipoCampo.Testo, "nome"), ModuloDiProva.Campo(CDati.TipoCampo.Data, "scadenza"))
                Dim Scadenza As New Date(2031, 3, 10, 9, 30, 0)
                Dim Record = ModuloDiProva.Riga(New Dictionary(Of String, Object) From {{"nome", "Rossi"}, {"scadenza", Scadenza}})
                ' Anticipi lists the expected lead of each type in the order Enum.GetValues
                ' returns the types, that is by value; the count check ties the two lists, so
                ' adding a type without a lead fails here first.
                Dim Anticipi As TimeSpan() = {TimeSpan.Zero, TimeSpan.FromMinutes(5), TimeSpan.FromMinutes(10), TimeSpan.FromMinutes(30), TimeSpan.FromHours(1),
                                               TimeSpan.FromHours(2), TimeSpan.FromHours(12), TimeSpan.FromDays(1), TimeSpan.FromDays(2), TimeSpan.FromDays(7)}
                Dim Tipi = [Enum].GetValues(GetType(CDati.CNotifica.TipiPromemoria)).Cast(Of CDati.CNotifica.TipiPromemoria).ToList
                Assert.Equal(Anticipi.Length, Tipi.Count)
                ' Each reminder gets its type's name as its title, [scadenza] as the field its
                ' date comes from, and the type as TempoPromemoria, and is then saved a second
                ' time with these values.
                Dim Notifiche = Tipi.Select(Function(T)
                                                Dim N = Promemoria(Record, T.ToString, Scadenza)
                                                N.CampoData = "[scadenza]"
                                                N.TempoPromemoria = T
                                                Assert.True(DB.SalvaNotifica(NT.Sistema, N, Errore), Errore.MessaggioErrore)
                                                Return N
                                            End Function).ToList
                ' The test then takes the tab page that GeneraMenu leaves selected to be the new
                ' module's page.
                Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
                Dim T1 = CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CAnagrafica).Tabella
                ' The record's date moves a day on: each reminder rings ahead of it by its type's time.
                T1.VistaGriglia.SetRowCellValue(0, "scadenza", Scadenza.AddDays(1))
                ' The save button is found among the bar's items by its Tag 'SALVA' and clicked as
                ' a user would click it.
                T1.BarraBottoni.Items.Cast(Of ToolStripItem).Single(Function(B) "SALVA".Equals(B.Tag)).PerformClick()
                For i As Integer = 0 To Tipi.Count - 1
                    Dim Riga = NT.Sistema.Tabella("SELECT * FROM so_notifications WHERE gguid=@p0", Notifiche(i).GGUID).Rows(0)
                    ' For the one-hour type, a date moved to 09:30 on the next day gives a dateb
                    ' of 08:30 on that day; noticedate holds the moved date itself.
                    Assert.Equal(Scadenza.AddDays(1) - Anticipi(i), CDate(Riga("dateb")))
                    Assert.Equal(Scadenza.AddDays(1), CDate(Riga("noticedate")))
                Next
                ' The panel was told: it lists the new times.
                Assert.Equal(Scadenza.AddDays(1).AddDays(-7), fm.CNotifiche1.Notifiche.Min(Function(N) N.DataPromemoria))
            End Sub))
    End Sub

End Class
