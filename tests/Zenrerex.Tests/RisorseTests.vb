Imports DevExpress.XtraBars
Imports TS = Zenrerex.CEditorScript.TipoScript

' The program's resources (translations, designers' resources, script templates) and its VB scripts.
Public Class RisorseTests

    ''' <summary>The keys that the source files pass to TR.</summary>
    Private Shared Function ChiaviDelCodice() As IEnumerable(Of String)
        ' Five levels up from the test output folder, then into the program's src folder. Only the
        ' *.vb files at the top of that folder are read, since GetFiles searches no subfolders
        ' here.
        Dim Sorgenti = Path.Combine(Cartella, "..", "..", "..", "..", "..", "002_Zenrerex", "src")
        ' Only calls written as a whole-word TR with a literal key are found: NT.TR("SAVE?")
        ' yields SAVE?, while a key passed in a variable is not matched. Distinct drops keys that
        ' repeat across files.
        Return Directory.GetFiles(Sorgenti, "*.vb").SelectMany(Function(f) Text.RegularExpressions.Regex.Matches(File.ReadAllText(f), "\bTR\(""([^""]+)""\)").Cast(Of Text.RegularExpressions.Match)) _
            .Select(Function(m) m.Groups(1).Value).Distinct()
    End Function

    <Fact>
    Public Sub EveryKeyHasAnEnglishTextAndEveryLanguageGivesWorkingFileFilters()
        ' Only the globals are reset; no run and no folder reset are needed to read translations.
        Azzera_Globali()
        NT.Lingua = "EN"
        ' The EN resource is a JSON object that maps each key to its text.
        Dim EN = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(Zenrerex.My.Resources.Resources.EN)
        ' On failure, Assert.Empty lists the keys that have no English text.
        Assert.Empty(ChiaviDelCodice().Where(Function(k) Not EN.ContainsKey(k)))
        Assert.Equal("The table already exists:", NT.TR("TABLEALREADYEXIST"))
        ' The texts the code hands to a file dialog as its filter.
        For Each L In {"IT", "RO", "ES", "FR", "EN"}
            ' TR reads the current Lingua, so each pass gets that language's texts.
            NT.Lingua = L
            For Each K In {"FILETYPE2", "FILETYPETXT", "FILEOFLOAD", "IMAGEFILELOAD", "IMPORTDATAFILELOAD", "TYPEEXPORTGRID", "FILETYPEPDF", "FILETYPERTF"}
                Using D As New OpenFileDialog
                    ' Setting Filter throws ArgumentException when its text is not a valid
                    ' pattern. The Contains check also rejects an empty filter, which Filter
                    ' accepts, and the message names the failing language and key.
                    D.Filter = Replace(NT.TR(K), "*n*", EstensionePacchetto)
                    Assert.True(D.Filter.Contains("|"), L & " " & K)
                End Using
            Next
        Next
    End Sub

    <Fact>
    Public Sub EveryDesignedWindowBuildsWithItsResources()
        Azzera()
        Dim Falliti As New List(Of String), Fatti As New List(Of String)
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                ' Takes concrete control types that declare an InitializeComponent of their own
                ' (DeclaredOnly, so an inherited one does not count) and have a public
                ' parameterless constructor. They are built inside the FMain step, with the
                ' program running.
                For Each Tipo In GetType(FMain).Assembly.GetTypes.Where(Function(x) GetType(Control).IsAssignableFrom(x) AndAlso Not x.IsAbstract AndAlso
                                                                           x.GetMethod("InitializeComponent", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly) IsNot Nothing AndAlso
                                                                           x.GetConstructor(Type.EmptyTypes) IsNot Nothing)
                    Try
                        ' Each control is disposed at once, since only its construction is under
                        ' test.
                        CType(Activator.CreateInstance(Tipo), Control).Dispose()
                        Fatti.Add(Tipo.Name)
                    Catch ex As Exception
                        ' Activator wraps a constructor's exception in a
                        ' TargetInvocationException, so the inner message is the one kept.
                        Falliti.Add(Tipo.Name & ": " & If(ex.InnerException, ex).Message)
                    End Try
                Next
            End Sub))
        Assert.Empty(Falliti)
        ' Among them, those whose designers read their own resources.
        Assert.Empty({"CDPulsanti", "CEditorAlberi", "CEditorDataBase", "CEditorScript", "CEditorScriptLUA", "CEditorUtenti", "CImportatoreDati", "FEditorScript"}.Except(Fatti))
    End Sub

    <Fact>
    Public Sub ANewScriptSavedUnchangedCompilesAndRuns()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                fm.ApriOpzioni()
                Dim Editor = fm.PaginaOpzioni.CEditorScript1
                ' The add button's menu, then its entry for the program's opening.
                Editor.CTabella1.BottoneAggiungi.PerformClick()
                ' The entry is the popup item whose Tag is an Object array with the script type at
                ' index 1; First throws if the menu has none.
                Dim Voce = fm.BottoniMenuPop.First(Function(b) TypeOf b.Tag Is Object() AndAlso b.Tag(1) = TS.AperturaProgramma)
                Editor.PremoBottonePOP(Voce, New ItemClickEventArgs(Voce, Nothing))
                ' The new template counts as an unsaved change even though nothing was typed.
                Assert.True(Editor.MODATT)
                Assert.True(Editor.Salva(Errore), Errore.MessaggioErrore)
                ' The index key joins "**", the program name, "-" and the script type's number.
                Dim Chiave = "**" & NomeProgramma & "-" & CInt(TS.AperturaProgramma)
                Assert.True(NT.Sistema.IndiceScript.ContainsKey(Chiave))
                Assert.True(NT.Sistema.IndiceScript(Chiave).Execute(fm, NT, DB, Errore))
                ' Loaded again from the database, as at the next start.
                NT.Sistema.IndiceScript.Clear()
                ' With the index cleared, finding the key again shows the script was saved to the
                ' database and not only held in memory.
                Assert.True(NT.Sistema.CaricaElencoScript(True, Errore), Errore.MessaggioErrore)
                Assert.True(NT.Sistema.IndiceScript.ContainsKey(Chiave))

                ' A script's own code runs against the program's objects and the grid library.
                Dim S = NT.GeneraScript(Replace(Editor.CaricaTemplateScript(TS.AzioneProgramma), "Return True", "errore.MessaggioErrore = NT.Sistema.NomeUtente & New DevExpress.XtraEditors.TextEdit().GetType.Name : Return False", 1, 1), False, TS.AzioneProgramma, Errore)
                Assert.NotNull(S)
                Dim E As New CPocketSell.CErrore
                Assert.False(S.Execute(fm, NT, DB, E))
                ' "mario" is the account's user name, so the script read NT.Sistema and built a
                ' DevExpress editor.
                Assert.Equal("marioTextEdit", E.MessaggioErrore)
                ' A script that doesn't compile gives the compiler's message.
                Assert.Null(NT.GeneraScript("Public Class CScript_Program" & vbCrLf & "Sub", False, TS.AzioneProgramma, Errore))
                ' A class header followed by a bare Sub does not compile; GeneraScript then
                ' returns Nothing and fills Errore with code EAAA and a message that names the
                ' line.
                Assert.Equal("EAAA", Errore.CodiceErrore)
                Assert.Contains("Line", Errore.MessaggioErrore)
            End Sub))
    End Sub

End Class
