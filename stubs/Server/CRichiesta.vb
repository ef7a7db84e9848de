' Part of the server stand-in (stubs/Server, see MServer.vb): one request and its answer, the
' <Azione> mark of an action, and the records kept in the data folder.
Imports System.Net
Imports Newtonsoft.Json

''' <summary>Marks a shared Sub(R As CRichiesta) as the action of that name.</summary>
<AttributeUsage(AttributeTargets.Method)>
Public Class AzioneAttribute
    Inherits Attribute
    Public ReadOnly Nome As String
    Public Sub New(Nome As String)
        Me.Nome = Nome
    End Sub
End Class

Public Class CRichiesta

    Private ReadOnly Contesto As HttpListenerContext
    Public ReadOnly Corpo As Byte()

    Public Sub New(Contesto As HttpListenerContext)
        Me.Contesto = Contesto
        Using Memoria As New MemoryStream
            Contesto.Request.InputStream.CopyTo(Memoria)
            Corpo = Memoria.ToArray()
        End Using
    End Sub

    Public ReadOnly Property Metodo As String
        Get
            Return Contesto.Request.HttpMethod
        End Get
    End Property

    ''' <summary>The parts of the path, unescaped: "/_updates/A.TXT" gives {"_updates", "A.TXT"}.</summary>
    Public ReadOnly Property Percorso As String()
        Get
            Return Contesto.Request.Url.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) Uri.UnescapeDataString(p)).ToArray()
        End Get
    End Property

    Public ReadOnly Property Azione As String
        Get
            If Parametro("action") <> "" Then Return Parametro("action")
            Return If(Percorso.Length > 0, Percorso(0), "")
        End Get
    End Property

    Public Function Parametro(Nome As String) As String
        Return If(Contesto.Request.QueryString(Nome), "")
    End Function

    ''' <summary>Every parameter of the query.</summary>
    Public Function Parametri() As JObject
        Dim Valori As New JObject
        For Each Chiave As String In Contesto.Request.QueryString.AllKeys
            If Chiave IsNot Nothing Then Valori(Chiave) = Contesto.Request.QueryString(Chiave)
        Next
        Return Valori
    End Function

    ''' <summary>The body as a JSON object; an empty body gives an empty object.</summary>
    Public Function CorpoJson() As JObject
        Dim Testo As String = Text.Encoding.UTF8.GetString(Corpo)
        Return If(Testo.Trim() = "", New JObject, JObject.Parse(Testo))
    End Function

    ''' <summary>The file sent: the first part of a multipart form (WebClient.UploadFile), or else the whole body.</summary>
    Public Function FileInviato() As Byte()
        Dim Tipo As String = If(Contesto.Request.ContentType, "")
        If Not Tipo.StartsWith("multipart/form-data") Then Return Corpo
        Dim Testo As String = Text.Encoding.GetEncoding(28591).GetString(Corpo)
        Dim Confine As String = vbCrLf & "--" & Tipo.Substring(Tipo.IndexOf("boundary=") + 9).Trim(""""c)
        Dim Inizio As Integer = Testo.IndexOf(vbCrLf & vbCrLf) + 4
        Return Corpo.Skip(Inizio).Take(Testo.IndexOf(Confine, Inizio) - Inizio).ToArray()
    End Function

    Public Sub Rispondi(Stato As Integer, Valore As JToken)
        RispondiTesto(Stato, Valore.ToString(Formatting.None), "application/json")
    End Sub

    Public Sub RispondiTesto(Stato As Integer, Testo As String, Tipo As String)
        Invia(Stato, Text.Encoding.UTF8.GetBytes(Testo), Tipo & "; charset=utf-8")
    End Sub

    Public Sub Invia(Stato As Integer, Dati As Byte(), Tipo As String)
        Try
            Contesto.Response.StatusCode = Stato
            Contesto.Response.ContentType = Tipo
            Contesto.Response.ContentLength64 = Dati.Length
            Contesto.Response.OutputStream.Write(Dati, 0, Dati.Length)
            Contesto.Response.Close()
        Catch ex As Exception
            ' The client has gone (InformaAvvio does not wait for the answer).
        End Try
    End Sub

End Class

Module MDati

    Private ReadOnly Blocco As New Object

    ''' <summary>A path in the data folder.</summary>
    Public Function Dato(ParamArray Parti As String()) As String
        Return Path.Combine({MServer.Cartella}.Concat(Parti).ToArray())
    End Function

    ''' <summary>Appends Voce, with the time it came, as one JSON line to the record NomeFile of the data folder.</summary>
    Public Sub Registra(NomeFile As String, Voce As JObject)
        Voce("received") = DateTime.UtcNow.ToString("o")
        SyncLock Blocco
            File.AppendAllText(Dato(NomeFile), Voce.ToString(Formatting.None) & vbLf)
        End SyncLock
    End Sub

End Module
