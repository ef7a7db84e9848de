Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraVerticalGrid
Imports Newtonsoft.Json.Linq

' A table's parameters: FTabella opened from the options page, each of its dialogs
' changing its part, saved by OK, read again after a restart and applied by a record card.
Public Class ParametriTabellaTests

    ''' <summary>Clicks an editor (a link), as the grids pass a click to the editor they open.</summary>
    Private Shared Sub Clicca(Editor As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Editor, {EventArgs.Empty})
    End Sub

    Private Shared Sub CliccaRiga(G As VGridControl, R As Rows.BaseRow)
        G.FocusedRow = R
        G.ShowEditor()
        Clicca(G.ActiveEditor)
    End Sub

    Private Shared Sub CliccaCella(V As GridView, Colonna As String)
        V.FocusedColumn = V.Columns(Colonna)
        V.ShowEditor()
        Clicca(V.ActiveEditor)
    End Sub

    ''' <summary>A rule editor's step: a new row, these cells, OK.</summary>
    Private Shared Function Regola(ParamArray Celle() As Object) As Action(Of Form)
        Return Sub(f)
                   Dim F1 = CType(f, FEditorRegole)
                   F1.CTabella1.BottoneAggiungi.PerformClick()
                   For i As Integer = 0 To Celle.Length - 1 Step 2
                       If TypeOf Celle(i + 1) Is String Then
                           F1.CTabella1.VistaGriglia.SetRowCellValue(F1.CTabella1.VistaGriglia.FocusedRowHandle, CStr(Celle(i)), Celle(i + 1))
                       Else
                           CliccaCella(F1.CTabella1.VistaGriglia, CStr(Celle(i)))
                       End If
                   Next
                   F1.SimpleButton2.PerformClick()
               End Sub
    End Function

    ''' <summary>Opens the parameters of a table from the options page's tables editor (its link cell).</summary>
    Private Shared Sub ApriParametri(fm As FMain, Tabella As String)
        Dim V As GridView = fm.PaginaOpzioni.CEditorTabelle1.CTabella1.VistaGriglia
        V.FocusedRowHandle = Enumerable.Range(0, V.RowCount).First(Function(h) V.GetDataRow(h)("tablename").ToString = Tabella)
        CliccaCella(V, "tparametri")
    End Sub

    <Fact>
    Public Sub SavedParametersKeepTheTablesViewRightWithNoCategories()
        Azzera()
        Dim Passi = AvvioTests.PrimaInstallazione(
            Sub(fm)
                ModuloDiProva.Crea(CDati.TipoModulo.Anagrafica)
                fm.ApriOpzioni()
                ApriParametri(fm, "attivita")
                Dim R As DataRow = NT.Sistema.Tabella("SELECT displayable,[param] FROM so_tables WHERE tablename='attivita'").Rows(0)
                Assert.Equal(DB.PermessoTotale, CDbl(R("displayable")))
                Assert.Contains("list_layout", R("param").ToString)
                Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
                Assert.Contains(fm.VociMenu, Function(V) V.Modulo.NomeTabella = "attivita")
            End Sub)
        Passi.Add(GetType(FTabella), Sub(f) CType(f, FTabella).SimpleButton4.PerformClick())
        Esegui(Passi)
    End Sub

    <Fact>
    Public Sub EachDialogChangesItsPartWhichHoldsAfterARestartAndActsOnACard()
        Azzera()
        Dim Tabella As String = ""
        Dim Passi = AvvioTests.PrimaInstallazione(
            Sub(fm)
                SchedaTests.CreaClienti()
                Assert.True(DB.CreaTabella("ordini", NT.Sistema, Errore, False), Errore.MessaggioErrore)
                fm.ApriOpzioni()
                Tabella = "clienti"
                ApriParametri(fm, "clienti")
                Tabella = "ordini"
                ApriParametri(fm, "ordini")
            End Sub)
        ' clienti: an expression, a read trigger (its pairings in their own dialog) and the title of its rows.
        Passi.Add(GetType(FTabella), Sub(f)
                                         Dim T = CType(f, FTabella)
                                         If Tabella = "clienti" Then
                                             For Each R In {T.row7, T.row10}
                                                 CliccaRiga(T.VGridControl1, R)
                                             Next
                                             SchedaTests.Premi(T.row, DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)
                                         Else
                                             ' Pending documents and reminder templates are for the Pro version.
                                             Assert.False(T.row13.Visible OrElse T.row22.Visible)
                                             For Each R In {T.row21, T.row8, T.row15, T.row16, T.row18, T.row17}
                                                 CliccaRiga(T.VGridControl1, R)
                                             Next
                                         End If
                                         T.SimpleButton4.PerformClick()
                                     End Sub)
        Passi.Add(GetType(FEspressioni), Regola("nomecampo", "[doppio]", "valori", "[eta]*2"))
        Passi.Add(GetType(FTrigger), Regola("nomecampo", "[nome]", "stringasql", "SELECT eta FROM clienti WHERE nome=[nome]", "abbinamenti", Nothing, "condizioni", Nothing))
        ' The trigger's condition, in its own dialog: doppio not between 10 and 20.
        Passi.Add(GetType(FEditorRegole), Sub(f) If f.Text.EndsWith(NT.TR("CONDITIONS")) Then Regola("C", "[doppio]", "CO", NT.TR("NOTBETWEEN"), "V1", "10", "V2", "20")(f) Else Regola("FROM", "[eta]", "TO", "[eta]")(f))
        Passi.Add(GetType(FEditorAbbinamento), Sub(f)
                                                   CType(f, FEditorAbbinamento).Testo.Text = "[nome]"
                                                   CType(f, FEditorAbbinamento).SimpleButton1.PerformClick()
                                               End Sub)
        ' ordini: one rule in each other dialog.
        Passi.Add(GetType(FTriggerW), Regola("stringasql", "UPDATE note SET testo='x'"))
        For Each Tipo In {GetType(FEstrazioni), GetType(FModificatori), GetType(FCommentiDOC), GetType(FRegoleFormattazione), GetType(FRipartitori)}
            Passi.Add(Tipo, Regola())
        Next
        Esegui(Passi)

        ' After a restart: what the dialogs set is in so_tables, and a card of clienti applies it.
        Azzera_Globali()
        Dim Param = Function(T As String) JObject.Parse(CStr(NT.Sistema.Tabella("SELECT [param] FROM so_tables WHERE tablename='" & T & "'").Rows(0)(0)))
        Esegui(New Dictionary(Of Type, Action(Of Form)) From {
            {GetType(FSplash), AddressOf Accedi},
            {GetType(FMain), Sub(f)
                                 Dim P As JObject = Param("clienti")
                                 Assert.Equal("[nome]", P("list_layout")("title").ToString)
                                 Assert.Equal({"note"}, P("additionals_tables").Select(Function(X) X.ToString))
                                 Dim C As CDati.CTabellaDB = DB.CreaCTabellaDB(NT.Sistema, "clienti")
                                 Assert.Equal("[{""key"":""[doppio]"",""exp"":""[eta]*2""}]", Newtonsoft.Json.JsonConvert.SerializeObject(C.Espressioni))
                                 Assert.Equal("[nome]", C.TriggerLettura.Single()("key").ToString)
                                 Assert.Equal("[{""FROM"":""[eta]"",""TO"":""[eta]""}]", C.TriggerLettura.Single()("ABBI").ToString(Newtonsoft.Json.Formatting.None))
                                 P = Param("ordini")
                                 For Each K In {"triggerw", "extractions", "MOD", "NOTE", "FRULE", "SPLIT"}
                                     Assert.Equal(K & " 1", K & " " & If(CType(P(K), JArray)?.Count, 0))
                                 Next
                                 ' The expression: doppio shows twice eta.
                                 Dim D = SchedaTests.Apri("")
                                 SchedaTests.Scrivi(D, "nome", "Mario")
                                 SchedaTests.Scrivi(D, "eta", 21D)
                                 Assert.Equal(42, CDbl(SchedaTests.Riga(D, "doppio")(True)))
                                 D.BottoneSalva.PerformClick()
                                 D.BottoneChiudi.PerformClick()
                                 ' The read trigger: a name already saved brings its eta, and the expression follows.
                                 D = SchedaTests.Apri("")
                                 SchedaTests.Scrivi(D, "nome", "Mario")
                                 Assert.Equal(21, CDbl(SchedaTests.Riga(D, "eta")(True)))
                                 Assert.Equal(42, CDbl(SchedaTests.Riga(D, "doppio")(True)))
                                 ' Its condition: doppio at 15 keeps it from firing (eta is cleared), at 5 it fires.
                                 SchedaTests.Scrivi(D, "doppio", 15D)
                                 Assert.Equal(0, CDbl(SchedaTests.Riga(D, "eta")(True)))
                                 SchedaTests.Scrivi(D, "doppio", 5D)
                                 Assert.Equal(21, CDbl(SchedaTests.Riga(D, "eta")(True)))
                                 ' A name with a quote is looked up as well.
                                 SchedaTests.Scrivi(D, "nome", "D'Amico")
                                 SchedaTests.Scrivi(D, "eta", 30D)
                                 D.BottoneSalva.PerformClick()
                                 D.BottoneChiudi.PerformClick()
                                 D = SchedaTests.Apri("")
                                 SchedaTests.Scrivi(D, "nome", "D'Amico")
                                 Assert.Equal(30, CDbl(SchedaTests.Riga(D, "eta")(True)))
                                 ' One more expression, which cannot be computed while eta is 0: after it fails once, the card still computes doppio.
                                 Assert.True(COpzioni.EseguiSQL("UPDATE so_tables SET expressions=@p0 WHERE tablename='clienti'", {"[{""key"":""[doppio]"",""exp"":""1+100%[eta]""},{""key"":""[doppio]"",""exp"":""[eta]*2""}]"}, Errore, "T4"), Errore.MessaggioErrore)
                                 Assert.True(DB.CaricaTabelleBase(NT.Sistema, Errore), Errore.MessaggioErrore)
                                 D = SchedaTests.Apri("")
                                 SchedaTests.Scrivi(D, "eta", 0D)
                                 SchedaTests.Scrivi(D, "eta", 4D)
                                 Assert.Equal(8, CDbl(SchedaTests.Riga(D, "doppio")(True)))
                                 f.Close()
                             End Sub}})
    End Sub

End Class
