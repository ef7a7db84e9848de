Imports System.CodeDom.Compiler
Imports System.Reflection

' The plug-ins that the program loads from its folder when it opens a system (CSistema.CaricaSezioniEsterne,
' CaricaToolEsterni): a section shown in the menu and a tool run from the actions' menu.
Public Class PluginTests

    ''' <summary>A plug-in as its maker writes one: compiled against the program, the classes named as the loader looks for them.</summary>
    Private Const Sorgente As String = "
Imports System.Windows.Forms
Imports Zenrerex

Public Class CSectionZenrerex
    Implements ISectionE
    Public Property N4 As CZenrerex Implements ISectionE.N4
    Public Property SectionName As String = ""vetrina"" Implements ISectionE.SectionName
    Public Property GGUID As String = ""sezione-vetrina"" Implements ISectionE.GGUID
    Public Property Panel As Control = New Label Implements ISectionE.Panel
    Public Property TabelName As String = """" Implements ISectionE.TabelName
    Public Property SEED As String = ""*"" Implements ISectionE.SEED
    Public Property UseAdd As Boolean Implements ISectionE.UseAdd
    Public Property LabelAdd As String = """" Implements ISectionE.LabelAdd
    Public Function Initialize(errorn As CZenrerex.CError) As Boolean Implements ISectionE.Initialize
        Panel.Text = ""Vetrina: "" & N4.Database.CN.State.ToString
        Return True
    End Function
    Public Function Refresh(errorn As CZenrerex.CError) As Boolean Implements ISectionE.Refresh
        Return True
    End Function
    Public Function Add(errorn As CZenrerex.CError) As Boolean Implements ISectionE.Add
        Return True
    End Function
End Class

Public Class CToolZenrerex
    Implements IToolE
    Public Property TableName As String = """" Implements IToolE.TableName
    Public Property [Type] As IToolE.ToolType = IToolE.ToolType.Program Implements IToolE.Type
    Public Property ToolName As String = ""Conta tabelle"" Implements IToolE.ToolName
    Public Property N4 As CZenrerex Implements IToolE.N4
    Public Property Seed As String = ""*"" Implements IToolE.Seed
    Public Property GGUID As String = ""tool-conta"" Implements IToolE.GGUID
    Public Function ExecuteProgram(errorn As CZenrerex.CError) As Boolean Implements IToolE.ExecuteProgram
        Dim Comando = N4.Database.CN.CreateCommand()
        Comando.CommandText = ""SELECT COUNT(*) FROM so_tables""
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ""temp"", ""conta.txt""), Comando.ExecuteScalar().ToString)
        Return True
    End Function
    Public Function ExecuteDetail(detail As CZenrerex.CDetail, errorn As CZenrerex.CError) As Boolean Implements IToolE.ExecuteDetail
        Return True
    End Function
    Public Function ExecuteTableRow(table As CZenrerex.CTableView, row As DataRow, errorn As CZenrerex.CError) As Boolean Implements IToolE.ExecuteTableRow
        Return True
    End Function
End Class
"

    ''' <summary>Compiles the plug-in to a file with the program's own VB compiler (NT.GeneraScript's).</summary>
    Private Shared Sub Compila(Dll As String)
        ' CompilerParameters takes the referenced assemblies and then the output path, and
        ' GenerateExecutable stays False, so Dll is written as a library. The program's
        ' zenrerex.exe from the test output folder is referenced so that ISectionE, IToolE and
        ' CZenrerex resolve in the source.
        Dim Parametri As New CompilerParameters({"System.dll", "System.Data.dll", "System.Windows.Forms.dll", "Microsoft.VisualBasic.dll", Path.Combine(Cartella, "zenrerex.exe")}, Dll)
        ' The provider type is looked up by name in the program's own assembly only. It is held as
        ' Object, so the compile call below is late-bound at run time.
        Dim Compilatore As Object = Activator.CreateInstance(GetType(MMain).Assembly.GetType("Microsoft.VisualBasic.VBCodeProvider"))
        Dim Esito As CompilerResults = Compilatore.CompileAssemblyFromSource(Parametri, {Sorgente})
        ' On failure, the message joins every compiler error text with line feeds, so the test
        ' output shows why the plug-in did not build.
        Assert.False(Esito.Errors.HasErrors, String.Join(vbLf, Esito.Errors.Cast(Of CompilerError).Select(Function(e) e.ErrorText)))
    End Sub

    ''' <summary>
    ''' Searches the accordion menu depth-first: each element's own text is checked before its
    ''' children, so the first match in that order wins, and Nothing comes back when no element at
    ''' any depth has the text. For example, with a group "Archivio" that holds "Vetrina", the group
    ''' fails the test and the recursion into its Elements returns "Vetrina".
    ''' </summary>
    Private Shared Function Voce(Elementi As IEnumerable(Of DevExpress.XtraBars.Navigation.AccordionControlElement), Testo As String) As DevExpress.XtraBars.Navigation.AccordionControlElement
        For Each E In Elementi
            If E.Text = Testo Then Return E
            Dim Figlia = Voce(E.Elements, Testo)
            If Figlia IsNot Nothing Then Return Figlia
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub ASectionAndAToolBesideTheProgramShowInTheMenuAndRun()
        OpzioniTests.Inizio()
        ' One compiled assembly holds both classes. It is written next to the program under a
        ' section_ name, and a copy goes into tool\, before Esegui starts the program that loads
        ' them.
        Dim Sezione As String = Path.Combine(Cartella, "section_vetrina.dll")
        ' File.Copy creates no folders, so tool\ must exist first; Azzera deletes that folder.
        Directory.CreateDirectory(Path.Combine(Cartella, "tool"))
        Compila(Sezione)
        ' Without the overwrite flag, the copy throws if conta.dll is still there.
        File.Copy(Sezione, Path.Combine(Cartella, "tool", "conta.dll"))
        ' Pagina is filled inside the step and checked only after Main has returned. Conta lies
        ' under Cartella, the same base directory the tool combines with temp\conta.txt.
        Dim Pagina As String = Nothing, Conta As String = Path.Combine(Cartella, "temp", "conta.txt")
        Try
            Esegui(OpzioniTests.Passi(Sub(fm)
                                          ' The key is the GGUID value that the section class in
                                          ' Sorgente sets.
                                          Assert.True(NT.Sistema.ListaSezioniEsterne.ContainsKey("sezione-vetrina"))
                                          ' The section in the menu: a module of type -1 named after it.
                                          Assert.True(COpzioni.InserisciRiga("so_forms", New Dictionary(Of String, Object) From {
                                              {"tablename", "dlvetrina"}, {"formlabel", "Vetrina"}, {"formtype", -1}, {"displayable", DB.PermessoTotale},
                                              {"clienttype", 1}, {"formgroup", ""}, {"formicon", 0}, {"barbutton", 0}, {"param", "{}"}}, Errore, "T1"), Errore.MessaggioErrore)
                                          ' The menu is rebuilt so that the so_forms row inserted
                                          ' above becomes an element.
                                          Assert.True(fm.GeneraMenu(True, Errore), Errore.MessaggioErrore)
                                          ' The click handler is called directly with the element
                                          ' found by text.
                                          fm.PremoVoceMenu(Voce(fm.AccordionControl1.Elements, "Vetrina"), EventArgs.Empty)
                                          ' The section's Panel is the Label whose text Initialize
                                          ' set to "Vetrina: " plus the connection state; it is
                                          ' the first control of the selected tab page.
                                          Pagina = fm.ContenitoreTAB.SelectedTabPage.Controls(0).Text
                                          ' The tool in the actions' menu.
                                          Assert.True(fm.NavButton6.Visible)
                                          ' The tool's File.WriteAllText does not create folders,
                                          ' and Azzera removes temp\, so the folder is made before
                                          ' the tool runs.
                                          Directory.CreateDirectory(Path.GetDirectoryName(Conta))
                                          ' The ToolStripItem at NavButton6's index among the
                                          ' pane's buttons is the one clicked. The pointer is put
                                          ' 2 pixels inside its top-left corner before the click.
                                          Dim Pulsante As ToolStripItem = fm.TileNavPane2.Items(fm.TileNavPane2.Buttons.IndexOf(fm.NavButton6))
                                          Cursor.Position = fm.TileNavPane2.PointToScreen(New Point(Pulsante.Bounds.X + 2, Pulsante.Bounds.Y + 2))
                                          Pulsante.PerformClick()
                                          OpzioniTests.ClickVoce(fm, "TOOLPROGRAMMA")
                                      End Sub))
        Finally
            ' Runs whether or not the run threw; the copy under tool\ and the temp folder are left
            ' for Azzera, which deletes both folders.
            File.Delete(Sezione)
        End Try
        ' "Open" is the ConnectionState name, so Initialize ran with the database connection
        ' already open.
        Assert.Equal("Vetrina: Open", Pagina)
        Assert.True(File.Exists(Conta))
        ' The file holds the ExecuteScalar result of COUNT(*) over so_tables. A value above 0
        ' shows the query ran against a database that lists tables; CInt throws if the text is not
        ' a number.
        Assert.True(CInt(File.ReadAllText(Conta)) > 0)
    End Sub

End Class
