Imports DevExpress.XtraBars
Imports Newtonsoft.Json.Linq

' Prints, mail and reports: a print made in the options' prints list run from a record's card, its
' preview and PDF; a mail with a record's template sent to an SMTP receiver on this machine; a LUA
' report typed in its editor and run from the reports page.
Public Class StampeTests

    ''' <summary>An SMTP receiver on 127.0.0.1 that takes one mail and keeps its text.</summary>
    Private Class Ricevitore
        Implements IDisposable
        Private ReadOnly L As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Public Posta As String = ""
        Public ReadOnly Porta As Integer
        Public Sub New()
            L.Start()
            Porta = CType(L.LocalEndpoint, Net.IPEndPoint).Port
            Dim T As New Threading.Thread(AddressOf Ricevi) With {.IsBackground = True}
            T.Start()
        End Sub
        Private Sub Ricevi()
            Try
                Using C = L.AcceptTcpClient(), S = C.GetStream(), R As New StreamReader(S), W As New StreamWriter(S) With {.AutoFlush = True, .NewLine = vbCrLf}
                    W.WriteLine("220 pronto")
                    Dim Dati As New Text.StringBuilder, InDati As Boolean = False
                    Do
                        Dim Riga As String = R.ReadLine()
                        If Riga Is Nothing Then Exit Do
                        If InDati AndAlso Riga = "." Then
                            InDati = False
                            Posta = Dati.ToString
                            W.WriteLine("250 ok")
                        ElseIf InDati Then
                            Dati.AppendLine(Riga)
                        ElseIf Riga.StartsWith("DATA") Then
                            InDati = True
                            W.WriteLine("354 avanti")
                        ElseIf Riga.StartsWith("QUIT") Then
                            W.WriteLine("221 ciao")
                            Exit Do
                        Else
                            W.WriteLine("250 ok")
                        End If
                    Loop
                End Using
            Catch ex As Exception
            End Try
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            L.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' The table "clienti" (nome, email) with the sub-table "righe" (descr) among its additional
    ''' tables, and a client with two rows.
    ''' </summary>
    Private Shared Sub CreaClienti()
        Dim S = NT.Sistema
        Assert.True(DB.CreaTabella("clienti", S, Errore, False) AndAlso DB.CreaTabella("righe", S, Errore, False), Errore.MessaggioErrore)
        For Each C In {New CDati.CCampo(CDati.TipoCampo.Testo, "clienti", "nome", "Nome"), New CDati.CCampo(CDati.TipoCampo.Email, "clienti", "email", "Mail"),
                       New CDati.CCampo(CDati.TipoCampo.Testo, "righe", "descr", "Descrizione")}
            Assert.True(DB.SalvaCampo(C, S, Errore), Errore.MessaggioErrore)
        Next
        DashboardTests.SQL("UPDATE so_tables SET [param]=@p0 WHERE tablename=@p1", "{""additionals_tables"":[""righe""]}", "clienti")
        Assert.True(DB.CaricaTabelleBase(S, Errore), Errore.MessaggioErrore)
        DashboardTests.SQL("INSERT INTO clienti (gguid,nome,email) VALUES (@p0,@p1,@p2)", "g1", "Mario Rossi", "mario@example.test")
        DashboardTests.SQL("INSERT INTO righe (gguid,gguidp,ind,descr) VALUES (@p0,@p1,@p2,@p3)", "r1", "g1", 1, "Prima riga")
        DashboardTests.SQL("INSERT INTO righe (gguid,gguidp,ind,descr) VALUES (@p0,@p1,@p2,@p3)", "r2", "g1", 2, "Seconda riga")
    End Sub

    ''' <summary>Opens the client's card in its window and clicks the entry of its actions menu whose verb is Verbo.</summary>
    Private Shared Function Azione(fm As FMain, Verbo As String) As IDettaglio
        Dim D = fm.AggiungiDettaglioMobile("clienti", "g1", Errore)
        Assert.True(fm.AggiungiDettaglioMobile(D, Errore), Errore.MessaggioErrore)
        CType(D, CDettaglioBase).BottoneAzioni.PerformClick()
        Dim Voce As BarItem = fm.BM.Items.Cast(Of BarItem).Last(Function(i) TypeOf i.Tag Is Object() AndAlso CType(i.Tag, Object()).Length > 1 AndAlso Verbo.Equals(CType(i.Tag, Object())(1)) AndAlso CType(i.Tag, Object())(0) Is D)
        NT.PremoBottonePOPDettaglio(Voce, New ItemClickEventArgs(Voce, Nothing))
        Return D
    End Function

    ''' <summary>Closes the windows the test opened besides the main one.</summary>
    Private Shared Sub Chiudi(fm As FMain)
        For Each F In Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot fm).ToList
            F.Close()
        Next
    End Sub

    ''' <summary>The text a PDF writes (its Tj strings).</summary>
    Private Shared Function TestoPdf(Percorso As String) As String
        Dim T = Text.Encoding.GetEncoding(1252).GetString(File.ReadAllBytes(Percorso))
        Return String.Join(" ", Text.RegularExpressions.Regex.Matches(T, "\((.*?)\) Tj").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
    End Function

    <Fact>
    Public Sub APrintMadeInTheOptionsRunsFromACardAndItsPreviewIsSavedAndMailed()
        Azzera()
        Dim Anteprima As String = "", Pdf As String = "", Mail As String = "", Rifiuto As String = "", Pdf1 As String = Path.Combine(Cartella, "temp", "scheda.pdf")
        Dim P = AvvioTests.PrimaInstallazione(
            Sub(fm)
                CreaClienti()
                ' The print: made in the options' prints list, each block's label typed and its field taken
                ' from the block's field menu, which offers only the table it prints there.
                fm.ApriOpzioni()
                fm.PaginaOpzioni.XtraTabControl1.SelectedTabPage = fm.PaginaOpzioni.XtraTabPage3
                Dim Elenco = fm.PaginaOpzioni.CElencoStampe1
                Elenco.CTabella1.BottoneAggiungi.PerformClick()
                Dim Pagina = Elenco.ContenitoreTAB.SelectedTabPage.Controls(0)
                Dim Blocchi = Pagina.Controls.OfType(Of TabControl).Single
                Dim Campi = CType(Pagina.GetType.GetField("Campi", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Pagina), ContextMenuStrip)
                For Each B In {({"0", "Cliente: ", "clienti", "nome"}), ({"2", "Riga: ", "righe", "descr"})}
                    Blocchi.SelectedIndex = CInt(B(0))
                    Dim T = CType(Blocchi.SelectedTab.Controls(0), TextBox)
                    T.Text = B(1)
                    T.SelectionStart = T.TextLength
                    Pagina.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(x) x.Text = NT.TR("INSERTFIELD")).PerformClick()
                    Dim Tabella = Campi.Items.Cast(Of ToolStripMenuItem).Single(Function(x) x.Available)
                    Assert.Equal(B(2), Tabella.Text)
                    Tabella.DropDownItems.Cast(Of ToolStripItem).Single(Function(x) x.Text = B(3)).PerformClick()
                Next
                ' Continuous: the Detail block is printed once for each row, with no blank copies after them.
                Pagina.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of CheckBox).Single(Function(x) x.Text = NT.TR("CONTINUOUS")).Checked = True
                Assert.True(fm.SalvaPagineSpeciali(Errore), Errore.MessaggioErrore)
                ' The card's STAMPA, by a cloud guest whose mail (its user name) has an apostrophe: the preview shows the record and its rows.
                NT.Sistema.NomeUtente = "o'brien@example.test"
                Azione(fm, "STAMPA")
                Dim A = Application.OpenForms.OfType(Of FAnteprimaStampa).Single
                Anteprima = A.Testo.Text
                Assert.True(A.SalvaPDF(Pdf1, Errore), Errore.MessaggioErrore)
                Pdf = TestoPdf(Pdf1)
                ' The preview's mail: the PDF attached, to the card's address.
                A.SimpleButton3.PerformClick()
                Dim M = Application.OpenForms.OfType(Of CInviaMail).Single
                Using R As New Ricevitore
                    M.TextEdit3.Text = "127.0.0.1:" & R.Porta
                    M.TextEdit4.Text = "negozio@example.test"
                    M.SimpleButton1.PerformClick()
                    Mail = R.Posta
                End Using
                Chiudi(fm)
            End Sub)
        P.Add(GetType(FMessaggio), Sub(f)
                                       Dim F1 = CType(f, FMessaggio)
                                       If F1.LabelControl1.Text = NT.TR("SAVEOPTIONMOD") Then F1.SimpleButton1.PerformClick() Else f.Close()
                                   End Sub)
        ' The new print's table and name: with no name it is refused with a word, and the window stays.
        P.Add(GetType(FSceltaSuVGriglia), Sub(f)
                                              Dim S = CType(f, FSceltaSuVGriglia)
                                              S.Valore("TABELLA") = "clienti"
                                              S.SimpleButton1.PerformClick()
                                              Rifiuto = If(S.Visible, FM.NavButton2.Caption, "")
                                              S.Valore("NOME") = "Scheda"
                                              S.SimpleButton1.PerformClick()
                                          End Sub)
        Esegui(P)
        Assert.Equal(NT.TR("NAMENOTALLOWED"), Rifiuto)
        Assert.Matches("Cliente: Mario Rossi(.|\n)*Riga: Prima riga(.|\n)*Riga: Seconda riga", Anteprima)
        Assert.Matches("Cliente:.*Mario.*Rossi.*Riga:.*Prima.*riga.*Riga:.*Seconda.*riga", Pdf)
        Assert.Single(Text.RegularExpressions.Regex.Matches(Pdf, "Rossi"))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(Pdf, "Riga:").Count)
        Assert.Contains("To: mario@example.test", Mail)
        ' The PDF attached holds the record.
        Dim Allegato = Text.RegularExpressions.Regex.Match(Mail, "content-type: application/pdf;.*?\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)", Text.RegularExpressions.RegexOptions.Singleline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
        Assert.Contains("(Rossi) Tj", Text.Encoding.GetEncoding(1252).GetString(Convert.FromBase64String(Allegato.Groups(1).Value)))
    End Sub

    ''' <summary>A mail template's block (TX text) ending with the client's name field.</summary>
    Private Shared Function Blocco(Testo As String) As String
        Using T As New TXTextControl.TextControl
            T.Text = Testo
            T.Selection.Start = Testo.Length
            T.TextFields.Add(New TXTextControl.TextField("[nome]") With {.Name = "{""NC"":""nome"",""TC"":0,""MS"":""""}"})
            Dim B As Byte() = Nothing
            T.Save(B, TXTextControl.BinaryStreamType.XMLFormat)
            Return Convert.ToBase64String(B)
        End Using
    End Function

    <Fact>
    Public Sub AMailWithTheRecordsTemplateReachesTheReceiverAndItsServerIsKept()
        Azzera()
        Dim Mail As String = "", Server As String = "", Porta As Integer
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                CreaClienti()
                Dim Finestra As New JObject From {{"subject", Blocco("Per ")}, {"body", Blocco("Gentile ")}}
                DashboardTests.SQL("INSERT INTO so_mails (gguid,tablename,mailname,mailwindows) VALUES (@p0,@p1,@p2,@p3)", "m1", "clienti", "Saluto", Finestra.ToString)
                Azione(fm, "INVIAMAILTEMPLATE")
                Dim M = Application.OpenForms.OfType(Of CInviaMail).Single
                Using R As New Ricevitore
                    Porta = R.Porta
                    M.TextEdit3.Text = "127.0.0.1:" & Porta
                    M.TextEdit4.Text = "negozio@example.test"
                    Assert.True(M.Invia(Errore), Errore.MessaggioErrore)
                    Mail = R.Posta
                End Using
                ' The next mail window offers the same server; with nothing there it tells the error.
                Dim M2 As New CInviaMail
                M2.AddRecipientTo("mario@example.test")
                M2.SendMailPopup("", "")
                Server = M2.TextEdit3.Text
                Assert.False(M2.Invia(Errore))
                Assert.Equal("E483", Errore.CodiceErrore)
                Chiudi(fm)
            End Sub))
        Assert.Contains("To: mario@example.test", Mail)
        Assert.Contains("Subject: Per Mario Rossi", Mail)
        Assert.Contains("Gentile Mario Rossi", Mail)
        Assert.Equal("127.0.0.1:" & Porta, Server)
    End Sub

    ''' <summary>
    ''' Types Testo into C key by key (vbLf is Enter, vbBack Backspace), off the UI thread: each key's X
    ''' events go through the program's own message loop and are handled, with the character they post,
    ''' before the next (Mono's SendKeys aimed at C, as with no window manager Mono has no active window).
    ''' </summary>
    Private Shared Sub Digita(C As Control, Testo As String)
        Dim N = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        Dim Tasti = CType(GetType(SendKeys).GetField("keys", N).GetValue(Nothing), Collections.Queue)
        Dim Tasto = GetType(SendKeys).GetMethod("AddVKey", N, Nothing, {GetType(Integer), GetType(Boolean)}, Nothing)
        Dim Invia = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("SendInput", N)
        Dim Eventi As Object() = Nothing
        C.Invoke(Sub() Assert.True(C.Focus()))
        For Each Carattere In Testo
            ' The key's X symbol (Mono takes the code as one; US layout): ( ) are Shift 9 and 0, ' the key of ", capitals Shift.
            Dim i = ("()'" & vbLf).IndexOf(Carattere), Maiuscola = i = 0 OrElse i = 1 OrElse Char.IsUpper(Carattere)
            Dim Codice = If(i >= 0, {57, 48, 34, 13}(i), AscW(Char.ToLower(Carattere)))
            C.Invoke(Sub()
                         If Maiuscola Then Tasto.Invoke(Nothing, {16, True})
                         Tasto.Invoke(Nothing, {Codice, True})
                         Tasto.Invoke(Nothing, {Codice, False})
                         If Maiuscola Then Tasto.Invoke(Nothing, {16, False})
                         Eventi = Tasti.ToArray
                         Tasti.Clear()
                     End Sub)
            For Each E In Eventi
                C.Invoke(Sub() Invia.Invoke(Nothing, {C.Handle, New Collections.Queue({E})}))
                C.Invoke(New MethodInvoker(Sub() Return))
                C.Invoke(New MethodInvoker(Sub() Return))
            Next
        Next
    End Sub

    <Fact>
    Public Sub AReportTypedInItsEditorRunsFromTheReportsPageWithItsFilter()
        Azzera()
        Dim Righe As New List(Of String), Fallito As Exception = Nothing
        Dim Passi = AvvioTests.PrimaInstallazione()
        Passi(GetType(FMain)) =
            Sub(x)
                Dim fm = CType(x, FMain)
                CreaClienti()
                fm.ApriReport()
                fm.PaginaReport.CTabella1.BottoneAggiungi.PerformClick()
                Dim F = Application.OpenForms.OfType(Of FReportScript).Single
                F.TextEdit1.Text = "Vendite"
                F.TextEdit2.Text = "Righe dei clienti"
                Dim Pagine = F.XtraTabControl1.TabPages.Cast(Of DevExpress.XtraTab.XtraTabPage).Select(Function(p) CType(p.Controls(0), CReportScriptAZ)).ToList
                ' Typed as a user types, while the program runs: a fragment and Enter take the command from the list.
                Dim Utente As New Threading.Thread(
                    Sub()
                        Try
                            Digita(Pagine(0).RC, "filtertable.addte" & vbLf & New String(vbBack, 17) & "('n','Nome')" & vbLf & "filtertable.setv" & vbLf & New String(vbBack, 15) & "('n','Mario')")
                            fm.Invoke(Sub() F.XtraTabControl1.SelectedTabPage = Pagine(1).Pagina)
                            Digita(Pagine(1).RC, "reporttable.addtextcolumn('nome','Nome',100,true)" & vbLf & "reporttable.addtextcolumn('descr','Riga',100,true)" & vbLf &
                                "local f = filtertable.getvalue('n')" & vbLf & "local t = database.getsql('select c.nome, r.descr from clienti c inner join righe r on r.gguidp=c.gguid order by r.ind')" & vbLf &
                                "for i,r in ipairs(t.getrows()) do if string.find(r.getvalue('nome'), f, 1, true) == 1 then local n = reporttable.adddatarow(); n.setvalue('nome', r.getvalue('nome')); n.setvalue('descr', r.getvalue('descr')) end end")
                            fm.Invoke(
                                Sub()
                                    Assert.Equal("filtertable.addtextrow('n','Nome')" & vbLf & "filtertable.setvalue('n','Mario')", Pagine(0).RC.Text)
                                    Assert.True(F.SalvaReport())
                                    F.Close()
                                    Dim Pagina = fm.PaginaReport
                                    Assert.Equal("Righe dei clienti", Pagina.CTabella1.TabellaDati.Rows(0)("reportname"))
                                    For Each Nome In {"Mario", "Luigi"}
                                        CType(Pagina.VGridControl1.Rows(0), DevExpress.XtraVerticalGrid.Rows.EditorRow).Properties.Value = Nome
                                        Assert.True(Pagina.EseguiReport(Errore), Errore.MessaggioErrore)
                                        Righe.Add(String.Join("|", CType(Pagina.GridControl1.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r("nome") & "/" & r("descr"))))
                                    Next
                                End Sub)
                        Catch ex As Exception
                            Fallito = ex
                        End Try
                        fm.BeginInvoke(Sub()
                                           Chiudi(fm)
                                           fm.Close()
                                       End Sub)
                    End Sub)
                Utente.IsBackground = True
                Utente.Start()
            End Sub
        ' An exception in a key's handler would end the program (Mono's default): here it fails the test.
        Dim Guasto As Threading.ThreadExceptionEventHandler = Sub(s, e) Fallito = e.Exception
        AddHandler Application.ThreadException, Guasto
        Try
            Esegui(Passi)
        Finally
            RemoveHandler Application.ThreadException, Guasto
        End Try
        If Fallito IsNot Nothing Then Throw New Exception(Fallito.Message, Fallito)
        Assert.Equal({"Mario Rossi/Prima riga|Mario Rossi/Seconda riga", ""}, Righe)
    End Sub

End Class
