' Stand-in for the vendor's servers that Zenrerex calls (updates, statistics, error reports, the
' server message, the online account, the store, the database upload): one HTTP server on
' 127.0.0.1 that does their work on this machine. The program reaches it through NT.IndirizzoServer
' (the environment variable ZENREREX_SERVER, by default http://127.0.0.1:8765).
' Each request names its action: the query's "action", or else the first part of its path
' (_updates, _databases, shop, store). An action is a shared method marked <Azione("name")> in any
' file of this project, one file per group of actions: a new group is a new file, nothing else changes.
' Start:  mono Server.exe [--port 8765] [--data <folder>] [--account <mail>:<password>]...
' It prints "READY <address>" once it listens, and stops on the action admin_stop or when ended.
Imports System.Net
Imports System.Reflection
Imports System.Threading

Module MServer

    ''' <summary>The data folder: what the server serves and what it records.</summary>
    Public Cartella As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Private ReadOnly Azioni As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Ascolto As New HttpListener

    Sub Main(Argomenti As String())
        Dim Porta As Integer = 8765
        Dim Conti As New List(Of String)
        For i As Integer = 0 To Argomenti.Length - 2 Step 2
            Select Case Argomenti(i)
                Case "--port" : Porta = CInt(Argomenti(i + 1))
                Case "--data" : Cartella = Path.GetFullPath(Argomenti(i + 1))
                Case "--account" : Conti.Add(Argomenti(i + 1))
                Case Else : Throw New ArgumentException("unknown option " & Argomenti(i))
            End Select
        Next
        Directory.CreateDirectory(Cartella)
        For Each Tipo As Type In GetType(MServer).Assembly.GetTypes()
            For Each Metodo As MethodInfo In Tipo.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                Dim Segno = Metodo.GetCustomAttribute(Of AzioneAttribute)()
                If Segno IsNot Nothing Then Azioni.Add(Segno.Nome, Metodo)
            Next
        Next
        For Each Conto As String In Conti
            Dim Parti = Split(Conto, ":", 2)
            Account.Crea(New JObject From {{"user_mail", Parti(0)}, {"password", Parti(1)}})
        Next
        Dim Indirizzo As String = "http://127.0.0.1:" & Porta & "/"
        Ascolto.Prefixes.Add(Indirizzo)
        Ascolto.Start()
        Console.WriteLine("READY " & Indirizzo)
        Console.Out.Flush()
        Do While Ascolto.IsListening
            Dim Contesto As HttpListenerContext
            Try
                Contesto = Ascolto.GetContext()
            Catch ex As Exception When Not Ascolto.IsListening
                Exit Do
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Esegui(Contesto))
        Loop
    End Sub

    Private Sub Esegui(Contesto As HttpListenerContext)
        Dim R As New CRichiesta(Contesto)
        Try
            Dim Metodo As MethodInfo = Nothing
            If Azioni.TryGetValue(R.Azione, Metodo) Then
                Metodo.Invoke(Nothing, {R})
            Else
                R.Rispondi(404, New JObject From {{"error", "unknown action " & R.Azione}})
            End If
        Catch ex As Exception
            R.Rispondi(500, New JObject From {{"error", ex.GetBaseException().Message}})
        End Try
        Console.WriteLine(R.Metodo & " " & Contesto.Request.RawUrl & " -> " & Contesto.Response.StatusCode)
        Console.Out.Flush()
    End Sub

    ''' <summary>Stops the server once this answer has gone.</summary>
    <Azione("admin_stop")>
    Private Sub Ferma(R As CRichiesta)
        R.Rispondi(200, New JObject From {{"result", "stopped"}})
        ThreadPool.QueueUserWorkItem(Sub()
                                         Thread.Sleep(200)
                                         Ascolto.Stop()
                                     End Sub)
    End Sub

End Module
