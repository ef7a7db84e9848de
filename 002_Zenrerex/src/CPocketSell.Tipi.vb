' Nested types of the partial class: an error record whose message setter formats the text and,
' for most non-empty codes, queues a dictionary describing the error; a settings holder for
' account data and systems; an enumeration of fixed integer values; and a command/description
' pair. Set the error code before the message, because the setter reads the current code to choose
' the prefix and to decide whether to queue an entry.
Imports Newtonsoft.Json

Partial Friend Class CPocketSell

    Friend Class CErrore


        ''' <summary>
        ''' Puts the record back to the constructor's state, code "E000" with an empty message, so a
        ''' reused instance holds no error.
        ''' </summary>
        Public Sub Reset()
            _CodiceErrore = "E000"
            _MessaggioErrore = ""
        End Sub

        Public Sub New()
            _CodiceErrore = "E000"
            _MessaggioErrore = ""
        End Sub
        Private _CodiceErrore As String
        Private _MessaggioErrore As String
        Public Property CodiceErrore() As String
            Get
                Return _CodiceErrore
            End Get
            Set(value As String)
                _CodiceErrore = value
            End Set
        End Property
        Public Property MessaggioErrore() As String
            Get
                Return _MessaggioErrore
            End Get
            Set(value As String)
                ' Codes "E000" and "AAA" keep the message as given; any other code is prefixed,
                ' e.g. code "E105" with value "timeout" stores "E105 - timeout".
                If _CodiceErrore <> "E000" And _CodiceErrore <> "AAA" Then
                    _MessaggioErrore = _CodiceErrore & " - " & value
                Else
                    _MessaggioErrore = value
                End If
                ' An empty code still gets the " - " prefix above but is not queued here.
                If _CodiceErrore <> "E000" And _CodiceErrore <> "AAA" And _CodiceErrore <> "" Then
                    Try
                        ' Exit Try leaves the block without adding anything when NT.AccountAttuale
                        ' is empty.
                        If NT.AccountAttuale = "" Then Exit Try
                        Dim data2 As New Dictionary(Of String, String)
                        data2.Add("codice", _CodiceErrore)
                        ' Uses the already-prefixed message, so the code appears both in "codice"
                        ' and inside "descrizione".
                        data2.Add("descrizione", Application.ProductVersion.ToString & " - " & _MessaggioErrore)
                        data2.Add("ida", NT.IDAnonimo)
                        data2.Add("user", NT.AccountAttuale)
                        data2.Add("seme", NT.Sistema.Seme)
                        data2.Add("lingua", NT.Lingua)
                        ' Each qualifying assignment adds a new entry, so setting the same message
                        ' twice queues it twice; any exception raised while building the entry is
                        ' swallowed.
                        NT.ElencoMessaggiErrori.Add(data2)
                    Catch ex As Exception

                    End Try

                End If

            End Set
        End Property
    End Class




    ''' <summary>
    ''' IdAccount starts at -1 and the other numbers at 0; the list and dictionary are created up
    ''' front, so they are never Nothing on a new instance.
    ''' </summary>
    Friend Class CSettaggi
        Public TokenAccount As String = ""
        Public UtenteInterno As Integer = 0
        Public NomeAccount As String = ""
        Public PasswordAccount As String = ""
        Public MailAccount As String = ""
        Public IdAccount As Integer = -1
        Public Sistemi As New List(Of CSistema)
        Public UtenteRegistrato As Boolean = False
        Public MinutiAssistenza As Single = 0
        Public WhiteLabel As Boolean = False
        Public CustomData As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    End Class

    Public Enum SuperSemi
        Zenrerex = 12324348
        Ardesya = 348270402
        PocketSell = 470378633
        ReportOne = 274927132
        GATrasporti = 238096191
        LinkTools = 932712398
        Dtec = 36849561
        GPulizie = 54632987
        Wipee = 595281234

        OneOrder = 238261246
        FenvaDor = 753689412
        PayO = 982643940
        TMaker = 476389287

    End Enum

    Public Structure TipComandoLua
        Public Comando As String
        Public Descrizione As String
    End Structure

End Class
