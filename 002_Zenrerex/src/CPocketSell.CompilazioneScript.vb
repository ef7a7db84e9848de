' Provides CPocketSell helpers: a drive serial reader, a startup statistics ping, runtime
' compilation of VB script source into IScript objects, and a spreadsheet row extractor. Script
' compilation runs in two steps: ParametriScript builds the compiler settings, then GeneraScript
' optionally decrypts the source, compiles it in memory and instantiates a class chosen by script
' type. GeneraScript and LeggiFileExcel reset the ByRef CErrore on entry, fill it on failure and
' then return Nothing. The VBC alias names the Visual Basic namespace that holds the CodeDom
' provider.
Imports VBC = Microsoft.VisualBasic

Partial Class CPocketSell

	''' <summary>
	''' Uses the late-bound COM FileSystemObject to get the volume serial of the drive holding
	''' _PercorsoProgramma, returned as a decimal string.
	''' </summary>
	Public Function LeggiSerialePC() As String

		Dim file As Object
		Dim drive As Object

		file = CreateObject("Scripting.FileSystemObject")

		' GetDriveName keeps only the drive part of the path, so "C:\App\" yields "C:", and
		' GetDrive returns the matching Drive object.
		drive = file.GetDrive(file.GetDriveName(_PercorsoProgramma))

		Dim serialNum As Long
		If drive.IsReady Then
			' The serial comes back as a signed number, so Math.Abs turns a value such as -123
			' into 123. A ready drive therefore always gives a non-negative result, which keeps
			' the -1 below distinct.
			serialNum = Math.Abs(drive.SerialNumber)
		Else
			serialNum = -1
		End If

		' Dropping both references lets the COM objects be released once the runtime collects
		' them.
		drive = Nothing
		file = Nothing

		Return serialNum.ToString
	End Function
    ''' <summary>
    ''' Sends an "open" usage event to IndirizzoServer as a GET query string, unless DebugMode is
    ''' on. The query carries the anonymous id, language, seed and locale, and the mail only for an
    ''' authenticated account. Exceptions raised while building or starting the request are
    ''' swallowed, so startup goes on regardless.
    ''' </summary>
    Public Sub InformaAvvio()
        Try
            If DebugMode = True Then
                Return
            End If

            Dim AddressStr As String = ""
            Dim Infos As String = ""
            If NT.Sistema.Cloud = True Then
                ' Infos is appended at the end of both URLs, and it stays empty unless the system
                ' is cloud based.
                Infos = "&db=" & NT.Sistema.NomeSistema
            End If
            ' The current account is looked up by NT.AccountAttuale, and an IdAccount of 0 selects
            ' the branch without user_mail. The locale is NT.Lingua, an underscore and the
            ' upper-cased NT.Localita, so "it" and "it" give "it_IT".
            If NT.AccountMCP.Item(NT.AccountAttuale).IdAccount = 0 Then
                'ho un account anonimo
                AddressStr = IndirizzoServer & "/_master/?action=stat&system=" & LCase(SiglaProgramma) & "&ida=" & NT.IDAnonimo & "&event=open&lang=" & Lingua & "&seed=" & NT.Sistema.Seme & "&locale=" & NT.Lingua & "_" & UCase(NT.Localita) & "&dos=Windows" & Infos
            Else
                'ho un account autenticato
                AddressStr = IndirizzoServer & "/_master/?action=stat&system=" & LCase(SiglaProgramma) & "&ida=" & NT.IDAnonimo & "&user_mail=" & NT.Sistema.NomeUtente & "&event=open&lang=" & Lingua & "&seed=" & NT.Sistema.Seme & "&locale=" & NT.Lingua & "_" & UCase(NT.Localita) & "&dos=Windows" & Infos
            End If
            ' The returned task is not awaited, so neither the response nor a later network
            ' failure is observed here.
            CreaConnessioneHTTP(AddressStr).GetResponseAsync()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub InformaChiusura()
        Return
    End Sub
    Public Sub InformaNuovaInstallazione()
    End Sub
    ''' <summary>
    ''' Restituisce i parametri necessari alla compilazione degli script VB della LogicProgram.
    ''' </summary>
    Private Function ParametriScript() As CodeDom.Compiler.CompilerParameters
        ' A new parameter set is built on every call, so changes made to one compilation do not
        ' carry into the next.
        Dim ParScript As New CodeDom.Compiler.CompilerParameters

        With ParScript
            ' Framework assemblies are given by file name only, while the DevExpress ones are full
            ' paths. PercorsoProgramma is concatenated directly, so it must end with a separator,
            ' for example "C:\App\" + "DevExpress.Utils.v15.2.dll".
            .ReferencedAssemblies.Add("System.dll")
            .ReferencedAssemblies.Add("system.xml.dll")
            .ReferencedAssemblies.Add("system.data.dll")
            .ReferencedAssemblies.Add("microsoft.visualbasic.dll")
            .ReferencedAssemblies.Add("system.windows.forms.dll")

            .ReferencedAssemblies.Add(PercorsoProgramma & "DevExpress.Utils.v15.2.dll")
            .ReferencedAssemblies.Add(PercorsoProgramma & "DevExpress.XtraGrid.v15.2.dll")
            .ReferencedAssemblies.Add(PercorsoProgramma & "DevExpress.XtraEditors.v15.2.dll")
            .ReferencedAssemblies.Add(PercorsoProgramma & "DevExpress.Data.v15.2.dll")

            ' Warnings do not fail the build; only entries flagged as errors make GeneraScript
            ' reject the script.
            .TreatWarningsAsErrors = False

            ' Emitting a library means the script source needs no entry point. GenerateInMemory
            ' then loads the result into this process, where it is read through CompiledAssembly
            ' rather than from a file.
            .CompilerOptions = "/t:library"
            .GenerateInMemory = True

            ' Referencing the running program's own executable lets scripts use its types, IScript
            ' included. The file name is NomeProgramma lower-cased, so "Pocket" becomes
            ' "pocket.exe".
            .ReferencedAssemblies.Add(PercorsoProgramma & LCase(NomeProgramma) & ".exe")

        End With

        Return ParScript
    End Function
    ''' <summary>
    ''' Compila e restituisce una classe derivata da <see cref="IScript"/> a seconda della tipologia di script
    ''' passata per parametro.
    ''' </summary>
    ''' <param name="CorpoScript">Corpo dello script</param>
    ''' <param name="IsCriptato">Valorizzare con TRUE se lo script è codificato</param>
    ''' <param name="Tipo">Tipo di script da generare</param>
    ''' <param name="errore">Eventuali errori di compilazione riscontrati</param>
    ''' <returns>La classe derivata da <see cref="IScript"/> che incapsula le funzionalità dello script compilato</returns>
    Public Function GeneraScript(ByVal CorpoScript As String, ByVal IsCriptato As Boolean, Tipo As CEditorScript.TipoScript, ByRef errore As CErrore) As IScript
        ' Runs before the Try, so a Nothing errore throws to the caller instead of being reported
        ' as E305.
        errore.Reset()

        Dim ScriptOutput As IScript

        Dim CorpoScriptDecript As String

        Try
            'decripto lo script
            If IsCriptato = True Then
                ' Encrypted bodies go through DECRIPTA before compiling; plain bodies are compiled
                ' as given.
                CorpoScriptDecript = DECRIPTA(CorpoScript, "")
            Else
                CorpoScriptDecript = CorpoScript
            End If
            'creo il provider (CodeDom per la compilazione dello script nel linguaggio specifico
            Using Provider As New VBC.VBCodeProvider
                Dim NamespaceCorrente As String = GetType(IScript).Namespace

                Dim Risultato As CodeDom.Compiler.CompilerResults = Provider.CompileAssemblyFromSource(ParametriScript(), CorpoScriptDecript)
                If Risultato.Errors.HasErrors = True Then
                    Dim buildError As New Text.StringBuilder
                    For Each compErr As CodeDom.Compiler.CompilerError In Risultato.Errors
                        buildError.AppendFormat("Line {0}: {1}", compErr.Line, compErr.ErrorText)
                        buildError.AppendLine()
                    Next

                    errore.CodiceErrore = "EAAA"
                    errore.MessaggioErrore = buildError.ToString()

                    Return Nothing
                End If
                ' Reading CompiledAssembly yields the in-memory assembly whose classes are then
                ' instantiated by name.
                Dim NuovaAssembly As Reflection.Assembly = Risultato.CompiledAssembly

                'sulla base del tipo di script devo andare a cercare la corrispondente classe
                'e istanziarla
                Dim guess As IScript = Nothing

                'la classe evolve a seconda del tipo di script mentre le caratteristiche sono comuni
                Select Case Tipo
                    ' CreateInstance takes a full, case-sensitive type name, so the script must
                    ' declare the class, here CScript_Card, outside any namespace. If no such
                    ' class exists, CreateInstance returns Nothing and so does the method, with
                    ' errore still empty. A class that does not implement IScript makes CType
                    ' throw, which ends as E305.
                    Case CEditorScript.TipoScript.NuovaScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.ApriScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PreSalvataggioScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.AcquisizioneContatoreScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PostSalvataggioScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PreCestinoScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PostCestinoScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PreEliminazioneScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PostEliminazioneScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.RipristinoScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PreStampaScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PostStampaScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.AzioneScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.AzioneStampaScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.ChiudiScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.ValoreInModificaScheda
                        ' Events on a single card field value use CScript_FieldCard instead of the
                        ' card-wide class.
                        guess = CType(NuovaAssembly.CreateInstance("CScript_FieldCard"), IScript)
                    Case CEditorScript.TipoScript.ValoreCambiatoScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_FieldCard"), IScript)

                    ' Table row events expect CScript_Row, and a changed row value expects
                    ' CScript_FieldRow.
                    Case CEditorScript.TipoScript.AggiuntaRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.PreSalvataggioRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.AcquisizioneContatoreRiga
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.PostSalvataggioRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.PreCestinoRitaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.PostCestinoRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.RipristinoRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.PreEliminazioneRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.PostEliminazioneRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.AzioneRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Row"), IScript)
                    Case CEditorScript.TipoScript.ValoreCambiatoRigaTabella
                        guess = CType(NuovaAssembly.CreateInstance("CScript_FieldRow"), IScript)

                    ' Program-level events, database opening included, expect CScript_Program.
                    Case CEditorScript.TipoScript.AperturaDataBase
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Program"), IScript)
                    Case CEditorScript.TipoScript.AperturaProgramma
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Program"), IScript)
                    Case CEditorScript.TipoScript.ChiusuraProgramma
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Program"), IScript)
                    Case CEditorScript.TipoScript.AzioneProgramma
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Program"), IScript)

                    ' Card archiving uses the card class, while row archiving expects
                    ' CScript_GGUIDRow.
                    Case CEditorScript.TipoScript.PreArchiviazioneScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PostArchiviazioneScheda
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Card"), IScript)
                    Case CEditorScript.TipoScript.PreArchiviazioneRiga
                        guess = CType(NuovaAssembly.CreateInstance("CScript_GGUIDRow"), IScript)
                    Case CEditorScript.TipoScript.PostArchiviazioneRiga
                        guess = CType(NuovaAssembly.CreateInstance("CScript_GGUIDRow"), IScript)

                    ' Incoming new or updated sync data expect CScript_DataSync, sync start and
                    ' end reuse CScript_Program, and sync deletions expect CScript_DeleteSync. A
                    ' type with no Case here leaves guess as Nothing.
                    Case CEditorScript.TipoScript.RicezioneNuoviDatiSync
                        guess = CType(NuovaAssembly.CreateInstance("CScript_DataSync"), IScript)
                    Case CEditorScript.TipoScript.RicezioneAggiornamentiDatiSync
                        guess = CType(NuovaAssembly.CreateInstance("CScript_DataSync"), IScript)
                    Case CEditorScript.TipoScript.InizioSincronizzazione
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Program"), IScript)
                    Case CEditorScript.TipoScript.FineSincronizzazione
                        guess = CType(NuovaAssembly.CreateInstance("CScript_Program"), IScript)
                    Case CEditorScript.TipoScript.RicezioneEliminazioneDatiSync
                        guess = CType(NuovaAssembly.CreateInstance("CScript_DeleteSync"), IScript)
                End Select

                ScriptOutput = guess
            End Using

        Catch ex As Exception
            ' Any exception in the Try, such as a decryption failure or an invalid cast, is
            ' reported with its message under E305.
            errore.CodiceErrore = "E305"
            errore.MessaggioErrore = ex.Message
            Return Nothing

        End Try

        ' This can be Nothing without an error code when no class matched the type or the name.
        Return ScriptOutput
    End Function

    ''' <summary>
    ''' Loads a workbook into a DevExpress SpreadsheetControl and, for each cell matching
    ''' ChiaveRicerca, collects that cell's row. The row is read from column 0 rightwards up to the
    ''' first empty cell, into a dictionary keyed by column index. With an empty key the list comes
    ''' back empty, and any exception gives Nothing with code EEXCEL.
    ''' </summary>
    Public Function LeggiFileExcel(ByVal PercorsoFile As String, ByRef errore As CErrore, Optional ChiaveRicerca As String = "") As List(Of Dictionary(Of Integer, Object))
        errore.Reset()

        Dim Risultato As New List(Of Dictionary(Of Integer, Object))

        Try

            Dim Excel As New DevExpress.XtraSpreadsheet.SpreadsheetControl

            Excel.LoadDocument(PercorsoFile)

            If ChiaveRicerca <> "" Then
                ' Each matching cell yields its own entry, so a row containing the key in two
                ' cells is returned twice.
                Dim Result As System.Collections.Generic.IEnumerable(Of DevExpress.Spreadsheet.Cell) = Excel.Document.Search(ChiaveRicerca)
                For Each cella In Result

                    Dim RigaEstratta As New Dictionary(Of Integer, Object)

                    Dim IndiceCella As Integer = 0
                    Dim BooleanWrite As Boolean = True
                    Do While BooleanWrite

                        ' Arguments are column then row, read on the active worksheet. A match on
                        ' row 4 reads (0,4), (1,4) and so on; if column 3 is empty, the dictionary
                        ' holds keys 0 to 2.
                        Dim cellavalore As DevExpress.Spreadsheet.CellValue = CType(Excel.ActiveWorksheet, DevExpress.Spreadsheet.ExternalWorksheet).GetCellValue(IndiceCella, cella.RowIndex)

                        If cellavalore.IsEmpty Then
                            BooleanWrite = False

                        Else
                            ' A non-empty value that is not text, number, boolean or date adds no
                            ' key, yet the scan goes on, so that index is missing from the
                            ' dictionary.
                            If cellavalore.IsText Then
                                RigaEstratta.Add(IndiceCella, cellavalore.TextValue)
                            End If

                            If cellavalore.IsNumeric Then
                                RigaEstratta.Add(IndiceCella, cellavalore.NumericValue)
                            End If

                            If cellavalore.IsBoolean Then
                                RigaEstratta.Add(IndiceCella, cellavalore.BooleanValue)
                            End If

                            If cellavalore.IsDateTime Then
                                RigaEstratta.Add(IndiceCella, cellavalore.DateTimeValue)
                            End If


                        End If

                        IndiceCella = IndiceCella + 1

                    Loop

                    Risultato.Add(RigaEstratta)

                Next
            End If

            ' The control is released only on the successful path, once every row has been copied
            ' into Risultato.
            Excel.Dispose()
            Excel = Nothing

            Return Risultato

        Catch ex As Exception
            errore.CodiceErrore = "EEXCEL"
            errore.MessaggioErrore = ex.Message
            ' A failure part way through discards the rows collected so far rather than returning
            ' a partial list.
            Return Nothing

        End Try

    End Function

End Class
