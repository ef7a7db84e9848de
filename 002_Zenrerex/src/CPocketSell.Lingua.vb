Imports Newtonsoft.Json
Imports System.IO
Imports System.Security.Cryptography
Partial Class CPocketSell

#Region "TEMP"

#End Region

#Region "Lingua"
    Public Property Lingua As String
        Get
            Return _Lingua
        End Get
        Set(value As String)

            _Lingua = value

            If DebugMode Then
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.IT) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.IT) 'prendiamo le traduzioni nel file json
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.RO) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.RO) 'prendiamo le traduzioni nel file json
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.ES) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.ES) 'prendiamo le traduzioni nel file json
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.EN) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.EN) 'prendiamo le traduzioni nel file json
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.FR) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.FR) 'prendiamo le traduzioni nel file json
            End If

            If LCase(_Lingua) = "it" Then
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.IT) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.IT) 'prendiamo le traduzioni nel file json
            ElseIf LCase(_Lingua) = "ro" Then
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.RO) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.RO) 'prendiamo le traduzioni nel file json
            ElseIf LCase(_Lingua) = "es" Then
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.ES) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.ES) 'prendiamo le traduzioni nel file json
            ElseIf LCase(_Lingua) = "fr" Then
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.FR) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.FR) 'prendiamo le traduzioni nel file json
            Else
                Traduzioni = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.EN) 'prendiamo le traduzioni nel file json
                TraduzioniInterne = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.EN) 'prendiamo le traduzioni nel file json
            End If

            'Adesso impostiama le sottostringhe che dipendono dal nome dell'eseguibile o del pacchetto
            'traduzioni interne
            Dim Chiavi As List(Of String) = New List(Of String)(TraduzioniInterne.Keys)
            For Each Chiave As String In Chiavi
                TraduzioniInterne(Chiave) = Replace(TraduzioniInterne(Chiave), "*n*", LCase(EstensionePacchetto), 1)
                TraduzioniInterne(Chiave) = Replace(TraduzioniInterne(Chiave), "*N*", UCase(EstensionePacchetto), 1)

                'potrebbe richiedere l'inizio maiuscolo
                Dim StrIniziale As String = ""
                For Inizio As Integer = 1 To 4
                    If Inizio <= NomeProgramma.Length Then
                        StrIniziale &= "I"
                        Dim Rimpiazzo As String = UCase(Mid(NomeProgramma, 1, Inizio)) & LCase(Mid(NomeProgramma, Inizio + 1))
                        TraduzioniInterne(Chiave) = Replace(TraduzioniInterne(Chiave), "*" & StrIniziale & "*", Rimpiazzo, 1)
                    End If
                Next
            Next

            'traduzioni dizionario
            Chiavi = New List(Of String)(Traduzioni.Keys)
            For Each Chiave As String In Chiavi
                Traduzioni(Chiave) = Replace(Traduzioni(Chiave), "*n*", LCase(EstensionePacchetto), 1)
                Traduzioni(Chiave) = Replace(Traduzioni(Chiave), "*D*", Distributore, 1)
            Next
        End Set
    End Property

    Public Function TRI(Chiave As String) As String
        If TraduzioniInterne.ContainsKey(Chiave) Then
            Return TraduzioniInterne(Chiave)
        Else
            Return Chiave
        End If
    End Function

    Public Function TR(Chiave As String) As String
        If Traduzioni.ContainsKey(Chiave) Then
            Return Traduzioni(Chiave)
        Else
            Return Chiave
        End If
    End Function

    ''' <summary>
    ''' Rimpiazza i caratteri vietati oppure tutto ciò che non è numero o lettera
    ''' </summary>
    ''' <param name="Stringa"></param>
    ''' <returns></returns>
    Public Function RimpiazzaCaratteriVietati(ByVal Stringa As String) As String
        If Stringa = "" Then Return Stringa

        Dim ListaCaratteri As List(Of String) = New List(Of String)(RimpiazzaCaratteri.Keys)
        Stringa = Replace(Stringa, " ", "_")
        Stringa = Replace(Stringa, "-", "_")
        For Each Ch As String In ListaCaratteri
            If Ch <> "_" Then
                Stringa = Replace(Stringa, Ch, RimpiazzaCaratteri(Ch))
            End If
        Next

        Stringa = LCase(Stringa) 'forziamo minuscolo 
        Return Stringa
    End Function

    ''' <summary>
    ''' Cerca caratteri vietati oppure tutto ciò che non è numero o lettera
    ''' </summary>
    ''' <param name="Stringa"></param>
    ''' <returns></returns>
    Public Function IsCaratteriVietati(Stringa As String) As Boolean
        Dim Vietato As Boolean = False

        If IsNumeric(Mid(Stringa, 1, 1)) Then
            Return True
        End If

        If InStr(Stringa, " ") > 0 Then
            Vietato = True
        End If

        Dim ListaCaratteri As List(Of String) = New List(Of String)(RimpiazzaCaratteri.Keys)
        For Each Ch As String In ListaCaratteri
            If InStr(Stringa, Ch) > 0 Then
                Vietato = True
            End If
        Next
        Return Vietato
    End Function

    Public Function IsNomeVietato(ByVal Stringa As String, Optional SuperUtente As Boolean = False) As Boolean
        If IsCaratteriVietati(Stringa) Then Return True 'non sono ammessi caratteri vietati

        Stringa = Trim(Stringa)
        If IsNumeric(Mid(Stringa, 1, 1)) Then Return True 'non può cominciare con un numero
        If LCase(Stringa) = "uta" Then Return True
        'se Ha i nomi iniziali riservati restituiamo True per vietato
        If Not SuperUtente Then
            If Mid(LCase(Stringa), 1, 6) = "gguid_" Then Return True
            If Mid(LCase(Stringa), 1, 4) = "acc_" Then Return True
            If Mid(LCase(Stringa), 1, 3) = "so_" And Not NT.SuperU Then Return True 'se non super user non possono usare So_ e Lo_ (usati a sistema) 
            If Mid(LCase(Stringa), 1, 3) = "lo_" And Not NT.SuperU Then Return True
            If Mid(LCase(Stringa), 1, 4) = "dat_" Then Return True 'non possono usare la parola data
            If Mid(LCase(Stringa), 1, 4) = "lat_" Then Return True 'niente parziale latitude
            If Mid(LCase(Stringa), 1, 4) = "lng_" Then Return True 'niente parziale longitude
            If Mid(LCase(Stringa), 1, 6) = "thumb_" Then Return True 'niente thumb
            If Mid(LCase(Stringa), 1, 5) = "file_" Then Return True
            If Mid(LCase(Stringa), 1, 2) = "xx" Then Return True
        End If

        'se Uguale a parole riservate SQL-SERVER restituiamo True per vietato
        If LCase(Stringa) = "ida" Then Return True
        If LCase(Stringa) = "id" Then Return True
        If LCase(Stringa) = "webid" Then Return True
        If LCase(Stringa) = "nn" Then Return True
        If LCase(Stringa) = "cc" Then Return True
        If LCase(Stringa) = "dd" Then Return True
        If LCase(Stringa) = "qq" Then Return True
        If LCase(Stringa) = "dsc" Then Return True
        If LCase(Stringa) = "dsp" Then Return True
        If LCase(Stringa) = "dsq1" Then Return True
        If LCase(Stringa) = "dsq2" Then Return True
        If LCase(Stringa) = "ind" Then Return True
        If LCase(Stringa) = "indcolonna" Then Return True
        If LCase(Stringa) = "arc" Then Return True
        If LCase(Stringa) = "eli" Then Return True
        If LCase(Stringa) = "gguid" Then Return True
        If LCase(Stringa) = "tid" Then Return True
        If LCase(Stringa) = "gguidp" Then Return True
        If LCase(Stringa) = "ut" Then Return True

        If LCase(Stringa) = "select" Then Return True
        If LCase(Stringa) = "note" Then Return True
        If LCase(Stringa) = "gguid" Then Return True
        If LCase(Stringa) = "gguidp" Then Return True
        If LCase(Stringa) = "tid" Then Return True
        If LCase(Stringa) = "arc" Then Return True
        If LCase(Stringa) = "ind" Then Return True
        If LCase(Stringa) = "memo" Then Return True
        If LCase(Stringa) = "password" Then Return True
        If LCase(Stringa) = "from" Then Return True
        If LCase(Stringa) = "where" Then Return True
        If LCase(Stringa) = "join" Then Return True
        If LCase(Stringa) = "insert" Then Return True
        If LCase(Stringa) = "create" Then Return True
        If LCase(Stringa) = "table" Then Return True
        If LCase(Stringa) = "field" Then Return True
        If LCase(Stringa) = "desc" Then Return True
        If LCase(Stringa) = "order" Then Return True
        If LCase(Stringa) = "by" Then Return True
        If LCase(Stringa) = "descent" Then Return True
        If LCase(Stringa) = "right" Then Return True
        If LCase(Stringa) = "left" Then Return True
        If LCase(Stringa) = "key" Then Return True
        If LCase(Stringa) = "unique" Then Return True
        If LCase(Stringa) = "fulltext" Then Return True
        If LCase(Stringa) = "index" Then Return True
        If LCase(Stringa) = "float" Then Return True
        If LCase(Stringa) = "double" Then Return True
        If LCase(Stringa) = "single" Then Return True
        If LCase(Stringa) = "memo" Then Return True
        If LCase(Stringa) = "text" Then Return True
        If LCase(Stringa) = "database" Then Return True
        If LCase(Stringa) = "right" Then Return True
        If LCase(Stringa) = "left" Then Return True
        If LCase(Stringa) = "trigger" Then Return True
        If LCase(Stringa) = "group" Then Return True

        If LCase(Stringa) = "parameters" Then Return True 'messo per il buon funzionamento del programma
        If LCase(Stringa) = "icon" Then Return True
        If LCase(Stringa) = "panel" Then Return True

        Return False
    End Function

