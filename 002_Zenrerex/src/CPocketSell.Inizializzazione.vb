' Sets up the shared state of CPocketSell: default UI colours, a character substitution table, the
' supported language codes, and the proxy, path, edition and account fields the rest of the class
' reads. Assigning PercorsoCNP or PercorsoMCP reopens a Jet OLEDB connection as a side effect.
' SalvaSettaggiMCP packs the global settings and every account with its systems into JSON,
' encrypts it and stores it as one binary row of the MCP table. ControllaChiavi recomputes a
' system's edition flags from its key entries and cloud status. It also raises the class-wide
' VersioneStandard, VersionePro and ContaCloud values, which SalvaSettaggiMCP then writes out.
Imports System.IO
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Data
Imports System.Security.Cryptography
Imports BCrypt.Net
Imports Newtonsoft.Json.Linq
Imports System.Dynamic

Partial Friend Class CPocketSell

#Region "TIPI"

#Region "Tipi per DP"

#End Region

#Region "Tipi selettori"

#End Region

#Region "TIPI PER PMI"


#End Region

#Region "TIPI PER MESSAGGISTICA"




#End Region

#End Region

#Region "Proprieta Statiche"

    'PROPRIETA RELATIVE ALLA GESTIONE DEI ERRORI E DEL DEBUG
    Public ElencoMessaggiErrori As New List(Of Dictionary(Of String, String))

    '-----------------------------------------
    'PROPRIETA LEGATE ALLA SINCRONIZZAZIONE GLOBALE DELLE TRADUZIONI (32)
    Public _SINCRONIZZO As Boolean = False

    '---------------------------
    'PROPRIETRA RELATIVE ALLA GESTIONE DEI COLORI IN RELEASE (32)
    Public ColoreBordoControllo As Color = Color.Silver
    Public ColoreSfondoFinestre As Color = Color.FromArgb(250, 250, 250)
    Public ColoreSfondo As Color = Color.FromArgb(242, 242, 252)
    Public ColoreSfondoCampo As Color = Color.White
    Public ColoreTestoCampo As Color = Color.Black
    Public ColoreEtichettaCampo As Color = Color.RoyalBlue
    Public ColoreSfondoColonna As Color = Color.White
    Public ColoreTestoColonna As Color = Color.Black
    Public ColoreFiltro As Color = Color.Honeydew
    Public ColoreColonnaIND As Color = Color.Teal
    Public ColoreTestoColonnaIND As Color = Color.White

    Public ColoreFocusSfondoRiga As Color = Color.Moccasin
    Public ColoreFocusTestoRiga As Color = Color.Black
    Public ColoreSelezioneSfondoRiga As Color = Color.Moccasin
    Public ColoreSelezioneTestoRiga As Color = Color.Black

    Public ColoreDisattivatoCampo As Color = Color.WhiteSmoke
    Public ColoreFocusCampo As Color = Color.Moccasin
    Public ColoreTestoFocusCampo As Color = Color.Black

    Public ColoreSfondoMenu As Color = Color.FromArgb(42, 54, 66)
    Public ColoreVoceGruppo As Color = Color.FromArgb(255, 107, 120, 139)
    Public ColoreVoceHover As Color = Color.FromArgb(70, 73, 88)
    Public ColoreVoceSelezionata As Color = Color.FromArgb(80, 100, 124)

    ''' <summary>
    ''' Filled in the constructor with keys 1 to 22, one per colour field above. Color is a
    ''' structure, so each entry holds the field's value at construction time, and later changes to
    ''' a field do not change the dictionary.
    ''' </summary>
    Public ColoriDefault As New Dictionary(Of Integer, Color)

#End Region

#Region "Proprieta non classificate"

    ''' <summary>
    ''' Proxy host and port are written to the settings by SalvaSettaggiMCP. The user and password
    ''' fields are not part of that record.
    ''' </summary>
    Public Proxy As String = ""
    Public PortaProxy As String = ""
    Public UserProxy As String = ""
    Public PassProxy As String = ""

    ''' <summary>
    ''' Class-wide edition flags. ControllaChiavi sets them to True from matching keys or cloud
    ''' systems, and only the cloud counter branch turns them back off.
    ''' </summary>
    Public VersioneStandard As Boolean = False
    Public VersionePro As Boolean = False

    ''' <summary>
    ''' Counts how many times ControllaChiavi has seen a cloud system. SalvaSettaggiMCP stores it as
    ''' "CLCOUNT", prefixed with SerialePC and a pipe.
    ''' </summary>
    Public ContaCloud As Integer = 0

    Public UtenteIterno As Integer = 0

    ''' <summary>
    ''' Buffers for copied rows, kept together with the name of the table they came from.
    ''' </summary>
    Public RigheCopiate As New List(Of DataRow)
    Public RigheTabelleCopiate As New List(Of List(Of Dictionary(Of String, Object)))
    Public TabellaCopiata As String = ""

    Private _PercorsoDesktop As String = ""
    Private _PercorsoRewind As String = ""
    Private _PercorsoProgramma As String = ""
    Public VolumeProgramma As String = ""
    Public VersioneProgramma As Integer = 0
    Public PercorsoTemp As String = ""
    Public PercorsoTempUpdate As String = ""
    Public PercorsoReport As String = ""
    Public PercorsoTool As String = ""
    ''' <summary>
    ''' Suffix kept as a field, apparently appended to a table name to name its companion rows
    ''' table.
    ''' </summary>
    Public SuffissoRighe As String = "_rows"

    Public SuperU As Boolean = False
    Public SuperW As Boolean = False

    Public Valuta As String = ""
    Private _Localita As String = ""
    Private _Lingua As String = ""
    Private Traduzioni As New Dictionary(Of String, String)
    Private TraduzioniInterne As New Dictionary(Of String, String)

    Public AccountMCP As New Dictionary(Of String, CSettaggi)
    Public AccountAttuale As String = ""
    Public AccountDefault As String = ""
    Public DBDefault As String = ""
    ''' <summary>
    ''' Stays empty until the first call to SalvaSettaggiMCP, which generates it and keeps it in
    ''' this field. Later saves reuse the same value.
    ''' </summary>
    Public IDAnonimo As String = ""
    Public _PercorsoMCP As String = ""
    Public _PercorsoCNP As String = ""

    Public SerialePC As String = ""

    ''' <summary>
    ''' Maps single characters to an ASCII replacement or to an empty string. It is filled once in
    ''' the constructor.
    ''' </summary>
    Private RimpiazzaCaratteri As New Dictionary(Of String, String)
    Public Lingue As New List(Of String)

    ''' <summary>
    ''' Lists of Lua command descriptors grouped under a string key.
    ''' </summary>
    Private ElencoComandiLUA As New Dictionary(Of String, List(Of CPocketSell.TipComandoLua))

    ''' <summary>
    ''' The constructor only fills lookup tables. Paths, language and accounts are assigned later
    ''' through the fields and properties.
    ''' </summary>
    Public Sub New()

        ' The order fixes the numeric key of each colour. For example, key 6 is the field focus
        ' background (Moccasin) and key 19 is the menu background. Code that looks colours up by
        ' number depends on this numbering.
        ColoriDefault.Add(1, ColoreSfondo)
        ColoriDefault.Add(2, ColoreSfondoFinestre)
        ColoriDefault.Add(3, ColoreTestoCampo)
        ColoriDefault.Add(4, ColoreSfondoCampo)
        ColoriDefault.Add(5, ColoreTestoFocusCampo)
        ColoriDefault.Add(6, ColoreFocusCampo)
        ColoriDefault.Add(7, ColoreEtichettaCampo)
        ColoriDefault.Add(8, ColoreBordoControllo)
        ColoriDefault.Add(9, ColoreDisattivatoCampo)
        ColoriDefault.Add(10, ColoreTestoColonna)
        ColoriDefault.Add(11, ColoreSfondoColonna)
        ColoriDefault.Add(12, ColoreFocusTestoRiga)
        ColoriDefault.Add(13, ColoreFocusSfondoRiga)
        ColoriDefault.Add(14, ColoreSelezioneTestoRiga)
        ColoriDefault.Add(15, ColoreSelezioneSfondoRiga)
        ColoriDefault.Add(16, ColoreTestoColonnaIND)
        ColoriDefault.Add(17, ColoreColonnaIND)
        ColoriDefault.Add(18, ColoreFiltro)
        ColoriDefault.Add(19, ColoreSfondoMenu)
        ColoriDefault.Add(20, ColoreVoceGruppo)
        ColoriDefault.Add(21, ColoreVoceHover)
        ColoriDefault.Add(22, ColoreVoceSelezionata)

        ' Accented Latin-1 letters map to their base ASCII letter, and ß maps to "Ss". Punctuation
        ' and symbols map to "", which removes them. Dictionary.Add throws on a duplicate key, so
        ' adding a character already listed here would make the constructor fail.
        RimpiazzaCaratteri.Add("Š", "S")
        RimpiazzaCaratteri.Add("š", "s")
        RimpiazzaCaratteri.Add("Ž", "Z")
        RimpiazzaCaratteri.Add("ž", "z")
        RimpiazzaCaratteri.Add("À", "A")
        RimpiazzaCaratteri.Add("Á", "A")
        RimpiazzaCaratteri.Add("Â", "A")
        RimpiazzaCaratteri.Add("Ã", "A")
        RimpiazzaCaratteri.Add("Ä", "A")
        RimpiazzaCaratteri.Add("Å", "A")
        RimpiazzaCaratteri.Add("Æ", "A")
        RimpiazzaCaratteri.Add("Ç", "C")
        RimpiazzaCaratteri.Add("È", "E")
        RimpiazzaCaratteri.Add("É", "E")
        RimpiazzaCaratteri.Add("Ê", "E")
        RimpiazzaCaratteri.Add("Ë", "E")
        RimpiazzaCaratteri.Add("Ì", "I")
        RimpiazzaCaratteri.Add("Í", "I")
        RimpiazzaCaratteri.Add("Î", "I")
        RimpiazzaCaratteri.Add("Ï", "I")
        RimpiazzaCaratteri.Add("Ñ", "N")
        RimpiazzaCaratteri.Add("Ò", "O")
        RimpiazzaCaratteri.Add("Ó", "O")
        RimpiazzaCaratteri.Add("Ô", "O")
        RimpiazzaCaratteri.Add("Õ", "O")
        RimpiazzaCaratteri.Add("Ö", "O")
        RimpiazzaCaratteri.Add("Ø", "O")
        RimpiazzaCaratteri.Add("Ù", "U")
        RimpiazzaCaratteri.Add("Ú", "U")
        RimpiazzaCaratteri.Add("Û", "U")
        RimpiazzaCaratteri.Add("Ü", "U")
        RimpiazzaCaratteri.Add("Ý", "Y")
        RimpiazzaCaratteri.Add("Þ", "B")
        RimpiazzaCaratteri.Add("ß", "Ss")
        RimpiazzaCaratteri.Add("à", "a")
        RimpiazzaCaratteri.Add("á", "a")
        RimpiazzaCaratteri.Add("â", "a")
        RimpiazzaCaratteri.Add("ã", "a")
        RimpiazzaCaratteri.Add("ä", "a")
        RimpiazzaCaratteri.Add("å", "a")
        RimpiazzaCaratteri.Add("æ", "a")
        RimpiazzaCaratteri.Add("ç", "c")
        RimpiazzaCaratteri.Add("è", "e")
        RimpiazzaCaratteri.Add("é", "e")
        RimpiazzaCaratteri.Add("ê", "e")
        RimpiazzaCaratteri.Add("ë", "e")
        RimpiazzaCaratteri.Add("ì", "i")
        RimpiazzaCaratteri.Add("í", "i")
        RimpiazzaCaratteri.Add("î", "i")
        RimpiazzaCaratteri.Add("ï", "i")
        RimpiazzaCaratteri.Add("ð", "o")
        RimpiazzaCaratteri.Add("ñ", "n")
        RimpiazzaCaratteri.Add("ò", "o")
        RimpiazzaCaratteri.Add("ó", "o")
        RimpiazzaCaratteri.Add("ô", "o")
        RimpiazzaCaratteri.Add("õ", "o")
        RimpiazzaCaratteri.Add("ö", "o")
        RimpiazzaCaratteri.Add("ø", "o")
        RimpiazzaCaratteri.Add("ù", "u")
        RimpiazzaCaratteri.Add("ú", "u")
        RimpiazzaCaratteri.Add("û", "u")
        RimpiazzaCaratteri.Add("ü", "u")
        RimpiazzaCaratteri.Add("ý", "y")
        RimpiazzaCaratteri.Add("þ", "b")
        RimpiazzaCaratteri.Add("ÿ", "y")
        RimpiazzaCaratteri.Add("!", "")
        RimpiazzaCaratteri.Add("""", "")
        RimpiazzaCaratteri.Add("#", "")
        RimpiazzaCaratteri.Add("$", "")
        RimpiazzaCaratteri.Add("%", "")
        RimpiazzaCaratteri.Add("&", "")
        RimpiazzaCaratteri.Add("'", "")
        RimpiazzaCaratteri.Add("*", "")
        RimpiazzaCaratteri.Add("+", "")
        RimpiazzaCaratteri.Add(",", "")
        RimpiazzaCaratteri.Add("-", "")
        RimpiazzaCaratteri.Add(".", "")
        RimpiazzaCaratteri.Add("/", "")
        RimpiazzaCaratteri.Add(":", "")
        RimpiazzaCaratteri.Add(";", "")
        RimpiazzaCaratteri.Add("<", "")
        RimpiazzaCaratteri.Add("=", "")
        RimpiazzaCaratteri.Add(">", "")
        RimpiazzaCaratteri.Add("?", "")
        RimpiazzaCaratteri.Add("@", "")
        RimpiazzaCaratteri.Add("[", "")
        RimpiazzaCaratteri.Add("\", "")
        RimpiazzaCaratteri.Add("]", "")
        RimpiazzaCaratteri.Add("^", "")
        RimpiazzaCaratteri.Add("`", "")
        RimpiazzaCaratteri.Add("{", "")
        RimpiazzaCaratteri.Add("|", "")
        RimpiazzaCaratteri.Add("}", "")
        RimpiazzaCaratteri.Add("~", "")
        RimpiazzaCaratteri.Add("¡", "")
        RimpiazzaCaratteri.Add("¢", "")
        RimpiazzaCaratteri.Add("£", "")
        RimpiazzaCaratteri.Add("¤", "")
        RimpiazzaCaratteri.Add("¥", "")
        RimpiazzaCaratteri.Add("¦", "")
        RimpiazzaCaratteri.Add("§", "")
        RimpiazzaCaratteri.Add("¨", "")
        RimpiazzaCaratteri.Add("©", "")
        RimpiazzaCaratteri.Add("ª", "")
        RimpiazzaCaratteri.Add("«", "")
        RimpiazzaCaratteri.Add("¬", "")
        RimpiazzaCaratteri.Add("®", "")
        RimpiazzaCaratteri.Add("¯", "")
        RimpiazzaCaratteri.Add("°", "")
        RimpiazzaCaratteri.Add("±", "")
        RimpiazzaCaratteri.Add("²", "")
        RimpiazzaCaratteri.Add("³", "")
        RimpiazzaCaratteri.Add("´", "")
        RimpiazzaCaratteri.Add("µ", "")
        RimpiazzaCaratteri.Add("¶", "")
        RimpiazzaCaratteri.Add("·", "")
        RimpiazzaCaratteri.Add("¸", "")
        RimpiazzaCaratteri.Add("¹", "")
        RimpiazzaCaratteri.Add("º", "")
        RimpiazzaCaratteri.Add("»", "")
        RimpiazzaCaratteri.Add("¼", "")
        RimpiazzaCaratteri.Add("½", "")
        RimpiazzaCaratteri.Add("¾", "")
        RimpiazzaCaratteri.Add("¿", "")
        RimpiazzaCaratteri.Add("Ð", "D")
        RimpiazzaCaratteri.Add("×", "x")
        RimpiazzaCaratteri.Add("÷", "")

        ' The five language codes supported.
        Lingue.Add("en")
        Lingue.Add("es")
        Lingue.Add("it")
        Lingue.Add("fr")
        Lingue.Add("ro")

    End Sub

    ''' <summary>
    ''' Returns the full path of the default database template for the current Lingua and Localita.
    ''' It returns "" when the template folders are missing or no candidate file is found.
    ''' </summary>
    Public Function CercaTemplateDefault() As String
        Dim FileDefault As String = ""

        Dim estensione As String = ""

        ' PercorsoProgramma is joined to "template" with no separator, so it is expected to end
        ' with a backslash.
        If Directory.Exists(PercorsoProgramma & "template") = False Then
            Return ""
        End If

        If Directory.Exists(PercorsoProgramma & "template\database") = False Then
            Return ""
        End If


        ' The package extension is tried on every name before "zenrerex" is tried at all, so a
        ' plain dbdefault with the package extension beats a language-specific .zenrerex file.
        For n1 = 1 To 2

            If n1 = 1 Then
                estensione = EstensionePacchetto
            End If

            If n1 = 2 Then
                estensione = "zenrerex"
            End If

            ' Candidates run from most to least specific. With Lingua "it" and Localita "IT", the
            ' order is dbdefault_it_IT, then dbdefault_it, then dbdefault_en, then plain
            ' dbdefault, each with the current extension.
            If File.Exists(PercorsoProgramma & "template\database\dbdefault_" & Lingua & "_" & Localita & "." & estensione) Then
                FileDefault = PercorsoProgramma & "template\database\dbdefault_" & Lingua & "_" & Localita & "." & estensione
            ElseIf File.Exists(PercorsoProgramma & "template\database\dbdefault_" & Lingua & "." & estensione) Then
                FileDefault = PercorsoProgramma & "template\database\dbdefault_" & Lingua & "." & estensione
            ElseIf File.Exists(PercorsoProgramma & "template\database\dbdefault_en." & estensione) Then
                FileDefault = PercorsoProgramma & "template\database\dbdefault_en." & estensione
            ElseIf File.Exists(PercorsoProgramma & "template\database\dbdefault." & estensione) Then
                FileDefault = PercorsoProgramma & "template\database\dbdefault." & estensione
            End If

            If FileDefault <> "" Then
                Exit For
            End If

        Next

        ' Fallback: take the first file in the folder whose name contains "dbdefault_" and whose
        ' extension matches. The package extension is again tried before "zenrerex". Which file
        ' wins depends on the order Directory.GetFiles returns them in.
        If FileDefault = "" Then

            Dim ElencoFile() As String = Directory.GetFiles(PercorsoProgramma & "template\database")

            For n1 = 1 To 2

                If n1 = 1 Then
                    estensione = EstensionePacchetto
                End If

                If n1 = 2 Then
                    estensione = "zenrerex"
                End If

                For Each FileName In ElencoFile

                    Dim Percorso As DatPercorsoFile = NT.SmontaPercorso(FileName)

                    ' Only the file's extension is lowercased. The extension it is compared with
                    ' is used as it stands.
                    If LCase(Percorso.EstensioneFile) = estensione Then
                        If InStr(LCase(Percorso.NomeFile), "dbdefault_") > 0 Then
                            FileDefault = FileName
                            Exit For
                        End If
                    End If

                Next

                If FileDefault <> "" Then
                    Exit For
                End If

            Next


        End If

        Return FileDefault


    End Function

    ''' <summary>
    ''' Setting the path closes any open printer connection and replaces it with a new one. The new
    ''' connection is opened only if the file exists. Otherwise it stays an unopened connection with
    ''' no connection string.
    ''' </summary>
    Public Property PercorsoCNP As String
        Set(ByVal value As String)
            _PercorsoCNP = value

            Try
                ' Closing before replacing keeps the previous database file from staying open once
                ' the field points to the new object.
                If CNPRINTER IsNot Nothing AndAlso CNPRINTER.State <> ConnectionState.Closed Then CNPRINTER.Close()
                CNPRINTER = New OleDbConnection
                If File.Exists(_PercorsoCNP) Then
                    CNPRINTER.ConnectionString = "Provider= Microsoft.Jet.OLEDB.4.0;Data Source=" & _PercorsoCNP & ";Persist Security Info=False;Jet OLEDB:Database Password=" + "<DB_PASSWORD>"
                    CNPRINTER.Open()
                End If
            Catch ex As Exception
                ' If closing or opening fails, the connection becomes Nothing, while the getter
                ' still returns the new path. Callers have to check CNPRINTER for Nothing and for
                ' its state rather than trusting the path.
                CNPRINTER = Nothing
            End Try


        End Set
        Get
            Return _PercorsoCNP
        End Get
    End Property

    ''' <summary>
    ''' Works the same way as PercorsoCNP, but for CNMCP, the connection that SalvaSettaggiMCP's
    ''' caller can pass in as CN.
    ''' </summary>
    Public Property PercorsoMCP As String
        Set(ByVal value As String)
            _PercorsoMCP = value

            Try
                If CNMCP IsNot Nothing AndAlso CNMCP.State <> ConnectionState.Closed Then CNMCP.Close()
                CNMCP = New OleDbConnection
                If File.Exists(_PercorsoMCP) Then
                    CNMCP.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _PercorsoMCP & ";Persist Security Info=False;Jet OLEDB:Database Password=" + "<DB_PASSWORD>"
                    CNMCP.Open()
                End If
            Catch ex As Exception
                CNMCP = Nothing
            End Try


        End Set
        Get
            Return _PercorsoMCP
        End Get
    End Property

    ''' <summary>
    ''' Builds a database file name from a label that does not yet exist under Data\. Example: "Mio
    ''' Negozio Roma" is lowercased and stripped of spaces to "mionegozioroma". Being over 10
    ''' characters, it becomes "mionegozio_loc". If Data\mionegozio_loc.mdb exists, it tries
    ''' mionegozio_loc0.mdb, then 1, and so on, and returns the first unused name.
    ''' </summary>
    Public Function CreaNomeSistema(ByVal Etichetta As String) As String

        ' Spaces are removed before the forbidden characters are replaced, so the length check
        ' below applies to the cleaned name.
        Dim NomeBase As String = RimpiazzaCaratteriVietati(Replace(Etichetta.ToLower, " ", ""))


        ' Names longer than 10 characters keep their first 10 and get "_loc" appended, giving 14
        ' characters at most before any counter.
        If Len(NomeBase) > 10 Then
            NomeBase = Mid(NomeBase, 1, 10) & "_loc"
        End If

        ' The counter starts at 0 and is added only when the bare name is taken, so an unused name
        ' is returned unchanged.
        If File.Exists(PercorsoProgramma & "Data\" & NomeBase & ".mdb") Then
            Dim Prog As Integer = 0
            Dim cerca As Boolean = True
            Do While cerca
                cerca = False
                If File.Exists(PercorsoProgramma & "Data\" & NomeBase & Prog.ToString & ".mdb") Then
                    Prog = Prog + 1
                    cerca = True
                Else
                    NomeBase = NomeBase & Prog.ToString
                End If

            Loop
        End If

        Return NomeBase

    End Function

    ''' <summary>
    ''' Saves the global settings and all accounts to the single-row MCP table. It returns False,
    ''' with the exception message in errore, on any failure, so errore must already be an instance.
    ''' The short JSON keys are the format the reading side has to match.
    ''' </summary>
    Public Function SalvaSettaggiMCP(ByVal Account As Dictionary(Of String, CSettaggi), ByVal CN As OleDbConnection, ByRef errore As CErrore) As Boolean

        Try


            Dim datiStr As New Dictionary(Of String, Object)

            datiStr.Add("ADEF", AccountDefault)
            datiStr.Add("DBDEF", DBDefault)

            ' In debug mode the ID is the fixed "D1". Otherwise it is the first 10 hex characters
            ' of a new GUID with its hyphens removed.
            If IDAnonimo = "" Then
                If DebugMode Then
                    IDAnonimo = "D1"
                Else
                    IDAnonimo = Mid(Replace(Guid.NewGuid.ToString, "-", ""), 1, 10)
                End If
            End If

            datiStr.Add("IDA", IDAnonimo)

            datiStr.Add("PROXY", Proxy)
            datiStr.Add("PPROXY", PortaProxy)

            datiStr.Add("LANGUAGE", Lingua)

            ' The edition flags and the cloud counter are stored as "serial|value", tying each
            ' value to the machine serial it was recorded on.
            datiStr.Add("VSTD", SerialePC.ToString & "|" & CONVBO(VersioneStandard).ToString)
            datiStr.Add("VPRO", SerialePC.ToString & "|" & CONVBO(VersionePro).ToString)
            datiStr.Add("CLCOUNT", SerialePC.ToString & "|" & ContaCloud.ToString)

            Dim ElencoUtenti As New List(Of Object)

            ' The keys are copied to a list first, and each account is read from the dictionary by
            ' key.
            Dim ElencoNomiUtenti As New List(Of String)(Account.Keys)
            For Each key In ElencoNomiUtenti

                Dim datiaccount As New Dictionary(Of String, Object)


                datiaccount.Add("NU", Account(key).NomeAccount)
                datiaccount.Add("PU", Account(key).PasswordAccount)
                datiaccount.Add("MU", Account(key).MailAccount)
                datiaccount.Add("IU", Account(key).IdAccount)
                datiaccount.Add("TK", Account(key).TokenAccount)
                datiaccount.Add("SU", Account(key).UtenteInterno)
                datiaccount.Add("ISP", Account(key).UtenteRegistrato)
                datiaccount.Add("MIN", Account(key).MinutiAssistenza)
                datiaccount.Add("WLABEL", Account(key).WhiteLabel)
                datiaccount.Add("CDATA", JsonConvert.SerializeObject(Account(key).CustomData))

                Dim ElencoSistemi As New List(Of Object)

                For Each SIS In Account(key).Sistemi
                    Dim datisistema As New Dictionary(Of String, Object)

                    datisistema.Add("N", SIS.NomeSistema)
                    datisistema.Add("NF", SIS.NomeFile)
                    datisistema.Add("NU", SIS.NomeUtente)
                    datisistema.Add("SEED", SIS.Seme)
                    datisistema.Add("E", SIS.Etichetta)
                    datisistema.Add("COL", NT.CONVBO(SIS.DBCollegato))
                    datisistema.Add("S", SIS.StringaDataBase)
                    datisistema.Add("A", SIS.Amministratore)
                    datisistema.Add("ISP", SIS.Cloud)
                    datisistema.Add("T", SIS.TipoDB)
                    datisistema.Add("TID", SIS.TID)
                    datisistema.Add("UTDEF", SIS.UtenteDefault)

                    datisistema.Add("CSCAD", SIS.ScadenzaTid)
                    datisistema.Add("TCLOUD", SIS.TaglioCloud)


                    ' The data limits are encrypted on their own before being embedded. CDATA,
                    ' above, is stored as a JSON string nested inside the outer JSON.
                    datisistema.Add("LIM", NT.CRIPTA(JsonConvert.SerializeObject(SIS.LimitiDati), ""))
                    datisistema.Add("FOLBK", SIS.CartellaBackup)
                    datisistema.Add("TBK", SIS.TipoBackup)
                    datisistema.Add("VPRO", NT.CONVBO(SIS.VersionePRO))
                    datisistema.Add("VSTD", NT.CONVBO(SIS.VersioneStandard))
                    datisistema.Add("CLOUD", NT.CONVBO(SIS.Cloud))
                    datisistema.Add("PRUSER", NT.CONVBO(SIS.Prezzo_Per_Utenti))
                    datisistema.Add("QTUSER", SIS.Quota_Utenti)

                    ElencoSistemi.Add(datisistema)
                Next

                datiaccount.Add("SIS", ElencoSistemi)

                ElencoUtenti.Add(datiaccount)

            Next

            datiStr.Add("SIST", ElencoUtenti)

            Dim DatiMCP As String = JsonConvert.SerializeObject(datiStr)

            ' The whole JSON is encrypted, and CRIPTA's result is decoded as Base64 into the bytes
            ' stored. If that result is not valid Base64, the save fails through the Catch.
            Dim data As Byte() = Convert.FromBase64String(CRIPTA(DatiMCP, ""))

            Dim DTmcp As New DataTable
            Dim cmdp As New OleDbCommand

            cmdp = New OleDbCommand("SELECT * FROM MCP", CN)

            cmdp.CommandType = CommandType.Text

            Dim adp As New OleDbDataAdapter(cmdp)

            adp.MissingSchemaAction = MissingSchemaAction.AddWithKey
            adp.Fill(DTmcp)

            ' The table is treated as holding at most one settings row. An empty table gets a new
            ' row. Otherwise the first row read is updated by its id, and any further rows are
            ' left as they are.
            If DTmcp.Rows.Count = 0 Then
                Dim cmd As New OleDbCommand("INSERT INTO MCP([Data])VALUES(@valori)", CN)
                ' OleDb binds parameters by position, so this single parameter fills the one
                ' @valori placeholder.
                Dim par1 As OleDbParameter = New OleDbParameter("@valori", SqlDbType.Binary)
                par1.Value = data.ToArray()
                cmd.Parameters.Add(par1)
                cmd.ExecuteNonQuery()
            Else
                Dim cmd As New OleDbCommand("UPDATE MCP SET [Data]=@valori WHERE id=" & DTmcp.Rows(0).Item("id"), CN)
                Dim par1 As OleDbParameter = New OleDbParameter("@valori", SqlDbType.Binary)
                par1.Value = data.ToArray()
                cmd.Parameters.Add(par1)
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            ' Nothing is rolled back here. An exception thrown by an UPDATE or INSERT that had
            ' already run would not undo it.
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns the file path from an Access connection string. Example: for "Provider=X;Data Source
    ''' = C:\a\b.mdb;Persist Security Info=False", it skips past the 11 characters of "data source",
    ''' trims, drops the "=", and cuts at the next ";" to give "C:\a\b.mdb". The path is expected to
    ''' be followed by a semicolon.
    ''' </summary>
    Public Function EstraiPercorsoDBAcces(ByVal StringaConnessione As String) As String

        ' The search is case-insensitive because only the copy used for InStr is lowercased. The
        ' original casing of the path is kept.
        Dim risultato As String = Trim(Mid(StringaConnessione, InStr(LCase(StringaConnessione), "data source") + 11))
        risultato = Mid(risultato, 2)
        ' The final Trim removes any space between "=" and the path.
        risultato = Trim(Mid(risultato, 1, InStr(risultato, ";") - 1))

        Return risultato

    End Function

    ''' <summary>
    ''' Recomputes a system's edition flags from its key entries and cloud status, updating the
    ''' class-wide flags and ContaCloud along the way.
    ''' </summary>
    Public Sub ControllaChiavi(ByRef Sistema As CSistema)

        ' The system's flags start from False on every call. The class-wide flags are not reset,
        ' so a True set by an earlier system persists.
        Sistema.VersioneStandard = False
        Sistema.VersionePRO = False

        ' Std and Pro record whether an edition was granted by a key or was already on before the
        ' call. The cloud limit below uses them to decide what to keep.
        Dim Std As Boolean = VersioneStandard
        Dim Pro As Boolean = VersionePro

        For Each riga As JObject In Sistema.PortaChiavi

            ' Only entries whose "PC" value equals the current machine serial count. The first
            ' matched value grants the standard edition, and the second grants both.
            If riga("PC").ToString = NT.SerialePC Then
                Select Case riga("CH").ToString 'Licenza standard
                    Case "32a9cc9d-d8b5-41f9-bc96-7536e6005b61"
                        Sistema.VersioneStandard = True
                        VersioneStandard = True
                        Std = True
                    Case "0c7aa758-74c8-4aba-8825-a9a4d15e03ed"
                        Sistema.VersioneStandard = True
                        Sistema.VersionePRO = True
                        VersioneStandard = True
                        VersionePro = True
                        Std = True
                        Pro = True
                End Select
            End If

        Next

        ' A cloud system always gets both editions at first, and every cloud check adds one to
        ' ContaCloud.
        If Sistema.Cloud = True Then
            Sistema.VersioneStandard = True
            Sistema.VersionePRO = True
            VersioneStandard = True
            VersionePro = True
            ContaCloud = ContaCloud + 1
            ' From the 20th cloud check onward, editions not backed by a key or an earlier flag
            ' are turned off again. Example: with ContaCloud at 19 and no matching keys, this call
            ' raises it to 20 and both flags end up False.
            If ContaCloud >= 20 Then
                If Std = False Then
                    Sistema.VersioneStandard = False
                    VersioneStandard = False

                End If

                If Pro = False Then
                    Sistema.VersionePRO = False
                    VersionePro = False
                End If
            End If

        End If

    End Sub

#End Region

End Class
