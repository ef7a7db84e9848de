' Stand-in for System.dll's Microsoft.VisualBasic.VBCodeProvider, whose compiler (vbnc under Mono) is not
' on this machine: CompileAssemblyFromSource compiles through the Roslyn Visual Basic compiler
' (Microsoft.CodeAnalysis.VisualBasic). Compiled into the program as source, it takes the place of
' System's class of the same name. Only what NT.GeneraScript uses.
Imports System.CodeDom.Compiler
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace Global.Microsoft.VisualBasic
    Public Class VBCodeProvider
        Implements IDisposable

        ' Project-level imports and references a compiler gives every source, as a VB project has them.
        Private Shared ReadOnly ImportsBase As String() = {"Microsoft.VisualBasic", "System", "System.Collections", "System.Collections.Generic", "System.Data", "System.Diagnostics", "System.Linq", "System.Drawing", "System.Windows.Forms"}
        Private Shared ReadOnly RiferimentiBase As String() = {"mscorlib.dll", "System.Core.dll", "System.Drawing.dll"}

        Public Function CompileAssemblyFromSource(Parametri As CompilerParameters, ParamArray Sorgenti As String()) As CompilerResults
            Dim Risultati As New CompilerResults(Parametri.TempFiles)
            Dim Alberi = Sorgenti.Select(Function(s) VisualBasicSyntaxTree.ParseText(s)).ToList()
            Dim Riferimenti As New List(Of MetadataReference)
            For Each Nome As String In RiferimentiBase.Concat(Parametri.ReferencedAssemblies.Cast(Of String)()).Distinct(StringComparer.OrdinalIgnoreCase)
                Riferimenti.Add(MetadataReference.CreateFromFile(TrovaAssembly(Nome)))
            Next
            Dim Opzioni As New VisualBasicCompilationOptions(If(Parametri.GenerateExecutable, OutputKind.ConsoleApplication, OutputKind.DynamicallyLinkedLibrary),
                globalImports:=GlobalImport.Parse(ImportsBase), optionStrict:=OptionStrict.Off, optionInfer:=True)
            Dim Compilazione = VisualBasicCompilation.Create(IO.Path.GetFileNameWithoutExtension(If(String.IsNullOrEmpty(Parametri.OutputAssembly), IO.Path.GetRandomFileName(), Parametri.OutputAssembly)), Alberi, Riferimenti, Opzioni)
            Using Flusso As New IO.MemoryStream
                Dim Esito = Compilazione.Emit(Flusso)
                For Each D As Diagnostic In Esito.Diagnostics.Where(Function(x) x.Severity >= DiagnosticSeverity.Warning)
                    Dim Posizione = D.Location.GetLineSpan()
                    Risultati.Errors.Add(New CompilerError(Posizione.Path, Posizione.StartLinePosition.Line + 1, Posizione.StartLinePosition.Character + 1, D.Id, D.GetMessage()) With {.IsWarning = D.Severity = DiagnosticSeverity.Warning})
                Next
                If Not Esito.Success Then Return Risultati
                If Parametri.GenerateInMemory Then
                    Risultati.CompiledAssembly = Global.System.Reflection.Assembly.Load(Flusso.ToArray())
                Else
                    Risultati.PathToAssembly = If(String.IsNullOrEmpty(Parametri.OutputAssembly), IO.Path.Combine(IO.Path.GetTempPath(), Compilazione.AssemblyName & ".dll"), Parametri.OutputAssembly)
                    IO.File.WriteAllBytes(Risultati.PathToAssembly, Flusso.ToArray())
                End If
            End Using
            Return Risultati
        End Function

        ''' <summary>A path as given, else the file of that name (in any case) in the framework's folder.</summary>
        Private Shared Function TrovaAssembly(Nome As String) As String
            If IO.File.Exists(Nome) Then Return Nome
            Dim Cartella As String = IO.Path.GetDirectoryName(GetType(Object).Assembly.Location)
            Dim Trovato = IO.Directory.GetFiles(Cartella).FirstOrDefault(Function(f) String.Equals(IO.Path.GetFileName(f), IO.Path.GetFileName(Nome), StringComparison.OrdinalIgnoreCase))
            Return If(Trovato, Nome)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
