Imports MoonSharp.Interpreter
Imports Newtonsoft.Json.Linq

''' <summary>
''' The attribute lets RegisterAssembly expose CLUA to scripts as well, although the shown code
''' binds only the nested wrapper objects as globals.
''' </summary>
<MoonSharp.Interpreter.MoonSharpUserData>
Friend Class CLUA
    ''' <summary>
    ''' These shared handlers are created once in New. InizializzaScript wraps these same instances
    ''' into every script, so state set on them, such as Output.Testo or DataBase.Sistema, is
    ''' visible to all scripts built afterwards.
    ''' </summary>
    Public GestoreOutput As Output = Nothing
    Public GestoreProgramma As Program = Nothing
    Public GestoreDataBase As DataBase = Nothing
    Public GestoreUtility As Utility = Nothing
    Public GestoreErrore As Errorn = Nothing
    ''' <summary>
    ''' This is the console memo used when FM is Nothing. It is assigned by the Output.Testo setter
    ''' on the global LUA instance, and the Visualizza methods read MMain.LUA.TestoConsole rather
    ''' than the field of the instance they are called on.
    ''' </summary>
    Private TestoConsole As DevExpress.XtraEditors.MemoEdit = Nothing

    ''' <summary>
    ''' Sends the message to FM when FM exists. Otherwise it appends the message as a new line to
    ''' the console memo. When there is neither FM nor a memo, the message is dropped.
    ''' </summary>
    Public Sub VisualizzaErrore(Messaggio As String)
        If IsNothing(FM) = False Then
            FM.VisualizzaErrore(Messaggio)
        Else
            If IsNothing(MMain.LUA.TestoConsole) = False Then
                MMain.LUA.TestoConsole.Text = MMain.LUA.TestoConsole.Text & Messaggio.ToString & vbCrLf
                ' Putting the caret at the end of the text before ScrollToCaret is what brings the
                ' newly added last line into view.
                MMain.LUA.TestoConsole.SelectionStart = MMain.LUA.TestoConsole.Text.Length
                MMain.LUA.TestoConsole.ScrollToCaret()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same routing as VisualizzaErrore, but goes through FM.VisualizzaWarning. On the
    ''' console fallback, a warning looks the same as an error or a confirmation.
    ''' </summary>
    Public Sub VisualizzaWarning(Messaggio As String)
        If IsNothing(FM) = False Then
            FM.VisualizzaWarning(Messaggio)
        Else
            If IsNothing(MMain.LUA.TestoConsole) = False Then
                MMain.LUA.TestoConsole.Text = MMain.LUA.TestoConsole.Text & Messaggio.ToString & vbCrLf
                MMain.LUA.TestoConsole.SelectionStart = MMain.LUA.TestoConsole.Text.Length
                MMain.LUA.TestoConsole.ScrollToCaret()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same routing as VisualizzaErrore, but goes through FM.VisualizzaConferma when FM
    ''' exists.
    ''' </summary>
    Public Sub VisualizzaConferma(Messaggio As String)
        If IsNothing(FM) = False Then
            FM.VisualizzaConferma(Messaggio)
        Else
            If IsNothing(MMain.LUA.TestoConsole) = False Then
                MMain.LUA.TestoConsole.Text = MMain.LUA.TestoConsole.Text & Messaggio.ToString & vbCrLf
                MMain.LUA.TestoConsole.SelectionStart = MMain.LUA.TestoConsole.Text.Length
                MMain.LUA.TestoConsole.ScrollToCaret()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites two comparison spellings into Lua syntax by plain text replacement. For example,
    ''' "if a != b" becomes "if a ~= b" and "x = = 1" becomes "x == 1". No parsing is done, so the
    ''' replacement also applies inside string literals.
    ''' </summary>
    Public Function PreparaScript(CorpoScript As String) As String
        Return Replace(Replace(CorpoScript, "!=", "~="), "= =", "==")
    End Function

    ''' <summary>
    ''' Builds a ready-to-run CScriptLUA in three steps: InizializzaScript creates the interpreter
    ''' with the shared globals, the stored body is unpacked, and the Select adds the objects that
    ''' the given event type binds. Any exception along the way is reported through errore as E405
    ''' and the function returns Nothing. This includes failures inside InizializzaScript and a body
    ''' without a BODY key.
    ''' </summary>
    Public Function GeneraScript(GGUIDScript As String, CorpoScript As String, Tipo As CEditorScript.TipoScript, ByRef errore As CPocketSell.CErrore) As CScriptLUA
        Dim NewScript As CScriptLUA

        errore.Reset()
        Try
            NewScript = InizializzaScript(GGUIDScript)

            NewScript.TipoScript = Tipo

            Dim jsonS As String

            ' The stored text is passed through MMain.NT.DECRIPTA and the result is parsed as a
            ' JSON object of string values. Only its BODY entry is kept as the script body. A
            ' missing BODY key throws KeyNotFoundException and malformed JSON throws from
            ' Newtonsoft; both end in the Catch below.
            jsonS = Newtonsoft.Json.JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, String))(MMain.NT.DECRIPTA(CorpoScript, ""))("BODY")
            NewScript.CorpoScript = jsonS

            ' Each case creates fresh wrappers whose inner references are empty and binds them as
            ' globals. The code that fires the event must assign DataView.Dettaglio, DataRow.Riga,
            ' TableView.Tabella, DataField.Campo or DataSync.ListaDati before Esegui, as
            ' Document.show does for dataview. Oggetti receives the same wrappers.
            ' PulsanteProgramma and any type without a case get only the globals from
            ' InizializzaScript.
            Select Case Tipo

                Case CEditorScript.TipoScript.NuovaScheda

                    ' A new-record script also gets a dataview, and it replaces the shared program
                    ' global with its own Program instance. The wrapper of the shared
                    ' GestoreProgramma stays in Oggetti from InizializzaScript, so Oggetti ends up
                    ' holding two program wrappers.
                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    Dim program As Object = UserData.Create(New Program())
                    NewScript.Script.Globals("program") = program
                    NewScript.Oggetti.Add(VistaDati)
                    NewScript.Oggetti.Add(program)

                ' The form-level events from ApriScheda through ChiudiScheda expose only a
                ' dataview global, bound to an empty DataView.
                Case CEditorScript.TipoScript.ApriScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PreSalvataggioScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.AcquisizioneContatoreScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PostSalvataggioScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PreCestinoScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PostCestinoScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PreEliminazioneScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PostEliminazioneScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.RipristinoScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PreStampaScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PostStampaScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.AzioneScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PulsanteScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.AzioneStampaScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.ChiudiScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                ' The value-editing events on a form add a datafield next to the dataview. A
                ' script can then read the edited field through datafield and the rest of the
                ' record through dataview. In Oggetti, the dataview wrapper comes first and the
                ' datafield wrapper second.
                Case CEditorScript.TipoScript.ValoreInModificaScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    Dim CampoDati As Object = UserData.Create(New DataField())
                    NewScript.Script.Globals("datafield") = CampoDati
                    NewScript.Oggetti.Add(VistaDati)
                    NewScript.Oggetti.Add(CampoDati)

                Case CEditorScript.TipoScript.ValoreCambiatoScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    Dim CampoDati As Object = UserData.Create(New DataField())
                    NewScript.Script.Globals("datafield") = CampoDati
                    NewScript.Oggetti.Add(VistaDati)
                    NewScript.Oggetti.Add(CampoDati)

                ' The row-level table events expose the row as datarow and its grid as tableview.
                ' In Oggetti the DataRow wrapper is added before the TableView wrapper, after the
                ' five shared handlers.
                Case CEditorScript.TipoScript.AggiuntaRigaTabella

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)

                Case CEditorScript.TipoScript.PreSalvataggioRigaTabella

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)

                Case CEditorScript.TipoScript.PreStampaRiga

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)
                Case CEditorScript.TipoScript.PostStampaRiga

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)

                Case CEditorScript.TipoScript.AcquisizioneContatoreRiga

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)

                Case CEditorScript.TipoScript.PostSalvataggioRigaTabella

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)

                Case CEditorScript.TipoScript.PreCestinoRitaTabella

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)

                Case CEditorScript.TipoScript.PostCestinoRigaTabella

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)

                Case CEditorScript.TipoScript.RipristinoRigaTabella

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)
                Case CEditorScript.TipoScript.PreEliminazioneRigaTabella
                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)
                Case CEditorScript.TipoScript.PostEliminazioneRigaTabella
                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)
                Case CEditorScript.TipoScript.AzioneRigaTabella
                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)
                ' ValoreCambiatoRigaTabella is the only row event that also binds a datafield.
                ' That wrapper is added to Oggetti third, after datarow and tableview.
                Case CEditorScript.TipoScript.ValoreCambiatoRigaTabella

                    Dim Riga As Object = UserData.Create(New DataRow())
                    NewScript.Script.Globals("datarow") = Riga
                    Dim Tab As Object = UserData.Create(New TableView())
                    NewScript.Script.Globals("tableview") = Tab

                    Dim Campo As Object = UserData.Create(New DataField())
                    NewScript.Script.Globals("datafield") = Campo
                    NewScript.Oggetti.Add(Riga)
                    NewScript.Oggetti.Add(Tab)
                    NewScript.Oggetti.Add(Campo)

                ' The archival events on a form follow the same single-dataview pattern as the
                ' other form events.
                Case CEditorScript.TipoScript.PreArchiviazioneScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                Case CEditorScript.TipoScript.PostArchiviazioneScheda

                    Dim VistaDati As Object = UserData.Create(New DataView())
                    NewScript.Script.Globals("dataview") = VistaDati
                    NewScript.Oggetti.Add(VistaDati)

                ' The row archival events get plain values instead of wrappers: gguidrow and
                ' tablename as empty strings and arc as 0. Nothing is added to Oggetti, so these
                ' values can only be changed through Script.Globals.
                Case CEditorScript.TipoScript.PreArchiviazioneRiga

                    NewScript.Script.Globals("gguidrow") = ""
                    NewScript.Script.Globals("tablename") = ""
                    NewScript.Script.Globals("arc") = 0

                Case CEditorScript.TipoScript.PostArchiviazioneRiga

                    NewScript.Script.Globals("gguidrow") = ""
                    NewScript.Script.Globals("tablename") = ""
                    NewScript.Script.Globals("arc") = 0

                ' Both sync receive events get one empty DataSync, whose ListaDati stays Nothing
                ' until the caller sets it.
                Case CEditorScript.TipoScript.RicezioneNuoviDatiSync

                    Dim Dati As Object = UserData.Create(New DataSync())
                    NewScript.Script.Globals("datasync") = Dati
                    NewScript.Oggetti.Add(Dati)

                Case CEditorScript.TipoScript.RicezioneAggiornamentiDatiSync

                    Dim Dati As Object = UserData.Create(New DataSync())
                    NewScript.Script.Globals("datasync") = Dati
                    NewScript.Oggetti.Add(Dati)

                ' A sync deletion sets only gguid and tablename, both as empty strings, with no
                ' wrapper objects.
                Case CEditorScript.TipoScript.RicezioneEliminazioneDatiSync

                    NewScript.Script.Globals("gguid") = ""
                    NewScript.Script.Globals("tablename") = ""

                ' Program button scripts add nothing beyond the shared globals from
                ' InizializzaScript.
                Case CEditorScript.TipoScript.PulsanteProgramma

            End Select

            Return NewScript

        Catch ex As Exception
            ' E405 covers every failure in this function, whether it comes from unpacking, JSON
            ' parsing or binding. The exception's own message is kept in MessaggioErrore.
            errore.CodiceErrore = "E405"
            errore.MessaggioErrore = ex.Message

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a fresh MoonSharp interpreter and binds gguidscript plus the five shared handlers.
    ''' Each script gets its own interpreter and globals table, but the output, utility, database,
    ''' program and errorn objects behind them are the same CLR instances for all scripts.
    ''' UserData.Create relies on the types having been registered, which the constructor does
    ''' through RegisterAssembly.
    ''' </summary>
    Public Function InizializzaScript(GGUIDScript As String) As CScriptLUA
        Dim NewScript As New CScriptLUA
        Dim SCR As New MoonSharp.Interpreter.Script
        NewScript.Script = SCR

        ' gguidscript lets the script read the identifier it was built from.
        SCR.Globals("gguidscript") = GGUIDScript

        Dim VistaOutput As Object = UserData.Create(GestoreOutput)
        SCR.Globals("output") = VistaOutput
        NewScript.Oggetti.Add(VistaOutput)

        Dim VistaUtility As Object = UserData.Create(GestoreUtility)
        SCR.Globals("utility") = VistaUtility
        NewScript.Oggetti.Add(VistaUtility)

        Dim VistaDataBase As Object = UserData.Create(GestoreDataBase)
        SCR.Globals("database") = VistaDataBase
        NewScript.Oggetti.Add(VistaDataBase)

        Dim VistaProgram As Object = UserData.Create(GestoreProgramma)
        SCR.Globals("program") = VistaProgram
        NewScript.Oggetti.Add(VistaProgram)

        ' errorn is the global that Esegui reads back after running, so this name must stay in
        ' step with the lookup there.
        Dim VistaErrore As Object = UserData.Create(GestoreErrore)
        SCR.Globals("errorn") = VistaErrore
        NewScript.Oggetti.Add(VistaErrore)

        Return NewScript
    End Function

    ''' <summary>
    ''' RegisterAssembly registers the types in this assembly that carry MoonSharpUserData. That has
    ''' to happen before the first UserData.Create in InizializzaScript, so a CLUA must be
    ''' constructed before any script is built.
    ''' </summary>
    Public Sub New()
        MoonSharp.Interpreter.UserData.RegisterAssembly()
        GestoreOutput = New Output
        GestoreProgramma = New Program
        GestoreDataBase = New DataBase
        GestoreUtility = New Utility
        GestoreErrore = New Errorn

    End Sub

    ''' <summary>
    ''' Runs the script body and turns both thrown exceptions and a script-set error code into
    ''' False, with the details written into errore. BYPassaAcquisto defaults to True, so the
    ''' version check below can stop a run only when a caller passes False. A script with an empty
    ''' body counts as success without running anything.
    ''' </summary>
    Public Function Esegui(ScriptLUA As CScriptLUA, ByRef errore As CPocketSell.CErrore, Optional BYPassaAcquisto As Boolean = True) As Boolean
        Dim GestoreErr As Errorn
        Try

            ' Outside DebugMode, the run is refused through FM.UpgradeVersione only when
            ' NT.SuperU, NT.VersionePro and NT.VersioneStandard are all False and BYPassaAcquisto
            ' is False. In that case errore is left untouched.
            If (DebugMode = False) Then
                If NT.SuperU = False Then
                    If NT.VersionePro = False And NT.VersioneStandard = False Then
                        If BYPassaAcquisto = False Then
                            'visualizzo messaggio
                            FM.UpgradeVersione()
                            Return False
                        End If
                    End If
                End If
            End If


            ' The shared error state is set to E000 before each run, so a code left by an earlier
            ' script does not fail this one. Errorn reads and writes the global Errore, so this
            ' also overwrites Errore.CodiceErrore and Errore.MessaggioErrore.
            GestoreErrore.errorcode = "E000"
            GestoreErrore.errormessage = ""

            If ScriptLUA.CorpoScript <> "" Then
                ' DoString parses and runs the whole body in the script's global scope, and its
                ' return value is ignored.
                ScriptLUA.Script.DoString(ScriptLUA.CorpoScript)

                ' The errorn global is read back instead of GestoreErrore. If the script has
                ' replaced that global, the cast fails. If the script has cleared it, the property
                ' access fails. Either way the generic handler reports eLUA5.
                GestoreErr = CType(ScriptLUA.Script.Globals("errorn"), Errorn)
                ' For example, a script that sets errorn.errorcode to "X1" and errorn.errormessage
                ' to "bad" makes Esegui return False, with errore holding X1 and bad. A code of
                ' E000 or an empty string counts as success.
                If (GestoreErr.errorcode <> "E000") And (GestoreErr.errorcode <> "") Then
                    errore.CodiceErrore = GestoreErr.errorcode
                    errore.MessaggioErrore = GestoreErr.errormessage
                    Return False
                End If
            End If
        Catch ex As MoonSharp.Interpreter.DynamicExpressionException
            ' The Catch order matters: the MoonSharp exception types are tested before Exception.
            ' Each one maps to its own code, eLUA1 to eLUA4, with DecoratedMessage, which carries
            ' the script position. eLUA5 is the catch-all and uses the plain .NET message.
            errore.CodiceErrore = "eLUA1"
            errore.MessaggioErrore = ex.DecoratedMessage
            Return False
        Catch ex As MoonSharp.Interpreter.InternalErrorException
            errore.CodiceErrore = "eLUA2"
            errore.MessaggioErrore = ex.DecoratedMessage
            Return False
        Catch ex As MoonSharp.Interpreter.ScriptRuntimeException
            errore.CodiceErrore = "eLUA3"
            errore.MessaggioErrore = ex.DecoratedMessage
            Return False
        Catch ex As MoonSharp.Interpreter.SyntaxErrorException
            errore.CodiceErrore = "eLUA4"
            errore.MessaggioErrore = ex.DecoratedMessage
            Return False
        Catch ex As Exception
            errore.CodiceErrore = "eLUA5"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        ' This line is reached only when no branch returned early: either the body was empty, or
        ' it ran and left E000 or an empty code.
        Return True

    End Function

    ''' <summary>
    ''' Holds one built script: the interpreter, its unpacked body, its event type, and Oggetti, the
    ''' wrappers bound as globals in the order InizializzaScript and GeneraScript added them.
    ''' GeneraScript does not set GGUID, Abilitati, NomeTabella or NomeScript; filling them is left
    ''' to the caller.
    ''' </summary>
    Friend Class CScriptLUA
        Public GGUID As String = ""
        Public Script As MoonSharp.Interpreter.Script = Nothing
        Public Oggetti As New List(Of Object)
        Public CorpoScript As String = ""
        Public Abilitati As Double = 0
        Public NomeTabella As String = ""
        Public NomeScript As String = ""

        Public TipoScript As CEditorScript.TipoScript = CEditorScript.TipoScript.Nessuno

    End Class

    ''' <summary>
    ''' Gives a script access to one grid row's values through RigaDati and to the style of the cell
    ''' being painted through RigaStile. The caller must assign both before the script uses them.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class ViewRow

        Public RigaStile As DevExpress.XtraGrid.Views.Grid.RowCellStyleEventArgs = Nothing
        Public RigaDati As System.Data.DataRow = Nothing

        ''' <summary>
        ''' A DateTime column comes back as seconds from the epoch; for example, a value exactly one
        ''' day after the epoch returns 86400. DBNull in such a column returns Nothing, which the
        ''' script sees as nil. Other column types return the raw cell value, including DBNull. An
        ''' unknown fieldname fails on the column lookup.
        ''' </summary>
        Public Function getcellvalue(fieldname As String) As Object
            If RigaDati.Table.Columns.Item(fieldname).DataType = System.Type.GetType("System.DateTime") Then
                If IsDBNull(RigaDati(fieldname)) = False Then
                    Dim DValue As Date = CDate(RigaDati(fieldname))
                    DValue.IsDaylightSavingTime()
                    Return DateDiff(DateInterval.Second, #1/1/1970#, DValue)
                Else
                    Return Nothing
                End If
            Else
                Return RigaDati(fieldname)
            End If
        End Function

        ''' <summary>
        ''' Returns the name of the column whose cell RigaStile describes, so a script can decide
        ''' which cell it is styling.
        ''' </summary>
        Public ReadOnly Property fieldnamecell As String
            Get
                Return RigaStile.Column.FieldName
            End Get
        End Property

        ''' <summary>
        ''' Exposes the background colour as an integer. The getter passes the current Color through
        ''' NT.COLORE, and the setter passes the script's integer through NT.COLORE before assigning
        ''' it, so scripts never handle Color values directly.
        ''' </summary>
        Public Property backgroundcell As Integer
            Get
                Return NT.COLORE(RigaStile.Appearance.BackColor)
            End Get
            Set(value As Integer)
                RigaStile.Appearance.BackColor = NT.COLORE(value)
            End Set
        End Property

        ''' <summary>
        ''' Uses the same integer round trip as backgroundcell, applied to the text colour of the
        ''' cell.
        ''' </summary>
        Public Property foregroundcell As Integer
            Get
                Return NT.COLORE(RigaStile.Appearance.ForeColor)
            End Get
            Set(value As Integer)
                RigaStile.Appearance.ForeColor = NT.COLORE(value)
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Lets a script build a read-only report grid. Each add*column call adds a typed column to
    ''' Tabella and a matching GridColumn with the same field name to VistaGriglia. VistaGriglia
    ''' must be assigned before any column is added. Tabella starts empty in New and is replaced
    ''' only by clearcolumns.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class ReportTable
        Public VistaGriglia As DevExpress.XtraGrid.Views.Grid.GridView = Nothing
        Public Tabella As System.Data.DataTable = Nothing

        Public Sub New()
            Tabella = New System.Data.DataTable
        End Sub

        ''' <summary>
        ''' Adds a DateTime column displayed with the "g" format string, which shows the short date
        ''' plus the short time. If the fieldname is already in Tabella, the call does nothing, so
        ''' repeating it never duplicates or changes a column. VisibleIndex is set to the current
        ''' column count, so the fourth column added gets index 3 and goes after the others.
        ''' Rebinding DataSource makes the grid pick up the new column.
        ''' </summary>
        Public Sub adddatehourcolumn(fieldname As String, caption As String, width As Integer, visible As Boolean)
            If Tabella.Columns.Contains(fieldname) = False Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = fieldname
                NewColumn.DataType = System.Type.GetType("System.DateTime")
                Tabella.Columns.Add(NewColumn)

                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn
                Col.FieldName = fieldname
                Col.Caption = caption
                Col.VisibleIndex = VistaGriglia.Columns.Count
                Col.Width = width
                Col.Visible = visible
                Col.OptionsColumn.AllowEdit = False
                Col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                Col.DisplayFormat.FormatString = "g"
                VistaGriglia.Columns.Add(Col)
                VistaGriglia.GridControl.DataSource = Tabella
            End If
        End Sub

        ''' <summary>
        ''' Works like adddatehourcolumn, but the "t" format string shows only the short time. The
        ''' stored type is still a full DateTime.
        ''' </summary>
        Public Sub addhourcolumn(fieldname As String, caption As String, width As Integer, visible As Boolean)
            If Tabella.Columns.Contains(fieldname) = False Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = fieldname
                NewColumn.DataType = System.Type.GetType("System.DateTime")
                Tabella.Columns.Add(NewColumn)

                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn
                Col.FieldName = fieldname
                Col.Caption = caption
                Col.VisibleIndex = VistaGriglia.Columns.Count
                Col.Width = width
                Col.Visible = visible
                Col.OptionsColumn.AllowEdit = False
                Col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                Col.DisplayFormat.FormatString = "t"
                VistaGriglia.Columns.Add(Col)
                VistaGriglia.GridControl.DataSource = Tabella
            End If
        End Sub

        ''' <summary>
        ''' Works like adddatehourcolumn, but the "d" format string shows only the short date.
        ''' </summary>
        Public Sub adddatecolumn(fieldname As String, caption As String, width As Integer, visible As Boolean)
            If Tabella.Columns.Contains(fieldname) = False Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = fieldname
                NewColumn.DataType = System.Type.GetType("System.DateTime")
                Tabella.Columns.Add(NewColumn)

                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn
                Col.FieldName = fieldname
                Col.Caption = caption
                Col.VisibleIndex = VistaGriglia.Columns.Count
                Col.Width = width
                Col.Visible = visible
                Col.OptionsColumn.AllowEdit = False
                Col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                Col.DisplayFormat.FormatString = "d"
                VistaGriglia.Columns.Add(Col)
                VistaGriglia.GridControl.DataSource = Tabella
            End If
        End Sub

        ''' <summary>
        ''' Adds an Int32 column edited through a check box that stores 1 when ticked and 0 when
        ''' cleared. Unlike the other column kinds, it leaves AllowEdit at its default instead of
        ''' switching it off.
        ''' </summary>
        Public Sub addcheckcolumn(fieldname As String, caption As String, width As Integer, visible As Boolean)
            If Tabella.Columns.Contains(fieldname) = False Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = fieldname
                NewColumn.DataType = System.Type.GetType("System.Int32")
                Tabella.Columns.Add(NewColumn)

                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn
                Col.FieldName = fieldname
                Col.Caption = caption
                Col.VisibleIndex = VistaGriglia.Columns.Count
                Col.Width = width
                Col.Visible = visible
                Dim Riga = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
                Riga.ValueChecked = 1
                Riga.ValueUnchecked = 0
                Col.ColumnEdit = Riga
                VistaGriglia.Columns.Add(Col)
                VistaGriglia.GridControl.DataSource = Tabella
            End If
        End Sub

        ''' <summary>
        ''' Adds a Double column shown through a numeric mask made of "c" plus precision. For
        ''' example, precision 2 gives "c2", a currency format with two decimals in the current
        ''' culture. When sum is True, the footer is switched on and a Sum summary is attached to
        ''' the column.
        ''' </summary>
        Public Sub addcurrencycolumn(fieldname As String, caption As String, width As Integer, visible As Boolean, precision As Integer, sum As Boolean)
            If Tabella.Columns.Contains(fieldname) = False Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = fieldname
                NewColumn.DataType = System.Type.GetType("System.Double")
                Tabella.Columns.Add(NewColumn)

                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn
                Col.FieldName = fieldname
                Col.Caption = caption
                Col.VisibleIndex = VistaGriglia.Columns.Count
                Col.Width = width
                Col.Visible = visible
                Col.OptionsColumn.AllowEdit = False
                Col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                Dim editor As New DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit
                editor.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
                editor.Mask.EditMask = "c" + precision.ToString
                editor.Precision = precision
                editor.Mask.UseMaskAsDisplayFormat = True
                Col.ColumnEdit = editor

                If sum = True Then
                    VistaGriglia.OptionsView.ShowFooter = True
                    Col.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum
                    Col.SummaryItem.FieldName = fieldname
                    Dim displayFormat As String
                    ' The summary keeps the control's default display format from its fifth
                    ' character on. Mid is one-based, so Mid(s, 5) drops exactly the first four
                    ' characters.
                    displayFormat = Mid(Col.SummaryItem.DisplayFormat, 5)
                    Col.SummaryItem.DisplayFormat = displayFormat
                End If
                VistaGriglia.Columns.Add(Col)
                VistaGriglia.GridControl.DataSource = Tabella

            End If
        End Sub

        ''' <summary>
        ''' Works like addcurrencycolumn, but with an "n" mask. For example, precision 3 gives "n3",
        ''' a plain number with group separators and three decimals.
        ''' </summary>
        Public Sub addnumbercolumn(fieldname As String, caption As String, width As Integer, visible As Boolean, precision As Integer, sum As Boolean)
            If Tabella.Columns.Contains(fieldname) = False Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = fieldname
                NewColumn.DataType = System.Type.GetType("System.Double")
                Tabella.Columns.Add(NewColumn)

                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn
                Col.FieldName = fieldname
                Col.Caption = caption
                Col.VisibleIndex = VistaGriglia.Columns.Count
                Col.Width = width
                Col.Visible = visible
                Col.OptionsColumn.AllowEdit = False
                Col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                Dim editor As New DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit
                editor.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
                editor.Mask.EditMask = "n" + precision.ToString
                editor.Precision = precision
                editor.Mask.UseMaskAsDisplayFormat = True
                Col.ColumnEdit = editor

                If sum = True Then
                    VistaGriglia.OptionsView.ShowFooter = True
                    Col.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum
                    Col.SummaryItem.FieldName = fieldname
                    Dim displayFormat As String
                    displayFormat = Mid(Col.SummaryItem.DisplayFormat, 5)
                    Col.SummaryItem.DisplayFormat = displayFormat
                End If
                VistaGriglia.Columns.Add(Col)
                VistaGriglia.GridControl.DataSource = Tabella

            End If
        End Sub

        ''' <summary>
        ''' Adds a String column with no editor and no display format.
        ''' </summary>
        Public Sub addtextcolumn(fieldname As String, caption As String, width As Integer, visible As Boolean)
            If Tabella.Columns.Contains(fieldname) = False Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = fieldname
                NewColumn.DataType = System.Type.GetType("System.String")
                Tabella.Columns.Add(NewColumn)

                Dim Col As New DevExpress.XtraGrid.Columns.GridColumn
                Col.FieldName = fieldname
                Col.Caption = caption
                Col.VisibleIndex = VistaGriglia.Columns.Count
                Col.Width = width
                Col.Visible = visible
                Col.OptionsColumn.AllowEdit = False
                VistaGriglia.Columns.Add(Col)
                VistaGriglia.GridControl.DataSource = Tabella
            End If
        End Sub

        ''' <summary>
        ''' Removes all rows but keeps the columns. Rows.Clear drops the rows outright rather than
        ''' marking them Deleted.
        ''' </summary>
        Public Sub clearrows()
            Tabella.Rows.Clear()
            VistaGriglia.GridControl.DataSource = Tabella
        End Sub

        ''' <summary>
        ''' Starts over with a new empty DataTable, discarding both the columns and the rows, so
        ''' that add*column calls can rebuild the layout. DataRow wrappers taken before this call
        ''' still point into the old table.
        ''' </summary>
        Public Sub clearcolumns()
            VistaGriglia.Columns.Clear()
            Tabella = New System.Data.DataTable
            VistaGriglia.GridControl.DataSource = Tabella
        End Sub

        ''' <summary>
        ''' Creates a row through DB.AggiungiRigaVuota and fills the bookkeeping columns that
        ''' Tabella has: gguid from DB.GGUIDCORTO, utc with the user name, tidc from NT.NTID, NN set
        ''' to True and CC set to 0. Columns that Tabella lacks are skipped, so a report made only
        ''' of text columns gets none of these values.
        ''' </summary>
        Public Function adddatarow() As DataRow
            Dim riga As New DataRow
            riga.Riga = DB.AggiungiRigaVuota(NT.Sistema, Tabella, Errore)
            If Tabella.Columns.Contains("gguid") = True Then riga.Riga.Item("gguid") = DB.GGUIDCORTO()
            If Tabella.Columns.Contains("utc") = True Then riga.Riga.Item("utc") = NT.Sistema.NomeUtente
            If Tabella.Columns.Contains("tidc") = True Then riga.Riga.Item("tidc") = NT.NTID()
            If Tabella.Columns.Contains("NN") = True Then riga.Riga.Item("NN") = True
            If Tabella.Columns.Contains("CC") = True Then riga.Riga.Item("CC") = 0
            Return riga
        End Function

        ''' <summary>
        ''' Counts the rows whose RowState is not Deleted. For example, five rows of which one is
        ''' marked Deleted return 4. The count is a Single, which reaches the script as an ordinary
        ''' Lua number.
        ''' </summary>
        Public Function countrows() As Single
            If IsNothing(Tabella) Then
                Return 0
            Else
                Dim count As Single = 0
                For Each ritem As System.Data.DataRow In Tabella.Rows
                    If ritem.RowState <> DataRowState.Deleted Then
                        count += 1
                    End If
                Next
                Return count
            End If
        End Function

        ''' <summary>
        ''' CloseEditor and PostEditor run first, so a value still being typed in a grid cell is
        ''' written into Tabella before the rows are read. Each returned DataRow wraps the live row,
        ''' so calling setvalue on it changes the report table directly.
        ''' </summary>
        Public Function getrows() As List(Of DataRow)
            VistaGriglia.CloseEditor()
            VistaGriglia.PostEditor()
            Dim lista As New List(Of DataRow)
            If IsNothing(Tabella) = False Then
                For Each ritem As System.Data.DataRow In Tabella.Rows
                    If ritem.RowState <> DataRowState.Deleted Then
                        Dim dr As New DataRow
                        dr.tablename = Tabella.TableName
                        dr.Riga = ritem
                        lista.Add(dr)
                    End If
                Next
            End If
            Return lista
        End Function

    End Class

    ''' <summary>
    ''' Builds a filter panel in a vertical grid and tracks its editor rows in Righe by key, so
    ''' scripts can later set and read values through that key. Each Righe entry is an Object array
    ''' of key, EditorRow and a kind: 0 for plain editors, 1 for sub-table pickers, which carry
    ''' their CBoxSTReport as a fourth element, and 2 for dates. Controllo must be set first,
    ''' because every add method does nothing while it is Nothing.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class FilterTable

        Public Controllo As DevExpress.XtraVerticalGrid.VGridControl = Nothing
        Private Righe As New List(Of Object())

        ''' <summary>
        ''' Applies value to every Righe entry whose key matches, between BeginDataUpdate and
        ''' EndDataUpdate so that the grid redraws only once. A key that matches nothing changes
        ''' nothing.
        ''' </summary>
        Public Sub setvalue(key As String, value As Object)
            Controllo.BeginDataUpdate()
            For Each item As Object() In Righe
                If item(0) = key Then
                    Dim vrow As DevExpress.XtraVerticalGrid.Rows.EditorRow = CType(item(1), DevExpress.XtraVerticalGrid.Rows.EditorRow)
                    If item(2) = 1 Then
                        ' For a sub-table picker, value is searched for in the picker's data
                        ' table, and a row in which any column equals value becomes the selection.
                        ' The displayed text of that row comes from DB.CreaAbbinamenti.
                        ' CBox.Valore becomes CBox.Espressione followed by the row's gguid and a
                        ' closing quote.
                        Dim CBox As CBoxSTReport = CType(item(3), CBoxSTReport)

                        Dim Tabella As System.Data.DataTable = CType(CBox.Griglia.DataSource, System.Data.DataTable)
                        For Each Riga As System.Data.DataRow In Tabella.Rows
                            If Riga.RowState <> DataRowState.Deleted Then
                                For Each Colonna As DataColumn In Tabella.Columns
                                    If Riga(Colonna.ColumnName) = value Then
                                        CBox.RigaSelezionata = Riga
                                        vrow.Properties.Value = DB.CreaAbbinamenti(NT.Sistema, Riga, CBox.Abbinamento)
                                        CBox.Valore = CBox.Espressione & Riga("gguid") & "'"
                                        ' The jump lands just before the row loop's Next, so it
                                        ' only ends the column scan for this row. Later rows are
                                        ' still checked, and when several rows match, the last one
                                        ' stays selected.
                                        GoTo salto1
                                    End If
                                Next
                            End If
salto1:
                        Next
                    ElseIf item(2) = 2 Then
                        ' A date row takes seconds from the epoch; for example, 86400 is shown as
                        ' midnight on the day after the epoch.
                        Dim CDataRecuperata As Double = CDbl(value)
                        Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                        Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
                        vrow.Properties.Value = ConvertedData
                    Else
                        vrow.Properties.Value = value
                    End If
                End If
            Next
            Controllo.EndDataUpdate()
        End Sub

        ''' <summary>
        ''' Pending editor input is committed first; then the first entry with the key decides the
        ''' result. A sub-table picker returns a DataRow wrapper around its selected row, a date row
        ''' returns seconds from the epoch, and any other row returns the raw editor value. A picker
        ''' with no selection is skipped, so a later entry with the same key may answer instead.
        ''' Nothing is returned when no entry answers.
        ''' </summary>
        Public Function getvalue(key As String) As Object
            Controllo.CloseEditor()
            Controllo.PostEditor()
            For Each item As Object() In Righe
                If item(0) = key Then
                    Dim vrow As DevExpress.XtraVerticalGrid.Rows.EditorRow = CType(item(1), DevExpress.XtraVerticalGrid.Rows.EditorRow)
                    If item(2) = 1 Then
                        Dim CBox As CBoxSTReport = CType(item(3), CBoxSTReport)
                        If IsNothing(CBox.RigaSelezionata) Then Continue For
                        Return New DataRow With {.Riga = CBox.RigaSelezionata}
                    ElseIf item(2) = 2 Then
                        Dim dt As Date = vrow.Properties.Value
                        dt.IsDaylightSavingTime()
                        Return DateDiff(DateInterval.Second, #1/1/1970#, dt)
                    Else
                        Return vrow.Properties.Value
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Empties Righe and the grid's rows together, so keys never point at removed rows. Without
        ''' a Controllo, Righe is left as it is.
        ''' </summary>
        Public Sub clear()
            If IsNothing(Controllo) = False Then
                Righe.Clear()
                Controllo.Rows.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Adds a combo box row whose first item is an empty string, so the choice can be cleared,
        ''' followed by values in the given order. The row starts empty. It is registered with kind
        ''' 0, so setvalue and getvalue pass its value through unchanged.
        ''' </summary>
        Public Sub addlistrow(key As String, caption As String, values As List(Of String))
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                VRow.Properties.Caption = caption
                VRow.Height = 25
                Dim Riga As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                Riga.TextEditStyle = CType(2, DevExpress.XtraEditors.Controls.TextEditStyles)
                Riga.Items.Add("")
                For Each item As String In values
                    Riga.Items.Add(item)
                Next
                VRow.Properties.Value = ""
                VRow.Properties.RowEdit = Riga
                ' For plain rows, Tag holds only the key. Sub-table rows also store their
                ' CBoxSTReport as a second element, which BottoneRigaSottoTabella reads.
                VRow.Tag = New Object() {key}
                Controllo.Rows.Add(VRow)
                Righe.Add(New Object() {key, VRow, 0})
            End If
        End Sub

        ''' <summary>
        ''' Adds a free-text row that starts as an empty string and is registered with kind 0.
        ''' </summary>
        Public Sub addtextrow(key As String, caption As String)
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                VRow.Properties.Caption = caption
                VRow.Height = 25
                Dim Riga As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit

                VRow.Properties.RowEdit = Riga

                VRow.Properties.Value = ""
                VRow.Tag = New Object() {key}
                Controllo.Rows.Add(VRow)
                Righe.Add(New Object() {key, VRow, 0})
            End If
        End Sub

        ''' <summary>
        ''' Adds a numeric row edited through a calculator editor with an "n" mask; for example,
        ''' precision 2 gives "n2". The value starts at 0 and the row is registered with kind 0.
        ''' </summary>
        Public Sub addnumberrow(key As String, caption As String, precision As Integer)
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                VRow.Properties.Caption = caption
                VRow.Height = 25
                VRow.Properties.Format.FormatType = DevExpress.Utils.FormatType.Numeric
                Dim editor As New DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit
                editor.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
                editor.Mask.EditMask = "n" + precision.ToString
                editor.Precision = precision
                editor.Mask.UseMaskAsDisplayFormat = True

                VRow.Properties.RowEdit = editor

                VRow.Properties.Value = 0.0F
                VRow.Tag = New Object() {key}
                Controllo.Rows.Add(VRow)
                Righe.Add(New Object() {key, VRow, 0})
            End If
        End Sub

        ''' <summary>
        ''' Adds a whole-number spin editor limited to the range 0 through 32767. The initial value
        ''' is the Single 0.0F even though the editor does not accept fractions.
        ''' </summary>
        Public Sub addintegerrow(key As String, caption As String)
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                VRow.Properties.Caption = caption
                VRow.Height = 25
                Dim editor As New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
                editor.IsFloatValue = False
                editor.MinValue = 0
                editor.MaxValue = 32767
                VRow.Properties.Value = 0.0F
                VRow.Properties.RowEdit = editor

                VRow.Tag = New Object() {key}
                Controllo.Rows.Add(VRow)
                Righe.Add(New Object() {key, VRow, 0})
            End If
        End Sub

        ''' <summary>
        ''' Adds a check box row that stores 1 or 0 and starts at 0. getvalue therefore returns that
        ''' number, not a Boolean.
        ''' </summary>
        Public Sub addcheckrow(key As String, caption As String)
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                VRow.Properties.Caption = caption
                VRow.Height = 25
                Dim Riga As New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
                Riga.Tag = "##DATA##"
                Riga.ValueChecked = 1
                Riga.ValueUnchecked = 0
                VRow.Properties.Value = 0
                VRow.Properties.RowEdit = Riga

                VRow.Tag = New Object() {key}
                Controllo.Rows.Add(VRow)
                Righe.Add(New Object() {key, VRow, 0})
            End If
        End Sub

        ''' <summary>
        ''' Adds a row whose value is picked from another table. It is a ButtonEdit with two
        ''' buttons: the one tagged "0" opens the picker and the one tagged "1" clears it. The
        ''' picker is a CBoxSTReport hosted in a drop-down. Its CCampo carries the table name as
        ''' ntab and the filter as cond. This is the only row type stored with kind 1 and with the
        ''' picker both in Righe and in the row's Tag.
        ''' </summary>
        Public Sub addsubtablerow(key As String, caption As String, tablename As String, filter As String)
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                VRow.Properties.Caption = caption
                VRow.Height = 25

                Dim Riga As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
                Riga.TextEditStyle = CType(2, DevExpress.XtraEditors.Controls.TextEditStyles)
                Riga.Buttons.Clear()
                Dim bot As New DevExpress.XtraEditors.Controls.EditorButton
                bot.Kind = CType(-5, DevExpress.XtraEditors.Controls.ButtonPredefines)
                bot.Tag = "0"

                Riga.Buttons.Add(bot)
                Dim bot1 As New DevExpress.XtraEditors.Controls.EditorButton
                bot1.Kind = CType(-10, DevExpress.XtraEditors.Controls.ButtonPredefines)
                bot1.Tag = "1"
                Riga.Buttons.Add(bot1)

                Dim DTemp As New CDati.CCampo
                DTemp.Parametri.Add("ntab", tablename)
                DTemp.Parametri.Add("cond", filter)

                Dim CBox As New CBoxSTReport
                CBox.Riga = VRow
                CBox.Campo = DTemp
                Dim ST As New ToolStripDropDown
                CBox.Contenitore = ST

                ' ToolStripControlHost is what lets the picker control sit inside the
                ' ToolStripDropDown.
                Dim STC1 As New ToolStripControlHost(CBox)
                CBox.Contenitore.Items.Add(STC1)

                ' The click handler finds the picker through the focused row's Tag rather than
                ' through this local variable, so Tag must keep the picker at index 1.
                AddHandler Riga.ButtonClick, AddressOf BottoneRigaSottoTabella
                VRow.Tag = New Object() {key, CBox}
                Riga.Tag = New Object() {VRow, CBox}
                VRow.Properties.RowEdit = Riga
                Righe.Add(New Object() {key, VRow, 1, CBox})

                Controllo.Rows.Add(VRow)
            End If

        End Sub

        ''' <summary>
        ''' Handles both picker buttons by their Tag. The open button places the drop-down under the
        ''' focused row. It starts from the first row's rectangle in RowsViewInfo and switches to
        ''' the focused row's rectangle when that row is found. The bottom-left corner of that
        ''' rectangle is then converted to screen coordinates for Show.
        ''' </summary>
        Public Sub BottoneRigaSottoTabella(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
            Dim Riga As DevExpress.XtraEditors.ButtonEdit = CType(sender, DevExpress.XtraEditors.ButtonEdit)
            If e.Button.Tag = "0" Then
                Dim CBox As CBoxSTReport = CType(Controllo.FocusedRow.Tag(1), CBoxSTReport)
                Dim rectRiga As Rectangle = Controllo.ViewInfo.RowsViewInfo.Item(0).RowRect
                For Each rigainfo As Object In Controllo.ViewInfo.RowsViewInfo
                    If rigainfo.Row.Equals(Controllo.FocusedRow) Then
                        rectRiga = rigainfo.RowRect
                        Exit For
                    End If
                Next
                CBox.Contenitore.Show(Controllo.PointToScreen(New Point(rectRiga.Left, rectRiga.Bottom)))
            End If

            ' The clear button empties the picker's Valore, its selected row and the displayed
            ' value, so getvalue then skips this entry.
            If e.Button.Tag = "1" Then
                Dim CBox As CBoxSTReport = CType(Controllo.FocusedRow.Tag(1), CBoxSTReport)
                CBox.Valore = ""
                CBox.RigaSelezionata = Nothing
                CBox.Riga.Properties.Value = ""
            End If
        End Sub

        ''' <summary>
        ''' Adds a date row that starts at the current date and time and is stored with kind 2. That
        ''' kind makes setvalue and getvalue convert to and from seconds from the epoch.
        ''' </summary>
        Public Sub adddaterow(key As String, caption As String)
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.EditorRow
                VRow.Properties.Caption = caption
                VRow.Height = 25
                Dim Riga As New DevExpress.XtraEditors.Repository.RepositoryItemDateEdit
                Riga.Tag = "##DATA##"
                VRow.Properties.RowEdit = Riga
                VRow.Properties.Value = Now()
                VRow.Tag = New Object() {key}
                Controllo.Rows.Add(VRow)
                Righe.Add(New Object() {key, VRow, 2})
            End If
        End Sub

        ''' <summary>
        ''' Category rows are headings only. They are not added to Righe, so they have no key and
        ''' setvalue and getvalue never reach them.
        ''' </summary>
        Public Sub addcategoryrow(caption As String)
            If IsNothing(Controllo) = False Then
                Dim VRow As New DevExpress.XtraVerticalGrid.Rows.CategoryRow
                VRow.Properties.Caption = caption
                VRow.Height = 25
                Controllo.Rows.Add(VRow)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Collects fields for a modal FSceltaSuVGriglia dialog. The form is created by the first add
    ''' call or by show, and the same instance is then kept. Values set before show therefore appear
    ''' in the dialog, and values entered there can be read with getvalue afterwards. setheight and
    ''' settitle only store values that show applies.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class DataForm

        Dim f As FSceltaSuVGriglia = Nothing
        ''' <summary>
        ''' The dialog height defaults to 200 until setheight is called. It is held as Object and
        ''' assigned to f.Height in show.
        ''' </summary>
        Dim _height As Object = 200
        ''' <summary>
        ''' This stays True until show runs. show then copies the form's ChiusoConX into it, so the
        ''' script can tell how the dialog was closed.
        ''' </summary>
        Public closewithx As Boolean = True
        ''' <summary>
        ''' The caption defaults to "dataform" until settitle is called before show.
        ''' </summary>
        Dim _title As String = "dataform"

        Public Sub setheight(height As Integer)
            _height = height
        End Sub

        ''' <summary>
        ''' Before any field has been added there is no form, and the call does nothing. A date
        ''' field expects seconds from the epoch; for example, 3600 becomes 01:00 on the epoch day.
        ''' Other field types take value as it is.
        ''' </summary>
        Public Sub setvalue(tag As String, value As Object)
            If IsNothing(f) = False Then
                If f.TipoCampoRiga(tag) = FSceltaSuVGriglia.TipoRiga.Data Then
                    Dim CDataRecuperata As Double = CDbl(value)
                    Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                    Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
                    f.Valore(tag) = ConvertedData
                Else
                    f.Valore(tag) = value
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing until a form exists. A date field's value is turned back into seconds
        ''' from the epoch; other values are returned as the form holds them.
        ''' </summary>
        Public Function getvalue(tag As String) As Object
            If IsNothing(f) Then Return Nothing
            Dim val = f.Valore(tag)
            If f.TipoCampoRiga(tag) = FSceltaSuVGriglia.TipoRiga.Data Then
                Dim dt As Date = val
                dt.IsDaylightSavingTime()
                Return DateDiff(DateInterval.Second, #1/1/1970#, dt)
            Else
                Return val
            End If
        End Function

        ''' <summary>
        ''' Adds a choice list with values and writes defaultvalue to it immediately after the row
        ''' is created.
        ''' </summary>
        Public Sub addfieldlist(caption As String, tag As String, values As List(Of String), defaultvalue As Object)
            If IsNothing(f) Then f = New FSceltaSuVGriglia
            f.AggiungiRigaElenco(caption, tag, values)
            f.Valore(tag) = defaultvalue
        End Sub

        ''' <summary>
        ''' Adds a signed whole-number field and writes defaultvalue to it as given.
        ''' </summary>
        Public Sub addfieldinteger(caption As String, tag As String, defaultvalue As Object)
            If IsNothing(f) Then f = New FSceltaSuVGriglia
            f.AggiungiRiga(caption, tag, FSceltaSuVGriglia.TipoRiga.NumeroInteroSegno, Nothing)
            f.Valore(tag) = defaultvalue
        End Sub

        ''' <summary>
        ''' defaultvalue is either seconds from the epoch or Nothing, which means today, and the
        ''' result is cut to midnight. For example, 90000 seconds is one day and one hour after the
        ''' epoch, so the field gets that day at 00:00 and getvalue later returns 86400.
        ''' </summary>
        Public Sub addfielddate(caption As String, tag As String, defaultvalue As Object)
            If IsNothing(f) Then f = New FSceltaSuVGriglia
            f.AggiungiRiga(caption, tag, FSceltaSuVGriglia.TipoRiga.Data, Nothing)
            Dim val1 As Date = Now()
            If IsNothing(defaultvalue) = False Then
                Dim CDataRecuperata As Double = CDbl(defaultvalue)
                Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                val1 = Inizio.AddSeconds(CDataRecuperata)
            End If
            val1 = New Date(val1.Year, val1.Month, val1.Day, 0, 0, 0)
            val1.IsDaylightSavingTime()
            f.Valore(tag) = val1
        End Sub

        ''' <summary>
        ''' Adds a text field and writes defaultvalue to it as given.
        ''' </summary>
        Public Sub addfieldtext(caption As String, tag As String, defaultvalue As Object)
            If IsNothing(f) Then f = New FSceltaSuVGriglia
            f.AggiungiRiga(caption, tag, FSceltaSuVGriglia.TipoRiga.Testo, Nothing)
            f.Valore(tag) = defaultvalue
        End Sub

        ''' <summary>
        ''' Applies the stored height and title, then blocks in ShowDialog until the user closes the
        ''' form. Calling show with no fields opens an empty form. Because the form is kept, show
        ''' can be called again with the values preserved.
        ''' </summary>
        Public Sub show()
            If IsNothing(f) Then f = New FSceltaSuVGriglia
            f.Height = _height
            f.Text = _title
            f.ShowDialog()
            closewithx = f.ChiusoConX
        End Sub

        Public Sub settitle(title As String)
            _title = title
        End Sub

    End Class

    ''' <summary>
    ''' Wraps an Xml.XmlDocument for scripts. Documento is created by Program.newxmldocument or
    ''' Program.loadxmldocument, while the constructor leaves it Nothing. Elements and attributes
    ''' made here are only created; appendchild or appendattribute must place them in the tree.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class XMLDocument
        Public Documento As Xml.XmlDocument = Nothing
        Public Sub New()

        End Sub

        ''' <summary>
        ''' This overload appends a processing instruction at document level, built from target and
        ''' data, not an element.
        ''' </summary>
        Public Sub appendchild(target As String, data As String)
            Dim newelement As Xml.XmlProcessingInstruction = Documento.CreateProcessingInstruction(target, data)
            Documento.AppendChild(newelement)
        End Sub

        ''' <summary>
        ''' Creates an attribute with a prefix and a namespace URI, and also sets its value to url,
        ''' so the namespace URI becomes the attribute's text.
        ''' </summary>
        Public Function createattribute(prefix As String, attributename As String, url As String) As XMLAttribute
            Dim newattribute As Xml.XmlAttribute = Documento.CreateAttribute(prefix, attributename, url)
            newattribute.Value = url
            Return New XMLAttribute With {.attributo = newattribute}
        End Function

        ''' <summary>
        ''' Creates a plain attribute with no namespace and an empty value, which stays empty until
        ''' setvalue is called.
        ''' </summary>
        Public Function createattribute(attributename As String) As XMLAttribute
            Dim newattribute As Xml.XmlAttribute = Documento.CreateAttribute(attributename)
            Return New XMLAttribute With {.attributo = newattribute}
        End Function

        ''' <summary>
        ''' Appends an element at document level. An XmlDocument takes only one root element.
        ''' </summary>
        Public Sub appendchild(element As XMLElement)
            Documento.AppendChild(element.elemento)
        End Sub

        ''' <summary>
        ''' Returns the first element below the root, in document order, that has the given tag
        ''' name, or Nothing when there is none. The root element itself is not searched, and the
        ''' loop returns on its first pass.
        ''' </summary>
        Public Function getelementbyname(elementname As String) As XMLElement
            Dim items As Xml.XmlNodeList = Documento.DocumentElement.GetElementsByTagName(elementname)
            For Each node As Xml.XmlElement In items
                Return New XMLElement With {.elemento = node}
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every element below the root with that tag name, in document order, or an empty
        ''' list when there are none.
        ''' </summary>
        Public Function getelementsbyname(elementname As String) As List(Of XMLElement)
            Dim items As Xml.XmlNodeList = Documento.DocumentElement.GetElementsByTagName(elementname)
            Dim result As New List(Of XMLElement)
            For Each node As Xml.XmlElement In items
                Dim ele As New XMLElement
                ele.elemento = node
                result.Add(ele)
            Next
            Return result
        End Function

        ''' <summary>
        ''' The first argument is used as the element's prefix and url as its namespace URI. The
        ''' element is not attached until appendchild is called.
        ''' </summary>
        Public Function createelement(suffix As String, elementname As String, url As String) As XMLElement
            Dim newelement As Xml.XmlElement = Documento.CreateElement(suffix, elementname, url)
            Return New XMLElement With {.elemento = newelement}
        End Function

        Public Function createelement(elementname As String) As XMLElement
            Dim newelement As Xml.XmlElement = Documento.CreateElement(elementname)
            Return New XMLElement With {.elemento = newelement}
        End Function

        ''' <summary>
        ''' Writes the document to filename through XmlDocument.Save, replacing any existing file at
        ''' that path.
        ''' </summary>
        Public Sub save(filename As String)
            Documento.Save(filename)
        End Sub

    End Class

    ''' <summary>
    ''' Wraps one XmlAttribute. Values are stored as text, so setvalue(5) stores "5" and getvalue
    ''' returns that string.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class XMLAttribute
        Public attributo As Xml.XmlAttribute = Nothing

        Public Sub setvalue(value As Object)
            attributo.Value = CStr(value)
        End Sub

        Public Function getvalue() As Object
            Return attributo.Value
        End Function
    End Class

    ''' <summary>
    ''' Wraps one XmlElement, either made by XMLDocument.createelement or returned by a lookup. The
    ''' wrapper points at the live node, so changes show up in the owning document.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class XMLElement
        Public elemento As Xml.XmlElement = Nothing
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Setting InnerText replaces all child nodes of the element with a single text node, so
        ''' nested elements are lost.
        ''' </summary>
        Public Sub setvalue(value As Object)
            elemento.InnerText = CStr(value)
        End Sub

        Public Function getvalue() As Object
            Return elemento.InnerText
        End Function

        ''' <summary>
        ''' Wraps each current attribute. The wrappers point at the live attributes, so passing one
        ''' of them to removeattribute removes it from this element.
        ''' </summary>
        Public Function getattributes() As List(Of XMLAttribute)
            Dim list As New List(Of XMLAttribute)
            For Each att As Xml.XmlAttribute In elemento.Attributes
                Dim attObj As New XMLAttribute
                attObj.attributo = att
                list.Add(attObj)
            Next
            Return list
        End Function

        Public Sub appendattribute(attribute As XMLAttribute)
            elemento.Attributes.Append(attribute.attributo)
        End Sub

        Public Sub removeattribute(attribute As XMLAttribute)
            elemento.Attributes.Remove(attribute.attributo)
        End Sub

        Public Sub appendchild(element As XMLElement)
            elemento.AppendChild(element.elemento)
        End Sub

        ''' <summary>
        ''' Searches only the descendants of this element and returns the first match in document
        ''' order, or Nothing.
        ''' </summary>
        Public Function getelementbyname(elementname As String) As XMLElement
            Dim items As Xml.XmlNodeList = elemento.GetElementsByTagName(elementname)
            For Each node As Xml.XmlElement In items
                Return New XMLElement With {.elemento = node}
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every descendant of this element with that tag name, as a new wrapper for each
        ''' one.
        ''' </summary>
        Public Function getelementsbyname(elementname As String) As List(Of XMLElement)
            Dim items As Xml.XmlNodeList = elemento.GetElementsByTagName(elementname)
            Dim result As New List(Of XMLElement)
            For Each node As Xml.XmlElement In items
                Dim ele As New XMLElement
                ele.elemento = node
                result.Add(ele)
            Next
            Return result
        End Function

    End Class

    ''' <summary>
    ''' The script's view of the shared error state. Both properties read and write Errore directly
    ''' and hold no data of their own. Every Errorn instance, and every host method that sets
    ''' Errore, therefore sees the same code and message. This is what lets Esegui reset the code
    ''' before a run and inspect it after.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class Errorn
        Public Property errorcode As String
            Get
                Return Errore.CodiceErrore
            End Get
            Set(value As String)
                Errore.CodiceErrore = value
            End Set
        End Property

        Public Property errormessage As String
            Get
                Return Errore.MessaggioErrore
            End Get
            Set(value As String)
                Errore.MessaggioErrore = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds a TextControl produced by DataView.print. Dispose releases the control and clears the
    ''' reference, after which the wrapper cannot be used again.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class Print
        Public Stampa As TXTextControl.TextControl
        Public Sub Dispose()
            Stampa.Dispose()
            Stampa = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Carries one rendered print as bytes, together with its page layout, plus a list of further
    ''' documents that show appends after it. Page counts flow through pagenumber. createdocument
    ''' sets it from the control's page count, show recounts it for this document, and the appended
    ''' documents' stored values feed the page-number fields.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class Document
        Public Stampa As Byte()
        Public Stampe As New List(Of Document)
        Public Dettaglio As IDettaglio = Nothing
        ''' <summary>
        ''' calcolato records that show has already appended Stampe and filled the total-page
        ''' fields. npagine is the running page offset used when numbering page fields.
        ''' </summary>
        Private calcolato As Boolean = False
        Private npagine As Integer = 0

        ''' <summary>
        ''' Fills the page-number fields whose names start with "&lt;p". The number after those two
        ''' characters plus npagine becomes the field text; for example, a field named "&lt;p3" with
        ''' npagine 5 shows " 8", because Str puts a space before positive numbers. After each field
        ''' is handled and removed, the scan restarts from index 0, since the collection has
        ''' changed. The loop ends when a full pass finds no such field.
        ''' </summary>
        Private Sub SistemaPagine(Testo As TXTextControl.TextControl)
            Dim OK As Boolean = True
            Do While OK = True
                OK = False
                For i As Integer = 0 To Testo.TextFields.Count - 1
                    Dim TF As TXTextControl.TextField = Testo.TextFields(i)
                    If Mid(TF.Name, 1, 1) = "<" Then
                        If Mid(TF.Name, 1, 2) = "<p" Then
                            TF.Text = Str(Val(Mid(TF.Name, 3)) + npagine)
                            Testo.TextFields.Remove(TF, True)
                            OK = True
                            Exit For
                        End If

                    End If
                Next
            Loop

        End Sub

        Private Function ContaPagineEffettive()
            Return Nothing
        End Function

        ''' <summary>
        ''' Queues document to be appended by show, but only when this document already has bytes;
        ''' otherwise the call is ignored.
        ''' </summary>
        Public Sub adddocument(document As Document)
            If IsNothing(Stampa) = False Then
                Stampe.Add(document)
            End If
        End Sub

        ''' <summary>
        ''' An untyped property stored as an Integer. The setter converts with CInt, so 2.6 is
        ''' stored as 3.
        ''' </summary>
        Public Property pagenumber()
            Get
                Return _pagenumber
            End Get
            Set(value)
                _pagenumber = CInt(value)
            End Set
        End Property

        ''' <summary>
        ''' Copied from the rendered control by createdocument and reapplied to the preview in show.
        ''' </summary>
        Public Property landscape As Boolean
            Get
                Return _landscape
            End Get
            Set(value As Boolean)
                _landscape = value
            End Set
        End Property

        Private _pagenumber As Integer = 0
        Private _landscape As Boolean = False

        ''' <summary>
        ''' Page width and height are copied from the rendered control's PageSize and written back
        ''' to the preview in show.
        ''' </summary>
        Public Property pagewidth As Single
            Get
                Return _pagewidth
            End Get
            Set(value As Single)
                _pagewidth = value
            End Set
        End Property

        Public Property pageheight As Single
            Get
                Return _pageheight
            End Get
            Set(value As Single)
                _pageheight = value
            End Set
        End Property

        Private _pagewidth As Single = 0
        Private _pageheight As Single = 0

        ''' <summary>
        ''' Opens a print preview of this document with any queued documents appended. When a
        ''' Dettaglio is present, show first gathers the non-empty values of its e-mail fields for
        ''' the preview. It then runs the table's scripts stored under the table name plus "-11",
        ''' handing each one the record through its dataview global. The first script that fails has
        ''' its message shown, and the preview is cancelled.
        ''' </summary>
        Public Sub show()
            If IsNothing(Stampa) = False Then
                Dim Mail As New List(Of String)

                If IsNothing(Dettaglio) = False Then
                    Dim ListaCampiEmail As New List(Of String)
                    Dim ListaTutti As New List(Of String)(Dettaglio.ElencoCampi.Keys)

                    For Each Acampo As String In ListaTutti
                        If Dettaglio.ElencoCampi(Acampo).TipoCampo = CDati.TipoCampo.Email Then
                            ListaCampiEmail.Add(Acampo)
                        End If
                    Next

                    For Each Acampo As String In ListaCampiEmail
                        If Dettaglio.ElencoCampi(Acampo).ValoreCampo <> "" Then Mail.Add(Dettaglio.ElencoCampi(Acampo).ValoreCampo)
                    Next

                    ' The key is built from the table name and the number; for example, a table
                    ' named orders gives "orders-11".
                    If NT.Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella + "-" & 11) Then
                        For Each s1 As CLUA.CScriptLUA In NT.Sistema.IndiceScriptLUA(Dettaglio.NomeTabella + "-" & 11)
                            ' Setting Dettaglio on the script's dataview global is what gives that
                            ' script this record. The cast requires the script to have been built
                            ' with a dataview binding.
                            CType(s1.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                            If LUA.Esegui(s1, Errore) = False Then
                                FM.VisualizzaErrore(Errore.MessaggioErrore)
                                Return
                            End If
                        Next
                    End If
                End If

                Dim FA As New FAnteprimaStampa
                FA.ElencoMail = Mail
                If IsNothing(Dettaglio) = False Then FA.Dettaglio = Dettaglio

                If IsNothing(Dettaglio) = False Then
                    FA.NomeTabella = Dettaglio.NomeTabella
                    FA.LabelControl1.Text = Dettaglio.Etichetta
                End If

                FA.Edita = False
                FA.Show()
                ' Once the bytes are loaded, landscape and page size are set from the values that
                ' createdocument copied.
                FA.Testo.Load(Stampa, CType(2, TXTextControl.BinaryStreamType))
                FA.Testo.Landscape = landscape
                FA.Testo.PageUnit = CType(4, TXTextControl.MeasuringUnit)
                FA.Testo.PageSize.Width = pagewidth
                FA.Testo.PageSize.Height = pageheight
                ' pagenumber is recounted from the preview itself, replacing the count that
                ' createdocument stored.
                pagenumber = 0

                Dim ep As TXTextControl.PageCollection.PageEnumerator = FA.Testo.GetPages().GetEnumerator()
                ep.MoveNext()

                ' enumerate through the pages
                For c As Integer = 0 To FA.Testo.GetPages().Count - 1
                    Dim page As TXTextControl.Page = ep.Current

                    ' A page holding a single character has the character just before its start
                    ' removed, and a page of length 0 is skipped. Only longer pages are counted
                    ' into pagenumber and move the enumerator on.
                    If page.Length = 1 Then
                        FA.Testo.Select(page.Start - 1, 1)
                        FA.Testo.Selection.Text = ""
                    ElseIf page.Length = 0 Then
                        'Do not add an empty page
                    Else
                        pagenumber = pagenumber + 1
                        ep.MoveNext()
                    End If
                Next c

                ' This document's own "<p" fields are numbered with the offset npagine held before
                ' its pages were added. On the first show that offset is 0, so the fields keep
                ' their own numbers.
                SistemaPagine(FA.Testo)

                npagine = npagine + pagenumber

                ' Appending and the total-page fill run only on the first show. Each appended
                ' document's "<p" fields are numbered after all the pages before it. For example,
                ' if this document has 3 pages and an appended one has 2, a "<p1" field in the
                ' appended document shows 4 and every "<P>" field gets 5.
                If calcolato = False Then
                    Dim newpagenumber As Integer = pagenumber

                    For Each doc1 As Document In Stampe
                        ' Each appended document is renumbered right after it is added and before
                        ' its pages join npagine. That order is what offsets its "<p" fields by
                        ' everything above it.
                        FA.Testo.Append(doc1.Stampa, CType(2, TXTextControl.BinaryStreamType), CType(4, TXTextControl.AppendSettings))
                        SistemaPagine(FA.Testo)
                        npagine = npagine + doc1.pagenumber
                        newpagenumber += doc1.pagenumber
                    Next

                    ' The "<P>" fields receive the total of this document's counted pages and the
                    ' appended documents' stored pagenumber values. They use the same
                    ' restart-after-removal scan as SistemaPagine.
                    Dim okA As Boolean = True
                    Do While okA = True
                        okA = False
                        For i As Integer = 0 To FA.Testo.TextFields.Count - 1
                            Dim TF As TXTextControl.TextField = FA.Testo.TextFields(i)
                            If Mid(TF.Name, 1, 1) = "<" Then
                                If TF.Name = "<P>" Then
                                    TF.Text = newpagenumber.ToString
                                    FA.Testo.TextFields.Remove(TF, True)
                                    okA = True
                                    Exit For
                                End If
                            End If
                        Next
                    Loop

                End If

                calcolato = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The script's view of one open record through Dettaglio: field values, save, focus, messages,
    ''' prints and the record's sub-tables. Dettaglio is assigned by the code that fires the event
    ''' or by Program.newdataview. The members use it directly, so it must be set before they are
    ''' called.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class DataView
        Public Dettaglio As IDettaglio = Nothing

        ''' <summary>
        ''' Renders the print identified by gguidprinter for this record through CStampa. It stores
        ''' the result in a new Document as bytes, plus the landscape flag, the page size and the
        ''' page count. Returns Nothing when rendering gives Nothing.
        ''' </summary>
        Public Function createdocument(gguidprinter As String) As Document
            Dim doc As New Document
            doc.Dettaglio = Dettaglio
            Dim SS As New CStampa
            Dim Campi As New Generic.Dictionary(Of String, Object)
            Dim Stampa As TXTextControl.TextControl = SS.Stampa(NT.Sistema, gguidprinter, Dettaglio, Campi, False, Errore, False)
            If IsNothing(Stampa) = True Then
                Return Nothing
            Else
                Dim dati As Byte() = New Byte(0) {}
                Stampa.Save(dati, CType(2, TXTextControl.BinaryStreamType))
                doc.landscape = Stampa.Landscape
                doc.pagewidth = Stampa.PageSize.Width
                doc.pageheight = Stampa.PageSize.Height
                doc.pagenumber = Stampa.Pages
                doc.Stampa = dati
                Return doc
            End If
        End Function

        ''' <summary>
        ''' Returns True exactly when Dettaglio.GGUID is empty.
        ''' </summary>
        Public Function isnew() As Boolean
            If Dettaglio.GGUID = "" Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Reads or sets the caption of the record's form. Without FORMD, the getter returns an
        ''' empty string and the setter does nothing.
        ''' </summary>
        Public Property title As String
            Get
                If IsNothing(Dettaglio.FORMD) = False Then
                    Return Dettaglio.FORMD.Text
                Else
                    Return ""
                End If
            End Get
            Set(value As String)
                If IsNothing(Dettaglio.FORMD) = False Then
                    Dettaglio.FORMD.Text = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Chooses a print template for this record's table from so_prints. It takes the row whose
        ''' printname matches printname ignoring case, or else the first row returned. For example,
        ''' with rows named Invoice then Label, print("label") uses Label and print("other") uses
        ''' Invoice. It returns Nothing when there are no rows or when rendering fails.
        ''' </summary>
        Public Function print(printname As String) As Print
            Dim NewPrint As New Print
            Dim igguid As String = ""
            Dim idt As System.Data.DataTable = NT.Sistema.Tabella("SELECT * FROM so_prints WHERE tablename='" & NT.CONVAP(Dettaglio.NomeTabella) & "'")
            If idt.Rows.Count = 0 Then
                Return Nothing
            Else
                For Each riga As System.Data.DataRow In idt.Rows
                    ' The first row's GGUID is kept as a fallback; a matching name overwrites it
                    ' and stops the loop.
                    If igguid = "" Then igguid = riga("GGUID")
                    If UCase(riga("printname")) = UCase(printname) Then
                        igguid = riga("GGUID")
                        Exit For
                    End If
                Next
            End If

            If igguid = "" Then Return Nothing

            Dim Parametri As New Generic.Dictionary(Of String, Object)
            Dim SS As New CStampa
            Dim Stampa As TXTextControl.TextControl = SS.Stampa(NT.Sistema, igguid, Dettaglio, Parametri, False, Errore, True)
            If IsNothing(Stampa) = True Then
                Return Nothing
            Else
                NewPrint.Stampa = Stampa
                Return NewPrint
            End If


        End Function

        ''' <summary>
        ''' Returns Dettaglio.MODATT as a Boolean for the script.
        ''' </summary>
        Public Function modatt() As Boolean
            Return Dettaglio.MODATT
        End Function

        Public Function tablename() As String
            Return Dettaglio.NomeTabella
        End Function

        ''' <summary>
        ''' A CDettaglioMobile record shows messages through its own methods. Any other record falls
        ''' back to the global LUA routing, which uses FM or the console. showconfirm and showerror
        ''' follow the same split.
        ''' </summary>
        Public Sub showwarning(message As String)
            If TypeOf Dettaglio Is CDettaglioMobile Then
                CType(Dettaglio, CDettaglioMobile).VisualizzaWarning(message)
            Else
                LUA.VisualizzaWarning(message)
            End If
        End Sub

        Public Sub showconfirm(message As String)
            If TypeOf Dettaglio Is CDettaglioMobile Then
                CType(Dettaglio, CDettaglioMobile).VisualizzaConferma(message)
            Else
                LUA.VisualizzaConferma(message)
            End If
        End Sub

        Public Sub showerror(message As String)
            If TypeOf Dettaglio Is CDettaglioMobile Then
                CType(Dettaglio, CDettaglioMobile).VisualizzaErrore(message)
            Else
                LUA.VisualizzaErrore(message)
            End If
        End Sub

        ''' <summary>
        ''' Saves the record through Dettaglio.Salva, passing the shared Errore. Because errorn
        ''' reads Errore, any code Salva leaves there is also what Esegui checks after the script.
        ''' </summary>
        Public Function save() As Boolean
            Return Dettaglio.Salva(Errore)
        End Function

        Public Property gguid As String
            Get
                Return Dettaglio.GGUID
            End Get
            Set(value As String)
                Dettaglio.GGUID = value
            End Set
        End Property

        ''' <summary>
        ''' Moves focus to the field's control when the field exists and has a control; otherwise
        ''' nothing happens.
        ''' </summary>
        Public Sub focus(fieldname As String)
            If Dettaglio.ElencoCampi.ContainsKey(fieldname) Then
                If IsNothing(Dettaglio.ElencoCampi.Item(fieldname).Controllo) = False Then
                    Dettaglio.ElencoCampi.Item(fieldname).Controllo.ImpostaFocus()
                End If
            End If
        End Sub

        ''' <summary>
        ''' An unknown field name prints a message to the script console and returns Nothing. DBNull
        ''' and Nothing both become Nothing, which the script sees as nil. A Data field comes back
        ''' as seconds from the epoch; for example, 01:00 on the epoch day gives 3600. Other types
        ''' are returned unchanged.
        ''' </summary>
        Public Function getvalue(fieldname As String) As Object
            If Dettaglio.ElencoCampi.ContainsKey(fieldname) Then
                If IsDBNull(Dettaglio.ElencoCampi.Item(fieldname).ValoreCampo) Or IsNothing(Dettaglio.ElencoCampi.Item(fieldname).ValoreCampo) Then
                    Return Nothing
                Else
                    If Dettaglio.ElencoCampi.Item(fieldname).TipoCampo = CDati.TipoCampo.Data Then
                        Dim dt As Date = CDate(Dettaglio.ElencoCampi.Item(fieldname).ValoreCampo)
                        dt.IsDaylightSavingTime()
                        Return DateDiff(DateInterval.Second, #1/1/1970#, dt)
                    Else
                        Return Dettaglio.ElencoCampi.Item(fieldname).ValoreCampo
                    End If
                End If
            Else
                LUA.GestoreOutput.print("** THE FIELD " + fieldname + " DOES NOT EXIST")
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Writes ValoreCampo first, then calls Dettaglio.CambioValoreCampo with the field, then
        ''' updates the bound control through Controllo(False), in that order. A Data field takes
        ''' seconds from the epoch, or Nothing to clear it. An unknown field name is ignored without
        ''' any message, unlike getvalue.
        ''' </summary>
        Public Sub setvalue(fieldname As String, value As Object)
            If Dettaglio.ElencoCampi.ContainsKey(fieldname) Then
                If Dettaglio.ElencoCampi.Item(fieldname).TipoCampo = CDati.TipoCampo.Data Then
                    If IsNothing(value) = False Then
                        Dim CDataRecuperata As Double = CDbl(value)
                        Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                        Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
                        Dettaglio.ElencoCampi.Item(fieldname).ValoreCampo = ConvertedData
                        Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(fieldname))
                        'riaggiorno tutti i controlli collegati...
                        If IsNothing(Dettaglio.ElencoCampi.Item(fieldname).Controllo) = False Then
                            Dettaglio.ElencoCampi.Item(fieldname).Controllo(False) = ConvertedData
                        End If
                    Else
                        Dettaglio.ElencoCampi.Item(fieldname).ValoreCampo = Nothing
                        Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(fieldname))
                        If IsNothing(Dettaglio.ElencoCampi.Item(fieldname).Controllo) = False Then
                            Dettaglio.ElencoCampi.Item(fieldname).Controllo(False) = Nothing
                        End If
                    End If
                Else
                    Dettaglio.ElencoCampi.Item(fieldname).ValoreCampo = value
                    Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(fieldname))

                    'riaggiorno tutti i controlli collegati...
                    If IsNothing(Dettaglio.ElencoCampi.Item(fieldname).Controllo) = False Then
                        Dettaglio.ElencoCampi.Item(fieldname).Controllo(False) = value
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lists the names of the record's sub-tables: every key of TabelleAggiuntive, then each
        ''' non-empty table name from the Ripartitori that is not already listed.
        ''' </summary>
        Public Function listatable() As List(Of String)
            Dim lista As New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
            For Each ripart As CLRipartitore In Dettaglio.Ripartitori
                If lista.Contains(ripart.CTabella1.NomeTabella) = False And ripart.CTabella1.NomeTabella <> "" Then lista.Add(ripart.CTabella1.NomeTabella)
            Next
            Return lista
        End Function

        ''' <summary>
        ''' Looks in TabelleAggiuntive first and only then through the Ripartitori, taking the first
        ''' whose table name matches. A miss prints a message to the script console and returns
        ''' Nothing. The returned TableView wraps the live CTabella, so changes made through it
        ''' affect the open record.
        ''' </summary>
        Public Function getatable(tablename As String) As TableView
            Dim tab As CTabella = Nothing
            If Dettaglio.TabelleAggiuntive.ContainsKey(tablename) = False Then
                For Each ripart As CLRipartitore In Dettaglio.Ripartitori
                    If ripart.CTabella1.NomeTabella = tablename And ripart.CTabella1.NomeTabella <> "" Then
                        tab = ripart.CTabella1
                        Exit For
                    End If
                Next
            Else
                tab = Dettaglio.TabelleAggiuntive(tablename)
            End If

            If IsNothing(tab) = False Then
                Dim tbv As New TableView
                tbv.Tabella = tab
                Return tbv
            Else
                LUA.GestoreOutput.print("** THE TABLE " + tablename + " DOES NOT EXIST")
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the result of NT.ForzaRicalcoloEspressioni for this record, with the shared
        ''' Errore passed along.
        ''' </summary>
        Public Function update() As Boolean
            Return NT.ForzaRicalcoloEspressioni(Dettaglio, Errore, False)
        End Function

    End Class

    ''' <summary>
    ''' Gives scripts schema changes and queries on the database. Most members go through the
    ''' Sistema field, which CLUA's constructor leaves Nothing, so it must be assigned before those
    ''' members are used. createdocument, getind and both delete methods use NT.Sistema instead, and
    ''' some methods read with NT.Sistema but write with Sistema.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class DataBase

        Public Sistema As CSistema = Nothing

        ''' <summary>
        ''' Renders the same way as DataView.createdocument, but for a record given by tablename and
        ''' gguid instead of an open form. The Document therefore has no Dettaglio, and its show
        ''' runs no scripts and collects no e-mail addresses.
        ''' </summary>
        Public Function createdocument(gguidprinter As String, tablename As String, gguid As String) As Document
            Dim doc As New Document
            doc.Dettaglio = Nothing
            Dim SS As New CStampa
            Dim Campi As New Generic.Dictionary(Of String, Object)
            Dim Stampa As TXTextControl.TextControl = SS.Stampa(NT.Sistema, gguidprinter, tablename, gguid, Campi, False, Errore, False)
            If IsNothing(Stampa) = True Then
                Return Nothing
            Else
                Dim dati As Byte() = New Byte(0) {}
                Stampa.Save(dati, CType(2, TXTextControl.BinaryStreamType))
                doc.landscape = Stampa.Landscape
                doc.pagewidth = Stampa.PageSize.Width
                doc.pageheight = Stampa.PageSize.Height
                doc.pagenumber = Stampa.Pages
                doc.Stampa = dati
                Return doc
            End If
        End Function

        ''' <summary>
        ''' Returns Sistema.Cloud. It requires Sistema to have been assigned.
        ''' </summary>
        Public Function iscloud() As Boolean
            Return Sistema.Cloud
        End Function

        Public Function getind(tablename As String) As Single
            Return DB.RecuperaIND(tablename, NT.Sistema)
        End Function

        Public Sub addsyncbox(tablename As String, gguid As String)

        End Sub

        ''' <summary>
        ''' Changes the dtype entry in the style JSON of a field's so_fields row. Format 0 stores
        ''' data, 1 stores ora and 2 stores dataora; any other number removes dtype and adds
        ''' nothing. Only the first matching row is changed. Returns True when no row matches and
        ''' False only when the update fails.
        ''' </summary>
        Public Function date_format(tablename As String, fieldname As String, format As Integer) As Boolean
            Dim dt As System.Data.DataTable = NT.Sistema.Tabella("SELECT * FROM so_fields WHERE tablename='" & NT.CONVAP(tablename) & "' and fieldname='" & NT.CONVAP(fieldname) & "'")
            If dt.Rows.Count > 0 Then
                'prendo lo style 
                Dim param As System.Collections.Generic.Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, Object))(dt.Rows(0)("style"))
                If param.ContainsKey("dtype") Then param.Remove("dtype")
                Select Case format
                    Case 0
                        param.Add("dtype", "data")
                    Case 1
                        param.Add("dtype", "ora")
                    Case 2
                        param.Add("dtype", "dataora")
                End Select
                Dim jsonS As String = Newtonsoft.Json.JsonConvert.SerializeObject(param)
                ' Each fixed UPDATE built in this class also rewrites tid with NT.NTID and ut with
                ' the current user name, alongside the changed column.
                Dim Interrogazione As String = "UPDATE so_fields SET tid=" & NT.NTID() & ","
                Interrogazione += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                Interrogazione += "[style]='" & NT.CONVAP(jsonS) & "' WHERE gguid='" & dt.Rows(0)("gguid") & "'"

                If Sistema.EseguiSQL(Interrogazione, Errore, "241", False) = False Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Adds value to the JSON array in listvalue of every so_lists row with that listname, as
        ''' an object whose v is value and whose c is -1. A row that already has an entry whose v
        ''' equals value exactly is left alone, so repeated calls add no duplicates. The result of
        ''' the update is not returned to the script.
        ''' </summary>
        Public Sub list_addvalue(listname As String, value As String)
            Dim dt As System.Data.DataTable = Sistema.Tabella("SELECT * FROM so_lists WHERE listname='" & NT.CONVAP(listname) & "'")
            For Each riga As System.Data.DataRow In dt.Rows
                Dim ok As Boolean = False
                Dim jsonv As JArray = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JArray)(riga("listvalue"))
                For Each jobj As JObject In jsonv
                    If jobj("v").ToString = value Then
                        ok = True
                        Exit For
                    End If
                Next jobj
                If ok = False Then
                    Dim jobj As New JObject
                    jobj.Add("v", value)
                    jobj.Add("c", -1)
                    jsonv.Add(jobj)
                    Dim jsonS As String = Newtonsoft.Json.JsonConvert.SerializeObject(jsonv)
                    Dim Interrogazione As String = "UPDATE so_lists SET tid=" & NT.NTID() & ","
                    Interrogazione += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                    Interrogazione += "listvalue='" & NT.CONVAP(jsonS) & "' WHERE gguid='" & riga("gguid") & "'"
                    Sistema.EseguiSQL(Interrogazione, Errore, "236", False)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds a FROM/TO pair to the ABBI array in the field's param JSON unless the same pair
        ''' already exists. Both sides are compared without regard to case. param is written back
        ''' whether or not a pair was added. Returns True when no field row matches.
        ''' </summary>
        Public Function subtable_addpairing(tablename As String, fieldname As String, fromvalue As String, tovalue As String) As Boolean
            Dim rstp As System.Data.DataTable = NT.Sistema.Tabella("SELECT gguid,[param] FROM so_fields WHERE tablename='" & NT.CONVAP(tablename) & "' and fieldname='" & NT.CONVAP(fieldname) & "'")
            If rstp.Rows.Count > 0 Then
                'prendo lo style 
                Dim param As System.Collections.Generic.Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, Object))(rstp.Rows(0)("param"))

                ' tovalue gets a bracket added at each end that lacks "[" or "{" at the start or
                ' "]" or "}" at the end. For example, "abc" becomes "[abc]" and "[abc" becomes
                ' "[abc]", while "{x}" and "[a]" stay as they are.
                If Mid(tovalue, 1, 1) <> "[" And Mid(tovalue, 1, 1) <> "{" Then tovalue = "[" & tovalue
                If Right(tovalue, 1) <> "]" And Right(tovalue, 1) <> "}" Then tovalue = tovalue & "]"

                Dim ok As Boolean = False
                For Each riga As Newtonsoft.Json.Linq.JObject In param("ABBI")
                    If riga("FROM").ToString.ToLower = fromvalue.ToLower And riga("TO").ToString.ToLower = tovalue.ToLower Then
                        ok = True
                        Exit For
                    End If
                Next
                If ok = False Then
                    Dim Riga As New JObject
                    Riga.Add("FROM", fromvalue)
                    Riga.Add("TO", tovalue)
                    param("ABBI").add(Riga)
                End If

                Dim jsonS As String = Newtonsoft.Json.JsonConvert.SerializeObject(param)
                Dim Interrogazione As String = "UPDATE so_fields SET tid=" & NT.NTID() & ","
                Interrogazione += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                Interrogazione += "[param]='" & NT.CONVAP(jsonS) & "' WHERE gguid='" & rstp.Rows(0)("gguid") & "'"

                If Sistema.EseguiSQL(Interrogazione, Errore, "234", False) = False Then Return False
            End If
            Return True

        End Function

        ''' <summary>
        ''' Points the sub-table field at another table by setting ntab in its param JSON. All other
        ''' entries are kept. Returns True when no field row matches.
        ''' </summary>
        Public Function subtable_tablename(tablename As String, fieldname As String, totablename As String) As Boolean
            Dim rstp As System.Data.DataTable = NT.Sistema.Tabella("SELECT gguid,[param] FROM so_fields WHERE tablename='" & NT.CONVAP(tablename) & "' and fieldname='" & NT.CONVAP(fieldname) & "'")
            If rstp.Rows.Count > 0 Then
                'prendo lo style 
                Dim param As System.Collections.Generic.Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, Object))(rstp.Rows(0)("param"))
                param("ntab") = totablename
                Dim jsonS As String = Newtonsoft.Json.JsonConvert.SerializeObject(param)
                Dim Interrogazione As String = "UPDATE so_fields SET tid=" & NT.NTID() & ","
                Interrogazione += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                Interrogazione += "[param]='" & NT.CONVAP(jsonS) & "' WHERE gguid='" & rstp.Rows(0)("gguid") & "'"

                If Sistema.EseguiSQL(Interrogazione, Errore, "239", False) = False Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns a DataField around a new, empty CCampoControllo, which has no control attached.
        ''' </summary>
        Public Function newdatafield() As DataField
            Dim field As New DataField With {.Campo = New CDati.CCampoControllo}
            Return field
        End Function

        ''' <summary>
        ''' Sets the viewcolumn flag on every so_fields row for that table and field in one UPDATE,
        ''' with no prior read. Returns False only when the update fails.
        ''' </summary>
        Public Function viewcolumn(tablename As String, fieldname As String, value As Boolean) As Boolean
            Dim Interrogazione As String = "UPDATE so_fields SET tid=" & NT.NTID() & ","
            Interrogazione += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
            Interrogazione += "viewcolumn=" & NT.CONVBO(value) & " WHERE tablename='" & NT.CONVAP(tablename) & "' and fieldname='" & NT.CONVAP(fieldname) & "'"

            If Sistema.EseguiSQL(Interrogazione, Errore, "237", False) = False Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Passes sql to DB.EliminaDefinitivamenteDaSQL with NT.Sistema. An exception becomes E102L
        ''' in Errore and a return of False, which errorn, and so Esegui, also sees.
        ''' </summary>
        Public Function deletedatarowsql(sql As String) As Boolean
            Errore.Reset()

            Try

                Return DB.EliminaDefinitivamenteDaSQL(NT.Sistema, sql, Errore)

            Catch ex As Exception

                Errore.CodiceErrore = "E102L"
                Errore.MessaggioErrore = ex.Message

                Return False

            End Try
        End Function

        ''' <summary>
        ''' A request with nothing to delete counts as success. A Nothing wrapper, a wrapper without
        ''' Riga, an empty gguid or a gguid exactly six characters long returns True without
        ''' touching the database. Otherwise the row is deleted by tablename and gguid through
        ''' DB.EliminaDefinitivamente. An exception gives E101L and False.
        ''' </summary>
        Public Function deletedatarow(row As DataRow) As Boolean
            Errore.Reset()
            Try

                If IsNothing(row) Then Return True
                If IsNothing(row.Riga) Then Return True
                If row.Riga("gguid") = "" Or Len(row.Riga("gguid")) = 6 Then Return True
                Return DB.EliminaDefinitivamente(NT.Sistema, row.tablename, row.Riga("gguid"), Errore)

            Catch ex As Exception

                Errore.CodiceErrore = "E101L"
                Errore.MessaggioErrore = ex.Message

                Return False

            End Try
        End Function

        ''' <summary>
        ''' Creates an unsaved row for tablename from the columns returned by a query on gguid 'X',
        ''' plus the NN (Boolean) and CC (Int32) columns added here. utc, tidc, NN and CC are filled
        ''' in, but no gguid is assigned, unlike adddatarow in the table wrappers. tablename is set
        ''' so that DataRow.save can store the row.
        ''' </summary>
        Public Function newdatarow(tablename As String) As DataRow
            Dim ograndom As String = Guid.NewGuid().ToString
            Dim Tabella As System.Data.DataTable = Sistema.Tabella("SELECT * FROM " & tablename & " WHERE gguid='X'")
            Dim NewColumn As New DataColumn
            NewColumn.ColumnName = "NN"
            NewColumn.DataType = System.Type.GetType("System.Boolean")
            Tabella.Columns.Add(NewColumn)

            NewColumn = New DataColumn
            NewColumn.ColumnName = "CC"
            NewColumn.DataType = System.Type.GetType("System.Int32")
            Tabella.Columns.Add(NewColumn)

            Dim dr As New DataRow
            dr.Riga = DB.AggiungiRigaVuota(Sistema, Tabella, Errore)
            If dr.Riga.Table.Columns.Contains("utc") Then dr.Riga("utc") = Sistema.NomeUtente
            If dr.Riga.Table.Columns.Contains("tidc") Then dr.Riga("tidc") = NT.NTID()
            dr.Riga("NN") = True
            dr.Riga("CC") = 0
            dr.tablename = tablename
            Return dr
        End Function

        ''' <summary>
        ''' Sets TACC in the table's param JSON in so_tables to NT.CONVBO(value), adding the key
        ''' when it is missing. A row whose param parses to Nothing is left unchanged.
        ''' </summary>
        Public Sub accessorytable(tablename As String, value As Boolean)
            Dim dt As System.Data.DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE tablename='" & NT.CONVAP(tablename) & "'")
            If dt.Rows.Count > 0 Then
                Dim dtr As System.Data.DataRow = dt.Rows(0)
                Dim jsonr As System.Collections.Generic.Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, Object))(dtr("param"))
                If IsNothing(jsonr) = False Then
                    If jsonr.ContainsKey("TACC") = True Then
                        jsonr.Item("TACC") = NT.CONVBO(value)
                    Else
                        jsonr.Add("TACC", NT.CONVBO(value))
                    End If

                    Dim js As String = Newtonsoft.Json.JsonConvert.SerializeObject(jsonr)

                    Dim Interrogazione As String = "UPDATE so_tables SET tid=" & NT.NTID() & ","
                    Interrogazione += "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                    Interrogazione += "[param]='" & NT.CONVAP(js) & "' WHERE gguid='" & dtr("gguid") & "'"
                    Sistema.EseguiSQL(Interrogazione, Errore, "238", False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Creates the table only when DB.EsisteTabella reports it absent. Repeating the call
        ''' returns True without creating it again.
        ''' </summary>
        Public Function createtable(tablename As String) As Boolean
            If DB.EsisteTabella(tablename, Sistema) = False Then
                If DB.CreaTabella(tablename, Sistema, Errore, False) = False Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns True without changes when the field already exists. A new field gets fieldlabel
        ''' as both of its labels and is not shown as a column. A widthtype outside 1 to 3 is
        ''' replaced by 1; for example, 5 becomes 1. Returns False when DB.SalvaCampo fails.
        ''' </summary>
        Public Function createfield(tablename As String, fieldname As String, fieldlabel As String, fieldtype As Integer, widthtype As Integer, panelname As String, editable As Integer, displayable As Integer) As Boolean
            If DB.EsisteCampo(tablename, fieldname, Sistema) = False Then
                Dim nuovoc As New CDati.CCampo
                nuovoc.NomeCampo = fieldname
                nuovoc.TipoCampo = fieldtype
                nuovoc.NomeTabella = tablename
                nuovoc.Visualizzabile = displayable
                nuovoc.Editabile = editable
                nuovoc.Pannello = panelname
                nuovoc.EtichettaCampo = fieldlabel
                nuovoc.EtichettaCampo2 = fieldlabel
                nuovoc.VisualizzaColonna = False
                If widthtype <> 1 And widthtype <> 2 And widthtype <> 3 Then widthtype = 1
                nuovoc.Larghezza = widthtype
                If DB.SalvaCampo(nuovoc, Sistema, Errore, True, False) = False Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns True for DBNull and also when the check itself throws. Nothing gives False.
        ''' </summary>
        Public Function dbnull(value As Object) As Boolean
            Try
                If IsDBNull(value) = True Then Return True
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Function

        ''' <summary>
        ''' Returns an empty string while Sistema is Nothing.
        ''' </summary>
        Public ReadOnly Property name As String
            Get
                If IsNothing(Sistema) = False Then Return Sistema.NomeSistema
                Return ""
            End Get
        End Property

        Public Function fieldexist(tablename As String, fieldname As String) As Boolean
            Return DB.EsisteCampo(tablename, fieldname, Sistema)
        End Function

        Public Function tableexist(tablename As String) As Boolean
            Return DB.EsisteTabella(tablename, Sistema)
        End Function

        ''' <summary>
        ''' Runs sql through Sistema.Tabella and then checks Sistema.ErroreTabella. A non-empty
        ''' error is appended after "!! " to the script console, written to the error log and turned
        ''' into a return of Nothing. Otherwise the result is wrapped in the script DataTable type.
        ''' </summary>
        Public Function getsql(sql As String) As DataTable
            Dim Tabella As System.Data.DataTable = Sistema.Tabella(sql)
            If Sistema.ErroreTabella <> "" Then
                If IsNothing(LUA.GestoreOutput.Testo) = False Then LUA.GestoreOutput.Testo.Text = LUA.GestoreOutput.Testo.Text & vbCrLf & "!! " & Sistema.ErroreTabella
                ScriviErrorLog(Sistema.ErroreTabella)
                Return Nothing
            End If
            Return New DataTable With {.Tabella = Tabella}
        End Function

        ''' <summary>
        ''' Runs sql with EseguiSQL. On failure the error goes to errorn, the console and the log.
        ''' errorn reads the same Errore that Esegui checks after the script. A failure that leaves
        ''' a code other than E000 or empty therefore makes Esegui return False unless the script
        ''' resets errorcode.
        ''' </summary>
        Public Function setsql(sql As String) As Boolean
            Dim ok As Boolean = Sistema.EseguiSQL(sql, Errore, "242", False)
            If ok = False Then
                LUA.GestoreErrore.errorcode = Errore.CodiceErrore
                LUA.GestoreErrore.errormessage = Errore.MessaggioErrore
                If IsNothing(LUA.GestoreOutput.Testo) = False Then LUA.GestoreOutput.Testo.Text = LUA.GestoreOutput.Testo.Text & vbCrLf & "!! " & Errore.MessaggioErrore
                ScriviErrorLog(Errore.MessaggioErrore)
            End If
            Return ok
        End Function

    End Class

    ''' <summary>
    ''' String, date and dialog helpers for scripts. Dates are handled as Double seconds counted
    ''' from Inizio, the epoch. Each date method converts to a DateTime with AddSeconds, works on
    ''' that value and converts back with DateDiff against the same epoch.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class Utility

        ''' <summary>
        ''' Percent-encodes the text with Uri.EscapeDataString; for example, "a b&amp;c" becomes
        ''' "a%20b%26c".
        ''' </summary>
        Public Function urlencode(value As String) As String
            Return System.Uri.EscapeDataString(value)
        End Function

        ''' <summary>
        ''' Collects distinct match texts. After each non-empty match, every occurrence of that text
        ''' is removed from the working copy, and matching starts again from the beginning. For
        ''' example, pattern \d+ on "a12b12c3" finds 12, leaves "abc3", then finds 3, giving 12 and
        ''' 3. An empty value returns an empty list.
        ''' </summary>
        Public Function regex(expression As String, value As String) As List(Of String)
            Dim lista As New List(Of String)
            If value = "" Then Return lista
            Dim cleanvalue As String = value
            Dim exp As New System.Text.RegularExpressions.Regex(expression)
            Dim m As System.Text.RegularExpressions.Match = exp.Match(cleanvalue)
            Do While m.Success
                ' An empty match moves on with NextMatch instead of removing text, since removing
                ' an empty string would leave the working copy as it was.
                If m.Value = "" Then
                    m = m.NextMatch()
                    Continue Do
                End If
                If lista.Contains(m.Value) = False Then lista.Add(m.Value)
                cleanvalue = Replace(cleanvalue, m.Value, "")
                m = exp.Match(cleanvalue)
            Loop
            Return lista
        End Function

        Public Function stringtrim(expressions As String) As String
            Return Trim(expressions)
        End Function

        Public Function stringreplace(expression As String, find As String, replacement As String) As String
            Return Replace(expression, find, replacement)
        End Function

        Public Function stringwithspace(value As String, space As Integer) As String
            Return NT.StringaConSpazi(value, space)
        End Function


        Public Function convi(value As Single) As String
            Return NT.CONVI(value)
        End Function

        ''' <summary>
        ''' Doubles each apostrophe; for example, "l'auto" becomes "l''auto".
        ''' </summary>
        Public Function convap(value As String) As String
            Return Replace(value, "'", "''")
        End Function

        Public Function isnum(value As Object) As Boolean
            Return IsNumeric(value)
        End Function

        ''' <summary>
        ''' Formats with the current culture, then strips the group separator and turns the decimal
        ''' separator into a dot. For example, with two decimals, 1234.5 gives "1.234,50" under an
        ''' Italian culture, then "1234,50", then "1234.50". Under an English culture, "1,234.50"
        ''' ends the same way.
        ''' </summary>
        Public Function formatnum(number As Double, numberdecimal As Integer) As String
            Return Replace(Replace(FormatNumber(number, numberdecimal), System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, ""), System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ".")
        End Function

        ''' <summary>
        ''' formato is a Visual Basic Format pattern; for example, "HH:mm" applied to 3600 gives
        ''' "01:00".
        ''' </summary>
        Public Function formatdate(timestamp As Double, formato As String) As String
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return Format(ConvertedData, formato)
        End Function

        ''' <summary>
        ''' The parameters are untyped and converted with CInt. For example, year 1970, month 1, day
        ''' 1 at hour 1 returns 3600, and an invalid combination such as month 13 throws.
        ''' </summary>
        Public Function createdate(years, months, days, hours, minutes, seconds) As Double
            Dim temp As New DateTime(CInt(years), CInt(months), CInt(days), CInt(hours), CInt(minutes), CInt(seconds))
            Return DateDiff(DateInterval.Second, #1/1/1970#, temp)
        End Function

        ''' <summary>
        ''' dateadddays and the other dateadd helpers shift the value by number units and return new
        ''' seconds. For example, dateadddays(0, 1.5) gives 129600.
        ''' </summary>
        Public Function dateadddays(timestamp As Double, number As Double) As Double
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            ConvertedData = ConvertedData.AddDays(number)
            Return DateDiff(DateInterval.Second, #1/1/1970#, ConvertedData)
        End Function

        ''' <summary>
        ''' Returns whole minutes between two second counts; for example, 0 and 3600 give 60. A
        ''' start later than the end gives a negative result.
        ''' </summary>
        Public Function datediffminutes(startdate As Double, enddate As Double) As Single
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim Inizio1 As DateTime = Inizio.AddSeconds(startdate)
            Dim Inizio2 As DateTime = Inizio.AddSeconds(enddate)
            Return DateDiff(DateInterval.Minute, Inizio1, Inizio2)
        End Function


        ''' <summary>
        ''' AddMonths takes an Integer, so number is rounded to whole months. The day is clamped to
        ''' the target month's length, so the 31st plus one month in a 30-day month lands on the
        ''' 30th. AddYears in dateaddyears does the same with years.
        ''' </summary>
        Public Function dateaddmonths(timestamp As Double, number As Double) As Double
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            ConvertedData = ConvertedData.AddMonths(number)
            Return DateDiff(DateInterval.Second, #1/1/1970#, ConvertedData)
        End Function

        Public Function dateaddyears(timestamp As Double, number As Double) As Double
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            ConvertedData = ConvertedData.AddYears(number)
            Return DateDiff(DateInterval.Second, #1/1/1970#, ConvertedData)
        End Function

        Public Function dateaddhours(timestamp As Double, number As Double) As Double
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            ConvertedData = ConvertedData.AddHours(number)
            Return DateDiff(DateInterval.Second, #1/1/1970#, ConvertedData)
        End Function

        Public Function dateaddminutes(timestamp As Double, number As Double) As Double
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            ConvertedData = ConvertedData.AddMinutes(number)
            Return DateDiff(DateInterval.Second, #1/1/1970#, ConvertedData)
        End Function

        Public Function dateaddseconds(timestamp As Double, number As Double) As Double
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            ConvertedData = ConvertedData.AddSeconds(number)
            Return DateDiff(DateInterval.Second, #1/1/1970#, ConvertedData)
        End Function


        ''' <summary>
        ''' The component getters share one conversion. For example, 90061 seconds is one day, one
        ''' hour, one minute and one second after the epoch, so datesecond, dateminute and datehour
        ''' give 1 and dateday gives 2.
        ''' </summary>
        Public Function datesecond(timestamp As Double) As Integer
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return ConvertedData.Second
        End Function

        Public Function dateminute(timestamp As Double) As Integer
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return ConvertedData.Minute
        End Function

        Public Function datehour(timestamp As Double) As Integer
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return ConvertedData.Hour
        End Function

        Public Function dateday(timestamp As Double) As Integer
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return ConvertedData.Day
        End Function

        Public Function datemonth(timestamp As Double) As Integer
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return ConvertedData.Month
        End Function

        Public Function dateyear(timestamp As Double) As Integer
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return ConvertedData.Year
        End Function

        ''' <summary>
        ''' Returns the short date in the current culture's pattern.
        ''' </summary>
        Public Function datetostring(timestamp As Double) As String
            Dim CDataRecuperata As Double = timestamp
            Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim ConvertedData As DateTime = Inizio.AddSeconds(CDataRecuperata)
            Return ConvertedData.ToShortDateString
        End Function

        ''' <summary>
        ''' Returns an empty string unless NT.SuperU is set, and otherwise the result of NT.CRIPTA.
        ''' decrypt applies the same condition to NT.DECRIPTA.
        ''' </summary>
        Public Function crypt(stringa As String) As String
            If (Not NT.SuperU) Then
                Return ""
            End If
            Return NT.CRIPTA(stringa, "")
        End Function

        Public Function decrypt(stringa As String) As String
            If (Not NT.SuperU) Then
                Return ""
            End If
            Return NT.DECRIPTA(stringa, "")
        End Function

        ''' <summary>
        ''' The local clock time is converted as it stands, giving wall-clock seconds from the
        ''' epoch. This matches how the getvalue methods convert stored dates.
        ''' </summary>
        Public Function getnow() As Double
            Dim dt As Date = Now()
            dt.IsDaylightSavingTime()
            Return DateDiff(DateInterval.Second, #1/1/1970#, dt)
        End Function

        ''' <summary>
        ''' Converts the result of NT.NumToTid to seconds, first taking one hour off when that date
        ''' falls within daylight saving time. getnow, by contrast, converts the clock time
        ''' unchanged.
        ''' </summary>
        Public Function tidtotimestamp(value As Double) As Double
            Dim dt As Date = NT.NumToTid(value)
            If dt.IsDaylightSavingTime Then dt = DateAdd(DateInterval.Hour, -1, dt)
            Return DateDiff(DateInterval.Second, #1/1/1970#, dt)
        End Function

        Public Function tid() As Double
            Return NT.NTID()
        End Function

        ''' <summary>
        ''' Returns a new Guid in its default text form: 36 characters with hyphens.
        ''' </summary>
        Public Function gguid() As String
            Return Guid.NewGuid().ToString
        End Function

        ''' <summary>
        ''' Returns the chosen path, or an empty string when the dialog is cancelled or no name is
        ''' given. filter uses the standard "Text|*.txt" form.
        ''' </summary>
        Public Function savefiledialog(title As String, filter As String, filename As String) As String
            Dim SFD As New SaveFileDialog()
            SFD.Filter = filter
            SFD.Title = title
            SFD.CheckPathExists = True
            SFD.FileName = filename
            Dim res As DialogResult = SFD.ShowDialog()
            If SFD.FileName = "" Or res <> Windows.Forms.DialogResult.OK Then
                Return ""
            Else
                Return SFD.FileName
            End If
        End Function

        ''' <summary>
        ''' Returns the selected folder, or an empty string for any result other than OK.
        ''' </summary>
        Public Function openfolderdialog() As String
            Dim FBD As New FolderBrowserDialog
            If FBD.ShowDialog() = DialogResult.OK Then
                Return FBD.SelectedPath
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Mirrors savefiledialog for opening a file: it returns an empty string on cancel or when
        ''' no name is given.
        ''' </summary>
        Public Function openfiledialog(title As String, filter As String, filename As String) As String
            Dim OFD As New OpenFileDialog
            OFD.Filter = filter
            OFD.Title = title
            OFD.CheckPathExists = True
            OFD.FileName = filename
            Dim res As DialogResult = OFD.ShowDialog()
            If OFD.FileName = "" Or res <> Windows.Forms.DialogResult.OK Then
                Return ""
            Else
                Return OFD.FileName
            End If
        End Function

    End Class

    ''' <summary>
    ''' The script console. print appends lines to the memo in _Testo and clear empties it. With no
    ''' memo attached, both do nothing.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class Output
        Public _Testo As DevExpress.XtraEditors.MemoEdit = Nothing

        ''' <summary>
        ''' Setting the memo here also sets the global LUA's TestoConsole. Messages routed by
        ''' VisualizzaErrore and its siblings then land in the same memo when FM is Nothing.
        ''' </summary>
        Public Property Testo() As DevExpress.XtraEditors.MemoEdit
            Get
                Return _Testo
            End Get
            Set(value As DevExpress.XtraEditors.MemoEdit)
                _Testo = value
                LUA.TestoConsole = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing prints as NIL, and other values use ToString. A Lua number arrives as a Double
        ''' and prints in the current culture, so 2.5 may print as 2,5.
        ''' </summary>
        Public Sub print(stringa As Object)
            If IsNothing(_Testo) = False Then
                If IsNothing(stringa) = True Then stringa = "NIL"
                _Testo.Text = _Testo.Text & stringa.ToString & vbCrLf
                _Testo.SelectionStart = _Testo.Text.Length
                _Testo.ScrollToCaret()
            End If
        End Sub

        Public Sub clear()
            If IsNothing(_Testo) = False Then
                _Testo.Text = ""
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The script's view of one field and its control. Campo is set by the code that fires the
    ''' event or by DataBase.newdatafield.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class DataField
        Public Campo As CDati.CCampoControllo = Nothing

        ''' <summary>
        ''' Returns the field's TipoCampo as its integer value.
        ''' </summary>
        Public Function type() As Integer
            Return CType(Campo.TipoCampo, CDati.TipoCampo)
        End Function

        Public Function name() As String
            Return Campo.NomeCampo
        End Function

        Public Sub focus()
            If IsNothing(Campo.Controllo) = False Then
                Campo.Controllo.ImpostaFocus()
            End If
        End Sub

        ''' <summary>
        ''' Without Campo, the result is an empty string rather than nil. A Data field gives seconds
        ''' from the epoch, or Nothing. Other fields return ValoreCampo as stored.
        ''' </summary>
        Public Function getvalue() As Object
            If IsNothing(Campo) Then
                Return ""
            Else
                If Campo.TipoCampo = CDati.TipoCampo.Data Then
                    If IsNothing(Campo.ValoreCampo) = False Then
                        Dim dt As Date = CDate(Campo.ValoreCampo)
                        dt.IsDaylightSavingTime()
                        Return DateDiff(DateInterval.Second, #1/1/1970#, dt)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Campo.ValoreCampo
                End If
            End If
        End Function

        ''' <summary>
        ''' A Data field takes seconds from the epoch, while Nothing passes through unchanged. The
        ''' value is stored in ValoreCampo and pushed to the bound control. Unlike
        ''' DataView.setvalue, no CambioValoreCampo call follows.
        ''' </summary>
        Public Sub setvalue(value As Object)
            If IsNothing(Campo) = False Then
                Dim val As Object = value
                If Campo.TipoCampo = CDati.TipoCampo.Data AndAlso Not IsNothing(value) Then
                    Dim CDataRecuperata As Double = CDbl(value)
                    Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                    val = Inizio.AddSeconds(CDataRecuperata)
                End If
                Campo.ValoreCampo = val
                If IsNothing(Campo.Controllo) = False Then
                    Campo.Controllo(False) = val
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The script's view of one System.Data.DataRow, plus the table name used when saving it. The
    ''' wrapper keeps a reference, not a copy, so edits go straight into the row's DataTable.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class DataRow
        Public Riga As System.Data.DataRow = Nothing
        Private _tablename As String = ""
        Public Property tablename As String
            Get
                Return _tablename
            End Get
            Set(value As String)
                _tablename = value
            End Set
        End Property

        ''' <summary>
        ''' An unknown column prints a message naming the column and the table, and returns an empty
        ''' string, unlike DataView.getvalue, which returns Nothing. A DateTime column becomes
        ''' seconds from the epoch, and DBNull in it becomes Nothing. Other columns return the
        ''' stored object, so DBNull in a non-date column reaches the script as it is.
        ''' </summary>
        Public Function getvalue(columnname As String) As Object
            If Riga.Table.Columns.Contains(columnname) Then
                If Riga.Table.Columns.Item(columnname).DataType = System.Type.GetType("System.DateTime") Then
                    If IsDBNull(Riga(columnname)) = False Then
                        Dim DValue As Date = CDate(Riga(columnname))
                        DValue.IsDaylightSavingTime()
                        Return DateDiff(DateInterval.Second, #1/1/1970#, DValue)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Riga(columnname)
                End If
            Else
                LUA.GestoreOutput.print("** THE COLUMN " + columnname + " IN TABLE " & _tablename & " DOES NOT EXIST")
                Return ""
            End If
        End Function

        ''' <summary>
        ''' A DateTime column takes seconds from the epoch, and Nothing stores DBNull. When the
        ''' table has an NN column, it is set to True after every write. An unknown column is
        ''' ignored without any message.
        ''' </summary>
        Public Sub setvalue(columnname As String, value As Object)
            If Riga.Table.Columns.Contains(columnname) Then
                Dim val As Object = value
                If Riga.Table.Columns.Item(columnname).DataType = System.Type.GetType("System.DateTime") Then
                    If IsNothing(value) = False Then
                        Dim CDataRecuperata As Double = CDbl(value)
                        Dim Inizio As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                        val = Inizio.AddSeconds(CDataRecuperata)
                        Riga(columnname) = val
                    Else
                        Riga(columnname) = DBNull.Value
                    End If
                Else
                    Riga(columnname) = val
                End If
                If Riga.Table.Columns.Contains("NN") Then Riga("NN") = True
            End If

        End Sub

        ''' <summary>
        ''' Returns False without saving when tablename is empty. Otherwise it sets NN when that
        ''' column exists and returns the result of DB.SalvaDatiRiga.
        ''' </summary>
        Public Function save() As Boolean
            If tablename = "" Then
                Return False
            Else
                If Riga.Table.Columns.Contains("NN") Then Riga("NN") = True
                If DB.SalvaDatiRiga(tablename, Riga, NT.Sistema, Errore) = False Then
                    Return False
                Else
                    Return True
                End If
            End If
        End Function

    End Class

    ''' <summary>
    ''' Wraps a System.IO.FileInfo created by Program.newfileinfo, which returns Nothing for a
    ''' missing path.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class FileInfo
        Public [file] As System.IO.FileInfo = Nothing

        ''' <summary>
        ''' Returns the file's length in bytes.
        ''' </summary>
        Public Function dimension() As Long
            Return file.Length
        End Function

        Public Function name() As String
            Return file.Name
        End Function

        ''' <summary>
        ''' Builds a zip archive in memory with DotNetZip, holding this one file, and returns the
        ''' archive's bytes as Base64. Nothing is written to disk. FlattenFoldersOnExtract only
        ''' applies when the archive is extracted.
        ''' </summary>
        Public Function convertfiletobase64zip() As String
            ''This converts the file to a zip, to base 64 data.
            Using zf As New Ionic.Zip.ZipFile
                zf.FlattenFoldersOnExtract = True
                zf.AddFile(file.FullName)
                Using zippedFileStream As New System.IO.MemoryStream()
                    zf.Save(zippedFileStream)
                    Return Convert.ToBase64String(zippedFileStream.ToArray())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Reads the whole file into memory and returns it as Base64, without compressing it.
        ''' </summary>
        Public Function convertfiletobase64() As String
            Return Convert.ToBase64String(System.IO.File.ReadAllBytes(file.FullName))
        End Function

    End Class

    ''' <summary>
    ''' Application-level services for scripts: messages, geocoding, user and database lists, files,
    ''' XML documents, data forms and opening records.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class Program
        Public Sub forcesync()
            DB.DASINCRONIZZARE = True
            FM.SincronizzaSilenzioso()
            Return
        End Sub

        ''' <summary>
        ''' Returns the formatted text of each result from CSincro.RecuperaGPSReverse for the
        ''' coordinates, or an empty list when that call gives Nothing.
        ''' </summary>
        Public Function geocodingreverse(lat As Double, lng As Double) As List(Of String)
            Dim lista As New List(Of String)
            Dim ritorno = New CSincro().RecuperaGPSReverse(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, lat, lng, Errore)
            If IsNothing(ritorno) = False Then
                For Each record1 As JObject In ritorno
                    lista.Add(record1("formatted").ToString)
                Next
                Return lista
            End If
            Return lista
        End Function

        ''' <summary>
        ''' Each result becomes a three-element list: the formatted address text, then latitude and
        ''' longitude as Double. A reply of Nothing gives an empty list.
        ''' </summary>
        Public Function geocoding(address As String) As List(Of List(Of Object))
            Dim lista As New List(Of List(Of Object))
            Dim ritorno = New CSincro().RecuperaGPS(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, address, Errore)
            If IsNothing(ritorno) = False Then
                For Each record1 As JObject In ritorno
                    Dim record As New List(Of Object)
                    record.Add(record1("formatted").ToString)
                    record.Add(CDbl(record1("location")("lat")))
                    record.Add(CDbl(record1("location")("lng")))
                    lista.Add(record)
                Next
                Return lista
            End If
            Return lista
        End Function

        Public Function geolocation() As List(Of Double)
            Return New List(Of Double) From {0.0, 0.0, 0}
        End Function

        Public Sub showwarning(message As String)
            LUA.VisualizzaWarning(message)
        End Sub

        Public Sub showconfirm(message As String)
            LUA.VisualizzaConferma(message)
        End Sub

        Public Sub showerror(message As String)
            LUA.VisualizzaErrore(message)
        End Sub

        ''' <summary>
        ''' Asks FM to refresh the section for tablename. It does nothing when FM is Nothing.
        ''' </summary>
        Public Sub refreshsection(tablename As String)
            If IsNothing(FM) = False Then
                FM.ForzaAggiornaAnagrafica(tablename, Errore)
            End If
            Return
        End Sub

        Public Function type() As Integer
            '1=CPocketSell
            Return 1
        End Function

        ''' <summary>
        ''' Returns Nothing for a path that does not exist, so scripts should test the result before
        ''' using it.
        ''' </summary>
        Public Function newfileinfo(pathfile As String) As FileInfo
            If System.IO.File.Exists(pathfile) = False Then Return Nothing
            Return New FileInfo With {.file = New System.IO.FileInfo(pathfile)}
        End Function

        ''' <summary>
        ''' Opens a record through FM.AggiungiDettaglioMobile with tablename and gguid, wraps it,
        ''' and assigns gguid through the wrapper. It then passes the Dettaglio to the second
        ''' AggiungiDettaglioMobile overload. Returns Nothing when FM is Nothing or when the first
        ''' call gives Nothing.
        ''' </summary>
        Public Function newdataview(tablename As String, gguid As String) As DataView
            If IsNothing(FM) Then Return Nothing
            Dim Dettaglio As IDettaglio = FM.AggiungiDettaglioMobile(tablename, gguid, Errore)
            If IsNothing(Dettaglio) Then Return Nothing
            Dim Vistadati As New CLUA.DataView()
            Vistadati.Dettaglio = Dettaglio
            Vistadati.gguid = gguid
            FM.AggiungiDettaglioMobile(Dettaglio, Errore)
            Return Vistadati
        End Function

        ''' <summary>
        ''' Returns an empty DataForm. Its dialog is not created until the first field is added or
        ''' show is called.
        ''' </summary>
        Public Function newdataform() As DataForm
            Return New DataForm()
        End Function

        ''' <summary>
        ''' Asks for an .xml file and loads it through the path overload. A cancelled dialog or an
        ''' empty name returns Nothing.
        ''' </summary>
        Public Function loadxmldocument() As XMLDocument
            Dim OFD As New OpenFileDialog
            OFD.Filter = "XML document (*.xml)|*.xml"
            OFD.Title = "xml document"
            OFD.CheckPathExists = True
            Dim res As DialogResult = OFD.ShowDialog()
            If OFD.FileName = "" Or res <> Windows.Forms.DialogResult.OK Then
                Return Nothing
            Else
                Return loadxmldocument(OFD.FileName)
            End If
        End Function

        ''' <summary>
        ''' XmlDocument.Load parses the whole file. A missing file or malformed XML throws out of
        ''' the call, and Esegui then reports the failure.
        ''' </summary>
        Public Function loadxmldocument(path As String) As XMLDocument
            Dim xmldoc As New XMLDocument
            xmldoc.Documento = New Xml.XmlDocument
            xmldoc.Documento.Load(path)
            Return xmldoc
        End Function

        Public Function newxmldocument(typedocument, hrefdocument) As XMLDocument
            Dim xmldoc As New XMLDocument
            xmldoc.Documento = New Xml.XmlDocument
            Dim xmldecl As Xml.XmlDeclaration = xmldoc.Documento.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
            xmldoc.Documento.AppendChild(xmldecl)
            Return xmldoc
        End Function

        ''' <summary>
        ''' Starts a document that holds only an XML declaration for version 1.0 with UTF-8 encoding
        ''' and no standalone attribute. The root element is added afterwards with appendchild.
        ''' </summary>
        Public Function newxmldocument() As XMLDocument
            Dim xmldoc As New XMLDocument
            xmldoc.Documento = New Xml.XmlDocument
            Dim xmldecl As Xml.XmlDeclaration = xmldoc.Documento.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
            xmldoc.Documento.AppendChild(xmldecl)
            Return xmldoc
        End Function

        ''' <summary>
        ''' The text must parse as an absolute Uri, after which Process.Start hands AbsoluteUri to
        ''' the system. Any failure, in parsing or in launching, is swallowed, so the script carries
        ''' on.
        ''' </summary>
        Public Sub openurl(url As String)
            Try
                Dim uriName As New Uri(url)
                System.Diagnostics.Process.Start(uriName.AbsoluteUri)
            Catch ex As Exception

            End Try
        End Sub

        Public Function usertoken() As String
            Return NT.AccountMCP(NT.AccountAttuale).TokenAccount
        End Function

        Public Function useradmin() As Boolean
            Return NT.Sistema.Amministratore
        End Function

        Public Function getusername() As String
            Return NT.Sistema.NomeUtente
        End Function

        Public Function getuserid() As Integer
            Return NT.Sistema.IDUtente
        End Function

        ''' <summary>
        ''' Returns the user names from so_users rows with eli = 0, in the order the query returns
        ''' them.
        ''' </summary>
        Public Function listglobalusers() As List(Of String)
            Dim lista As New List(Of String)

            Dim Result As System.Data.DataTable = NT.Sistema.Tabella("SELECT * FROM so_users WHERE eli=0")
            For Each RigaR As System.Data.DataRow In Result.Rows
                lista.Add(RigaR("username"))
            Next
            Return lista
        End Function

        ''' <summary>
        ''' Does the same as listglobalusers, but reads so_localusers.
        ''' </summary>
        Public Function listlocalusers() As List(Of String)
            Dim lista As New List(Of String)

            Dim Result As System.Data.DataTable = NT.Sistema.Tabella("SELECT * FROM so_localusers WHERE eli=0")
            For Each RigaR As System.Data.DataRow In Result.Rows
                lista.Add(RigaR("username"))
            Next
            Return lista
        End Function

        ''' <summary>
        ''' Both database lists walk the same Sistemi collection, so index i in listnamedatabases
        ''' and in listpathdatabases refers to the same database.
        ''' </summary>
        Public Function listnamedatabases() As List(Of String)
            Dim lista As New List(Of String)
            For Each S1 As CSistema In NT.AccountMCP(NT.AccountAttuale).Sistemi
                lista.Add(S1.NomeSistema)
            Next
            Return lista
        End Function

        Public Function listpathdatabases() As List(Of String)
            Dim lista As New List(Of String)
            For Each S1 As CSistema In NT.AccountMCP(NT.AccountAttuale).Sistemi
                lista.Add(S1.PercorsoDataBase)
            Next
            Return lista
        End Function

    End Class

    ''' <summary>
    ''' The script's view of a record's sub-table, a CTabella: its grid, its rows, and messages
    ''' through its Dettaglio. Tabella is set by DataView.getatable or by the code that fires the
    ''' event.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class TableView
        Public Tabella As CTabella = Nothing

        Public Function tablename() As String
            Return Tabella.NomeTabella
        End Function

        ''' <summary>
        ''' Returns a new DataView wrapper on each call, or Nothing when the sub-table has no owning
        ''' record.
        ''' </summary>
        Public Function dataview() As DataView
            If IsNothing(Tabella.Dettaglio) = False Then
                Return New CLUA.DataView With {.Dettaglio = Tabella.Dettaglio}
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Messages go to the owning record when there is one, and otherwise to FM. showerror and
        ''' showwarning follow the same rule.
        ''' </summary>
        Public Sub showconfirm(message As String)
            If IsNothing(Tabella.Dettaglio) = False Then
                Tabella.Dettaglio.VisualizzaConferma(message)
            Else
                FM.VisualizzaConferma(message)
            End If
        End Sub
        Public Sub showerror(message As String)
            If IsNothing(Tabella.Dettaglio) = False Then
                Tabella.Dettaglio.VisualizzaErrore(message)
            Else
                FM.VisualizzaErrore(message)
            End If
        End Sub

        Public Sub showwarning(message As String)
            If IsNothing(Tabella.Dettaglio) = False Then
                Tabella.Dettaglio.VisualizzaWarning(message)
            Else
                FM.VisualizzaWarning(message)
            End If
        End Sub

        ''' <summary>
        ''' Reassigning the grid's DataSource to itself between BeginDataUpdate and EndDataUpdate
        ''' makes the grid reload from the data after script edits. The table's expressions are then
        ''' recalculated with the shared Errore.
        ''' </summary>
        Public Sub update()
            If IsNothing(Tabella) = False Then
                Tabella.VistaGriglia.BeginDataUpdate()
                Tabella.Griglia.DataSource = Tabella.Griglia.DataSource
                Tabella.VistaGriglia.EndDataUpdate()
                Tabella.ForzaRicalcoloEspressioni(Errore)
            End If

        End Sub

        ''' <summary>
        ''' Counts the rows of TabellaDati that are not marked Deleted. The count is an Integer
        ''' returned as a Single.
        ''' </summary>
        Public Function countrows() As Single
            If IsNothing(Tabella) Then
                Return 0
            Else
                Dim count As Integer = 0
                For Each ritem As System.Data.DataRow In Tabella.TabellaDati.Rows
                    If ritem.RowState <> DataRowState.Deleted Then
                        count += 1
                    End If
                Next
                Return count
            End If
        End Function

        ''' <summary>
        ''' Unlike ReportTable.getrows, this does not close an open editor first. Each wrapper's
        ''' tablename comes from TabellaDati.TableName, while adddatarow uses NomeTabella.
        ''' </summary>
        Public Function getrows() As List(Of DataRow)
            Dim lista As New List(Of DataRow)
            If IsNothing(Tabella) = False Then
                For Each ritem As System.Data.DataRow In Tabella.TabellaDati.Rows
                    If ritem.RowState <> DataRowState.Deleted Then
                        Dim dr As New DataRow
                        dr.tablename = Tabella.TabellaDati.TableName
                        dr.Riga = ritem
                        lista.Add(dr)
                    End If
                Next
            End If
            Return lista
        End Function

        ''' <summary>
        ''' Before removing the row, a copy of its values made with NewRow and ItemArray is added to
        ''' RigheEliminate, but only when the row has a gguid longer than six characters. Rows
        ''' without such a gguid, or in a table without a gguid column, are only removed from
        ''' TabellaDati. Any exception returns False.
        ''' </summary>
        Public Function deletedatarow(row As DataRow) As Boolean
            Try
                If Tabella.TabellaDati.Columns.Contains("gguid") Then
                    If row.Riga("gguid") <> "" And Len(row.Riga("gguid")) > 6 Then
                        Dim newRow As System.Data.DataRow = Tabella.TabellaDati.NewRow()
                        newRow.ItemArray = row.Riga.ItemArray
                        Tabella.RigheEliminate.Add(newRow)
                    End If
                End If
                Tabella.TabellaDati.Rows.Remove(row.Riga)
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Works like ReportTable.adddatarow, but on the sub-table's TabellaDati. The wrapper's
        ''' tablename is NomeTabella, so DataRow.save can store the row.
        ''' </summary>
        Public Function adddatarow() As DataRow
            Dim Tabella1 As System.Data.DataTable = Tabella.TabellaDati
            Dim riga As New DataRow
            riga.tablename = Tabella.NomeTabella
            riga.Riga = DB.AggiungiRigaVuota(NT.Sistema, Tabella1, Errore)
            If Tabella1.Columns.Contains("gguid") = True Then riga.Riga.Item("gguid") = DB.GGUIDCORTO()
            If Tabella1.Columns.Contains("utc") = True Then riga.Riga.Item("utc") = NT.Sistema.NomeUtente
            If Tabella1.Columns.Contains("tidc") = True Then riga.Riga.Item("tidc") = NT.NTID()
            If Tabella1.Columns.Contains("NN") = True Then riga.Riga.Item("NN") = True
            If Tabella1.Columns.Contains("CC") = True Then riga.Riga.Item("CC") = 0
            Return riga
        End Function

    End Class

    ''' <summary>
    ''' Carries incoming sync data as a list of string lists. datalist is a property over the public
    ''' ListaDati field, so both name the same list.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class DataSync
        Public ListaDati As List(Of List(Of String)) = Nothing

        Public Property datalist As List(Of List(Of String))
            Get
                Return ListaDati
            End Get
            Set(value As List(Of List(Of String)))
                ListaDati = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Wraps a query result from DataBase.getsql. deletedatarow only removes the row from this
    ''' in-memory table, with no database call, and returns False when Remove throws.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpUserData>
    Friend Class DataTable
        Public Tabella As System.Data.DataTable = Nothing
        Public Function deletedatarow(row As DataRow) As Boolean
            Try
                Tabella.Rows.Remove(row.Riga)
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Creates a row the same way as ReportTable.adddatarow, taking the wrapper's tablename
        ''' from the DataTable's TableName.
        ''' </summary>
        Public Function adddatarow() As DataRow
            Dim riga As New DataRow
            riga.tablename = Tabella.TableName
            riga.Riga = DB.AggiungiRigaVuota(NT.Sistema, Tabella, Errore)
            If Tabella.Columns.Contains("gguid") = True Then riga.Riga.Item("gguid") = DB.GGUIDCORTO()
            If Tabella.Columns.Contains("utc") = True Then riga.Riga.Item("utc") = NT.Sistema.NomeUtente
            If Tabella.Columns.Contains("tidc") = True Then riga.Riga.Item("tidc") = NT.NTID()
            If Tabella.Columns.Contains("NN") = True Then riga.Riga.Item("NN") = True
            If Tabella.Columns.Contains("CC") = True Then riga.Riga.Item("CC") = 0
            Return riga
        End Function

        Public Function countrows() As Single
            If IsNothing(Tabella) Then
                Return 0
            Else
                Dim count As Single = 0
                For Each ritem As System.Data.DataRow In Tabella.Rows
                    If ritem.RowState <> DataRowState.Deleted Then
                        count += 1
                    End If
                Next
                Return count
            End If
        End Function

        Public Function getrows() As List(Of DataRow)
            Dim lista As New List(Of DataRow)
            If IsNothing(Tabella) = False Then
                For Each ritem As System.Data.DataRow In Tabella.Rows
                    If ritem.RowState <> DataRowState.Deleted Then
                        Dim dr As New DataRow
                        dr.tablename = Tabella.TableName
                        dr.Riga = ritem
                        lista.Add(dr)
                    End If
                Next
            End If
            Return lista
        End Function
    End Class

End Class
