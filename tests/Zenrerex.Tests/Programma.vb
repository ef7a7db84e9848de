<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program through its own Sub Main (MMain.Main), in the program folder that the test output
''' holds, and hands each window it opens to the test's step for that window type as the window
''' comes on top. Each run starts from the Data\ files as they ship (no account, no database).
''' </summary>
Friend Module Programma

    Friend ReadOnly Cartella As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>Puts the program folder back as it ships and the program's globals as a new process has them.</summary>
    Friend Sub Azzera()
        Environment.SetEnvironmentVariable("ZENREREX_SERVER", "http://127.0.0.1:9")
        GC.Collect()
        GC.WaitForPendingFinalizers()
        For Each f In Directory.GetFiles(Path.Combine(Cartella, "Data"), "*.mdb")
            If Not {"DUMMY.MDB", "CNP.MDB"}.Contains(Path.GetFileName(f).ToUpper) Then File.Delete(f)
        Next
        File.Copy(Path.Combine(Cartella, "Pristine", "MCP.mdb"), Path.Combine(Cartella, "Data", "MCP.mdb"), True)
        For Each d In {"temp", "rewind", "tempupdate", "report", "tool"}
            If Directory.Exists(Path.Combine(Cartella, d)) Then Directory.Delete(Path.Combine(Cartella, d), True)
        Next
        Azzera_Globali()
    End Sub

    ''' <summary>The program's globals as a new process has them; the program folder stays.</summary>
    Friend Sub Azzera_Globali()
        MMain.NT = New CPocketSell
        MMain.DB = Nothing
        MMain.FM = Nothing
        MMain.CE = New CEspressioni
        MMain.LUA = New CLUA
        MMain.N4 = New CZenrerex
        MMain.Errore = New CPocketSell.CErrore
        MMain.FormAttivi.Clear()
        MMain.PrimaPartenza = False
        MMain.PacchettoDaAprire = ""
        MMain.TipoNuovo = -1
        MMain.NuovoUsername = ""
        MMain.NuovaPassword = ""
        ' A menu that a step left open (its entry taken by code, not clicked) holds Mono's keyboard.
        GetType(Application).GetProperty("KeyboardCapture", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Mono's file dialog, the window type that ScegliFile answers.</summary>
    Friend ReadOnly FinestraFile As Type = GetType(CommonDialog).GetNestedType("DialogForm", Reflection.BindingFlags.NonPublic)

    ''' <summary>Answers Mono's file dialog: the file name typed and the dialog confirmed.</summary>
    Friend Sub ScegliFile(f As Form, Percorso As String)
        Dim Nascosto = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim Dialogo = f.GetType.GetField("owner", Nascosto).GetValue(f)
        CType(GetType(FileDialog).GetField("fileNameComboBox", Nascosto).GetValue(Dialogo), ComboBox).Text = Percorso
        CType(GetType(FileDialog).GetField("openSaveButton", Nascosto).GetValue(Dialogo), Button).PerformClick()
    End Sub

    ''' <summary>The login of the account made by AvvioTests.PrimaInstallazione.</summary>
    Friend Sub Accedi(f As Form)
        Dim S = CType(f, FSplash)
        S.TextEdit1.Text = "mario"
        S.TextEdit2.Text = "segreta"
        Assert.True(S.Accedi())
    End Sub

    ''' <summary>
    ''' Runs MMain.Main. The window on top, when its type is in Passi, gets its step once, on the UI
    ''' thread (a window under a modal one waits until that one closes, and none gets its step while a
    ''' window is opening or closing); the step for FMain must close
    ''' it, which ends the run. An exception in a step is thrown again here, once Main has returned.
    ''' </summary>
    Friend Sub Esegui(Passi As Dictionary(Of Type, Action(Of Form)), Optional Limite As Integer = 120)
        ' The test host's own command line reaches the program as a package to open (MMain's
        ' PacchettoDaAprire): unless the test answers its messages, each is closed (No).
        If Not Passi.ContainsKey(GetType(FMessaggio)) Then Passi.Add(GetType(FMessaggio), Sub(f) f.Close())
        Dim Fatti As New HashSet(Of Form)
        Dim Errore As Exception = Nothing
        Dim Guardia As EventHandler =
            Sub(sender, e)
                ' Nothing while a window is closing (in OpenForms, not visible) or the one on top is still
                ' opening (its Shown not yet raised).
                If Application.OpenForms.Cast(Of Form).Any(Function(x) Not x.Visible) Then Exit Sub
                Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault()
                If f Is Nothing OrElse Not Mostrata(f) OrElse Not Passi.ContainsKey(f.GetType) OrElse Not Fatti.Add(f) Then Exit Sub
                f.BeginInvoke(New MethodInvoker(
                    Sub()
                        Try
                            Passi(f.GetType)(f)
                        Catch ex As Exception
                            If Errore Is Nothing Then Errore = ex
                            f.Close()
                        End Try
                    End Sub))
            End Sub
        ' A window that no step answers would wait forever: after Limite every window is closed.
        Dim Sveglia As New Threading.Timer(
            Sub()
                If Errore Is Nothing Then Errore = New TimeoutException("The run did not end within " & Limite & " s")
                For Each f As Form In Application.OpenForms.Cast(Of Form).Reverse.ToList
                    f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                Next
            End Sub, Nothing, Limite * 1000, Threading.Timeout.Infinite)
        AddHandler Application.Idle, Guardia
        Try
            MMain.Main()
        Finally
            RemoveHandler Application.Idle, Guardia
            Sveglia.Dispose()
        End Try
        If Errore IsNot Nothing Then Throw New Exception(Errore.Message, Errore)
    End Sub

    ''' <summary>Whether the form's Shown has been raised, that is its Load is over (Mono keeps it in Form.shown_raised).</summary>
    Private Function Mostrata(f As Form) As Boolean
        Return CBool(GetType(Form).GetField("shown_raised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
    End Function

End Module