#End Region

#Region "Funzioni di Utilità"
    Public Structure DatPercorsoFile
        Public PercorsoCompleto As String
        Public NomeFileCompleto As String
        Public NomeFile As String
        Public EstensioneFile As String
        Public PercorsoFile As String
    End Structure

    Public Function SmontaPercorso(ByVal NomeFile As String) As DatPercorsoFile
        Dim Res(4) As String
        Dim P As Integer = Len(NomeFile)
        While P >= 1
            If Mid(NomeFile, P, 1) = "\" Or Mid(NomeFile, P, 1) = "/" Then Exit While
            P -= 1
        End While
        Res(1) = Mid(NomeFile, P + 1) 'nome file completo
        Res(2) = Left(NomeFile, P) 'percorso senza nome
        P = Len(Res(1))
        While P >= 1
            If Mid(Res(1), P, 1) = "." Then Exit While
            P -= 1
        End While
        Res(3) = If(P > 0, Mid(Res(1), P + 1), "") 'estensione file
        If P > 0 Then
            Res(4) = Left(Res(1), P - 1) ' nome file senza estensione
        Else
            Res(4) = Res(1)
        End If
        Dim DatPercorso As DatPercorsoFile = New DatPercorsoFile
        DatPercorso.PercorsoCompleto = NomeFile
        DatPercorso.EstensioneFile = Res(3)
        DatPercorso.NomeFile = Res(4)
        DatPercorso.PercorsoFile = Res(2)
        DatPercorso.NomeFileCompleto = Res(1)
        Return DatPercorso
    End Function

    Public Sub SvuotaTEMP()
        Try
            Dim Files() As String = Directory.GetFiles(Mid(PercorsoTemp, 1, Len(PercorsoTemp) - 1))

            For I = 0 To UBound(Files)
                File.Delete(Files(I))
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SvuotaTEMPUPDATE()
        Try
            Dim Files() As String = Directory.GetFiles(Mid(PercorsoTempUpdate, 1, Len(PercorsoTempUpdate) - 1))
            For I = 0 To UBound(Files)
                File.Delete(Files(I))
            Next
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Crypto"

    Private Const SKEY As String = "CHANGE_ME_24_BYTE_KEY___"

    Public Function CRIPTA(ByVal sIn As String, Optional ByVal Chiave As String = "") As String
        'Se la stringa da crittografare é nulla restituisco una stringa vuota
        If IsNothing(sIn) Then Return ""
        'Se la stringa da crittografare è vuota nella versione bimobile non devo restituire un errore ma una stringa vuota
        If sIn = "" Then Return ""

        Dim crp As New TripleDESCryptoServiceProvider
        Dim ChiaveUso As String = ""
        If Chiave <> "" Then
            ChiaveUso = Chiave
        Else
            ChiaveUso = SKEY
        End If
        crp.Key = System.Text.Encoding.UTF8.GetBytes(ChiaveUso)
        crp.Mode = CipherMode.ECB
        Dim tp As ICryptoTransform = crp.CreateEncryptor()
        Dim Dati() As Byte = System.Text.Encoding.UTF8.GetBytes(sIn)
        Return Convert.ToBase64String(tp.TransformFinalBlock(Dati, 0, Dati.Length))
    End Function

    Public Function DECRIPTA(ByVal sOut As String, Optional ByVal Chiave As String = "") As String
        'Se la stringa da decrittografare é nulla restituisco una stringa vuota
        If IsNothing(sOut) Then Return ""
        'Se la stringa da decrittografare è vuota nella versione bimobile non devo restituire un errore ma una stringa vuota
        If sOut = "" Then Return ""

        Dim crp As New TripleDESCryptoServiceProvider
        Dim ChiaveUso As String = ""
        If Chiave <> "" Then
            ChiaveUso = Chiave
        Else
            ChiaveUso = SKEY
        End If
        crp.Key = System.Text.Encoding.UTF8.GetBytes(ChiaveUso)
        crp.Mode = CipherMode.ECB
        Dim res As String = ""

        Try
            Dim tp As ICryptoTransform = crp.CreateDecryptor()
            Dim Dati() As Byte = Convert.FromBase64String(sOut)
            res = System.Text.Encoding.UTF8.GetString(tp.TransformFinalBlock(Dati, 0, Dati.Length))
        Catch ex As Exception
            Return ""
        End Try

        Return res
    End Function
#End Region

End Class
