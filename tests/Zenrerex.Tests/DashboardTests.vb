Imports DevExpress.XtraBars
Imports Newtonsoft.Json.Linq

' The dashboard module (CDashBoard) and its widgets: added from the widget menu, set through their
' settings dialogs, computed from a table's records, and the layout read back after a restart.
Public Class DashboardTests

    ''' <summary>What the settings dialogs (FSceltaSuVGriglia) are answered with, by row key.</summary>
    Friend Shared ReadOnly Scelte As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Only rows whose Tag is a key of Scelte are set; every other row keeps the dialog's own value
    ''' before OK is pressed.
    ''' </summary>
    Friend Shared Sub Rispondi(f As Form)
        Dim F1 = CType(f, FSceltaSuVGriglia)
        For Each R In F1.VGridControl1.Rows
            If Scelte.ContainsKey(R.Tag) Then F1.Valore(R.Tag) = Scelte(R.Tag)
        Next
        F1.SimpleButton1.PerformClick()
    End Sub

    ''' <summary>The first run with the check in FMain, the settings dialogs answered from Scelte.</summary>
    Friend Shared Function PrimaVolta(Verifica As Action(Of FMain)) As Dictionary(Of Type, Action(Of Form))
        ' A first start whose settings dialogs are also answered, from whatever Scelte holds when
        ' each dialog opens.
        Dim P = AvvioTests.PrimaInstallazione(Verifica)
        P.Add(GetType(FSceltaSuVGriglia), AddressOf Rispondi)
        Return P
    End Function

    ''' <summary>A later start: mario logs in and the check runs in FMain.</summary>
    Friend Shared Function Riavvio(Verifica As Action(Of FMain)) As Dictionary(Of Type, Action(Of Form))
        ' The globals are cleared before the answers are built, so the next run starts as a fresh
        ' login.
        Azzera_Globali()
        Return New Dictionary(Of Type, Action(Of Form)) From {
            {GetType(FSplash), AddressOf Accedi},
            {GetType(FMain), Sub(f)
                                 Verifica(CType(f, FMain))
                                 f.Close()
                             End Sub}}
    End Function

    Friend Shared Sub SQL(Testo As String, ParamArray Valori() As Object)
        Dim Cmd = NT.Sistema.CN.CreateCommand()
        Cmd.CommandText = Testo
        For i = 0 To Valori.Length - 1
            Dim P = Cmd.CreateParameter()
            P.ParameterName = "@p" & i
            P.Value = Valori(i)
            Cmd.Parameters.Add(P)
        Next
        Cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' The table "vendite" (prodotto, importo, data) with three sales, two this year, and a
    ''' dashboard module, the menu built again.
    ''' </summary>
    Private Shared Sub CreaVenditeECruscotto(fm As FMain)
        Dim S = NT.Sistema
        Assert.True(DB.CreaTabella("vendite", S, Errore, False), Errore.MessaggioErrore)
        For Each C In {New CDati.CCampo(CDati.TipoCampo.Testo, "vendite", "prodotto", "Prodotto"),
                       New CDati.CCampo(CDati.TipoCampo.Valuta, "vendite", "importo", "Importo"),
                       New CDati.CCampo(CDati.TipoCampo.Data, "vendite", "data", "Data")}
            Assert.True(DB.SalvaCampo(C, S, Errore), Errore.MessaggioErrore)
        Next
        Dim Oggi = Today
        ' Three sales: Pane 10 and 5 today, and Vino 7 a year ago. Summed this gives Pane=15 and
        ' Vino=7, and counted it gives Pane=2 and Vino=1.
        SQL("INSERT INTO vendite (gguid,prodotto,importo,data) VALUES (@p0,@p1,@p2,@p3)", "v1", "Pane", 10, Oggi)
        SQL("INSERT INTO vendite (gguid,prodotto,importo,data) VALUES (@p0,@p1,@p2,@p3)", "v2", "Pane", 5, Oggi)
        SQL("INSERT INTO vendite (gguid,prodotto,importo,data) VALUES (@p0,@p1,@p2,@p3)", "v3", "Vino", 7, Oggi.AddYears(-1))
        ' A so_forms row of type DashBoard with full permission; GeneraMenu(True) then rebuilds
        ' the menu so the module has an entry.
        SQL("INSERT INTO so_forms (gguid,formtype,formlabel,displayable,clienttype,ind) VALUES (@p0,@p1,@p2,@p3,1,1)", "m1", CInt(CDati.TipoModulo.DashBoard), "Cruscotto", DB.PermessoTotale)
        Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
    End Sub

    ''' <summary>Opens the dashboard module from the main menu.</summary>
    Private Shared Function ApriCruscotto(fm As FMain) As CDashBoard
        ' The first menu entry whose module is a dashboard is pressed, and the dashboard is the
        ' first control on the tab page that becomes selected.
        Dim Voce = fm.VociMenu.First(Function(v) v.Modulo.TipoModulo = CDati.TipoModulo.DashBoard)
        fm.PremoVoceMenu(Voce.Voce, Nothing)
        Return CType(fm.ContenitoreTAB.SelectedTabPage.Controls(0), CDashBoard)
    End Function

    ''' <summary>Builds the widget menu of panel n and clicks its entry with the verb.</summary>
    Private Shared Sub Menu(D As CDashBoard, n As Integer, Verbo As String)
        Dim P As Panel = D.Pannelli(n)
        ' The pop menu is reset and rebuilt for this panel's widget, and Last takes the most
        ' recently added item whose Tag array starts with the verb.
        FM.ResettaPopMenu()
        D.CreaMenuWidget(CType(P.Controls(0), IWidget), P)
        Dim Voce As BarItem = FM.BM.Items.Cast(Of BarItem).Last(Function(i) TypeOf i.Tag Is Object() AndAlso CType(i.Tag, Object())(0).Equals(Verbo))
        D.PremoBottonePOP(Voce, New ItemClickEventArgs(Voce, Nothing))
    End Sub

    ''' <summary>Adds a widget to panel n from the menu and sets it (PARAMETRI) with the given answers.</summary>
    Private Shared Function Aggiungi(D As CDashBoard, n As Integer, Verbo As String, ParamArray Risposte() As String) As IWidget
        Menu(D, n, Verbo)
        ' The answers come in key/value pairs: ("TABLE", "vendite", "GROUP", "Prodotto") gives
        ' Scelte("TABLE") = "vendite" and Scelte("GROUP") = "Prodotto". An odd count fails at i +
        ' 1.
        Scelte.Clear()
        For i = 0 To Risposte.Length - 1 Step 2
            Scelte(Risposte(i)) = Risposte(i + 1)
        Next
        Menu(D, n, "PARAMETRI")
        ' The panel's control is read again after PARAMETRI, because the widget that was added is
        ' the one now in panel n.
        Return CType(D.Pannelli(n).Controls(0), IWidget)
    End Function

    Private Shared Function Punti(W As IWidget) As String
        ' The first series' points are joined by spaces as "Argument=Value", for example "Pane=15
        ' Vino=7".
        Return String.Join(" ", CType(W, CDGrafico).ChartControl1.Series(0).Points.Cast(Of DevExpress.XtraCharts.SeriesPoint).Select(Function(p) p.Argument & "=" & p.Values(0)))
    End Function

    Private Shared Function Righe(Griglia As DevExpress.XtraGrid.GridControl) As String
        ' A row's cells are joined by "/" (dates as yyyy-MM-dd) and rows by spaces, for example
        ' "Pane/2/15 Vino/1/7".
        Return String.Join(" ", CType(Griglia.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) String.Join("/", r.ItemArray.Select(Function(x) If(TypeOf x Is Date, CDate(x).ToString("yyyy-MM-dd"), x.ToString)))))
    End Function

    ''' <summary>What each panel's widget shows, one line per panel.</summary>
    Private Shared Function Mostra(D As CDashBoard) As List(Of String)
        Dim L As New List(Of String)
        For Each P In D.Pannelli
            Dim W As IWidget = P.Controls(0)
            Dim T As String = W.TipoWidget.ToString & ": "
            ' Select Case True takes the first TypeOf that matches, so the order of the cases
            ' decides which check a widget gets. A widget matching none shows only its type, as in
            ' "Nessuno: ".
            Select Case True
                Case TypeOf W Is CDGrafico : T &= Punti(W)
                Case TypeOf W Is CDObbiettivoR : T &= CType(W, CDObbiettivoR).LabelControl1.Text
                Case TypeOf W Is CDIndicatore : T &= CType(W, CDIndicatore).GaugeControl1.Gauges(0).Text
                Case TypeOf W Is CDTabellaRiassunto : T &= Righe(CType(W, CDTabellaRiassunto).GridControl1)
                Case TypeOf W Is CDTabella : T &= CType(CType(W, CDTabella).GridControl1.DataSource, DataTable).Rows.Count
                Case TypeOf W Is CDPromemoria : T &= Righe(CType(W, CDPromemoria).GridControl1)
            End Select
            L.Add(T)
        Next
        Return L
    End Function

    <Fact>
    Public Sub WidgetsFromTheMenuShowTheRecordsAndComeBackAfterARestart()
        Azzera()
        Dim Prima As List(Of String) = Nothing, Parametri As String = Nothing
        Esegui(PrimaVolta(Sub(fm)
                              ' The period is answered with the translated text, so it matches the
                              ' dialog's choice.
                              Dim Anno As String = NT.TR("CURRENTYEAR")
                              CreaVenditeECruscotto(fm)
                              SQL("INSERT INTO so_notifications (gguid,utc,notificationtitle,notificationdescription,[date],[read]) VALUES (@p0,@p1,@p2,@p3,@p4,0)", "n1", "mario", "Ordinare", "farina", Today)
                              SQL("INSERT INTO so_notifications (gguid,utc,notificationtitle,notificationdescription,[date],[read]) VALUES (@p0,@p1,@p2,@p3,@p4,1)", "n2", "mario", "Letto", "", Today)
                              Dim D = ApriCruscotto(fm)
                              ' Two months ago (LAST2MONTH) counts the sale of two months ago, not last month's.
                              SQL("INSERT INTO vendite (gguid,prodotto,importo,data) VALUES (@p0,@p1,@p2,@p3)", "v4", "Pane", 1, Today.AddMonths(-2))
                              SQL("INSERT INTO vendite (gguid,prodotto,importo,data) VALUES (@p0,@p1,@p2,@p3)", "v5", "Pane", 1, Today.AddMonths(-1))
                              ' With LAST2MONTH, v4 (two months ago) is counted and v5 (last
                              ' month) is not, so the indicator shows "1".
                              Assert.Equal("1", CType(Aggiungi(D, 0, "INDICATOREWIDGET", "TABLE", "vendite", "DATEFIELD", "Data", "PERIOD", NT.TR("LAST2MONTH")), CDIndicatore).GaugeControl1.Gauges(0).Text)
                              ' Both are removed, so the widgets below see only v1 to v3.
                              SQL("DELETE FROM vendite WHERE gguid IN ('v4','v5')")
                              ' The 12Q shape gives nine panels, and the ninth is left without a
                              ' widget.
                              Menu(D, 0, "12Q")
                              Assert.Equal(9, D.Pannelli.Count)
                              Aggiungi(D, 0, "ISTOGRAMMAWIDGET", "TABLE", "vendite", "GROUP", "Prodotto", "FIELD", "Importo")
                              Aggiungi(D, 1, "TORTAWIDGET", "TABLE", "vendite", "GROUP", "Prodotto")
                              Aggiungi(D, 2, "GRAFICOWIDGET", "TABLE", "vendite", "GROUP", "Data", "FIELD", "Importo", "DATEFIELD", "Data", "PERIOD", Anno)
                              ' The goal adds all three sales, 10+5+7=22, against 44, which is
                              ' 50%.
                              Aggiungi(D, 3, "OBBIETTIVOAWIDGET", "TITLE", "Incasso", "TABLE", "vendite", "FIELD", "Importo", "GOAL", "44")
                              ' Limited to this year, the count is 2 (v1 and v2).
                              Aggiungi(D, 4, "INDICATOREWIDGET", "TABLE", "vendite", "DATEFIELD", "Data", "PERIOD", Anno)
                              Aggiungi(D, 5, "TABELLARIEPI", "TABLE", "vendite", "GROUP", "Prodotto", "FIELD", "Importo")
                              Aggiungi(D, 6, "TABELLAGEN", "TABLE", "vendite")
                              Aggiungi(D, 7, "PROMEMORIA")
                              Prima = Mostra(D)
                              ' The settings of all the widgets are serialized, so the restart can
                              ' be compared setting by setting.
                              Parametri = String.Join("|", D.Pannelli.Select(Function(p) CType(p.Controls(0), IWidget).Parametri.ToString(Newtonsoft.Json.Formatting.None)))
                          End Sub))
        Dim Oggi = Today.ToShortDateString
        ' Promemoria shows only n1; n2 is stored with read=1 and does not appear.
        Assert.Equal({"GraficoIstogramma: Pane=15 Vino=7",
                      "GraficoTorta: Pane=2 Vino=1",
                      "GraficoLinea: " & Oggi & "=15",
                      "ObbiettivoRotondo: Incasso 22 / 44 (50%)",
                      "Indicatore: 2",
                      "TabellaRiepilogativa: Pane/2/15 Vino/1/7",
                      "TabellaGenerica: 3", "Promemoria: " & Today.ToString("yyyy-MM-dd") & "/Ordinare/farina",
                      "Nessuno: "}, Prima)
        Dim Dopo As List(Of String) = Nothing, ParametriDopo As String = Nothing
        Esegui(Riavvio(Sub(fm)
                           Dim D = ApriCruscotto(fm)
                           Dopo = Mostra(D)
                           ParametriDopo = String.Join("|", D.Pannelli.Select(Function(p) CType(p.Controls(0), IWidget).Parametri.ToString(Newtonsoft.Json.Formatting.None)))
                       End Sub))
        Assert.Equal(Prima, Dopo)
        ' The same views and the same stored settings after the restart show that the layout was
        ' saved and read back whole.
        Assert.Equal(Parametri, ParametriDopo)
    End Sub

    <Fact>
    Public Sub NoteTextAndButtonsKeepWhatIsTypedAfterARestart()
        Azzera()
        ' The text widget's file, in the program folder's temp folder, which the file dialog is
        ' answered with below.
        Dim Appunti As String = Path.Combine(Cartella, "temp", "appunti.txt")
        Dim P = PrimaVolta(Sub(fm)
                               CreaVenditeECruscotto(fm)
                               File.WriteAllText(Appunti, "prima")
                               Dim D = ApriCruscotto(fm)
                               CType(Aggiungi(D, 0, "NOTEWIDGET", "TITLE", "Da fare"), CDNote).MemoEdit1.Text = "latte"
                               ' The text widget loads its file, which holds "prima" at this
                               ' point.
                               Dim T = CType(Aggiungi(D, 1, "TESTOWIDGET"), CDTesto)
                               Assert.Equal("prima", T.MemoEdit1.Text)
                               T.MemoEdit1.Text = "seconda"
                               ' A new grid shape keeps the typed text, in its file and in the widget.
                               Menu(D, 0, "12Q")
                               Assert.Equal("seconda", File.ReadAllText(Appunti))
                               Assert.Equal("seconda", CType(D.Pannelli(1).Controls(0), CDTesto).MemoEdit1.Text)
                               ' BOTTONI opens FPulsantiWidget, which is answered below with one
                               ' button labelled "Apri".
                               Aggiungi(D, 2, "BOTTONI")
                               ' Panel 3 is emptied; after the restart it must hold a CDVuoto.
                               Menu(D, 3, "NESSUNWIDGET")
                           End Sub)
        ' The form type FinestraFile is answered by ScegliFile with the notes file.
        P.Add(FinestraFile, Sub(f) ScegliFile(f, Appunti))
        P.Add(GetType(FPulsantiWidget), Sub(f)
                                            Dim F1 = CType(f, FPulsantiWidget)
                                            F1.CTabella1.BottoneAggiungi.PerformClick()
                                            ' The new button is the first row of the dialog's
                                            ' table, and its label is set before OK.
                                            F1.CTabella1.TabellaDati.Rows(0)("label") = "Apri"
                                            F1.SimpleButton1.PerformClick()
                                        End Sub)
        Esegui(P)
        ' Closing the program saved the layout and wrote the text back to its file.
        Assert.Equal("seconda", File.ReadAllText(Appunti))
        Dim Dopo As String = Nothing
        Esegui(Riavvio(Sub(fm)
                           ' The widgets are taken in panel order, 0 to 3.
                           Dim W = ApriCruscotto(fm).Pannelli.Select(Function(x) x.Controls(0)).ToList
                           Dopo = String.Join("|", CType(W(0), CDNote).LabelControl1.Text, CType(W(0), CDNote).MemoEdit1.Text,
                                              CType(W(1), CDTesto).MemoEdit1.Text, CType(W(2), CDPulsanti).Panel1.Controls.OfType(Of DevExpress.XtraEditors.SimpleButton).Single.Text, W(3).GetType.Name)
                       End Sub))
        ' The note's title and text, the text widget's text, the button's label, and the empty
        ' panel's type.
        Assert.Equal("Da fare|latte|seconda|Apri|CDVuoto", Dopo)
    End Sub

    <Fact>
    Public Sub AWidgetIsRefreshedForItsOwnTableOnlyWithItsLiveRecords()
        Azzera()
        Dim Visto As New List(Of String)
        Esegui(PrimaVolta(Sub(fm)
                              CreaVenditeECruscotto(fm)
                              Dim W = Aggiungi(ApriCruscotto(fm), 0, "ISTOGRAMMAWIDGET", "TABLE", "vendite", "GROUP", "Prodotto", "FIELD", "Importo")
                              ' v4 has neither eli nor arc set, so it counts and Vino becomes
                              ' 7+3=10. v5 (eli=1) and v6 (arc=1) must not count.
                              SQL("INSERT INTO vendite (gguid,prodotto,importo) VALUES (@p0,@p1,@p2)", "v4", "Vino", 3)
                              SQL("INSERT INTO vendite (gguid,prodotto,importo,eli) VALUES (@p0,@p1,@p2,1)", "v5", "Vino", 100)
                              SQL("INSERT INTO vendite (gguid,prodotto,importo,arc) VALUES (@p0,@p1,@p2,1)", "v6", "Pane", 100)
                              ' A refresh for so_users must leave the histogram unchanged at
                              ' "Pane=15 Vino=7".
                              Assert.True(fm.ForzaAggiornaAnagrafica("so_users", Errore))
                              Visto.Add(Punti(W))
                              ' "VENDITE" in upper case still refreshes the widget bound to
                              ' "vendite", which now shows Vino=10.
                              Assert.True(fm.ForzaAggiornaAnagrafica("VENDITE", Errore))
                              Visto.Add(Punti(W))
                          End Sub))
        Assert.Equal({"Pane=15 Vino=7", "Pane=15 Vino=10"}, Visto)
    End Sub

End Class
