Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The setup wizard. NuovaInstallazione and AggiuntaNuovoAccount create an account with its first
''' database and administrator; AggiungiDataBase adds a database to SAccount and AggiungiTemplateDAFile
''' one built from FileTemplate to the current account, both with the current user as administrator
''' (as FMain.ApriDatabase creates a database that has none yet). A new database gets the default
''' template (template\database\dbdefault...) when there is one. Once done, SSistema is the new
''' database and everything is saved in MCP.mdb; closing with X creates nothing.
''' </summary>
Friend Class FStart

    Public Enum TipoStoria
        NuovaInstallazione = 0
        AggiuntaNuovoAccount = 1
        AggiungiDataBase = 2
        AggiungiTemplateDAFile = 3
    End Enum

    Public Storia As TipoStoria = TipoStoria.NuovaInstallazione
    Public SAccount As CPocketSell.CSettaggi = Nothing
    Public FileTemplate As String = ""
    Public SSistema As CSistema = Nothing
    Public NuovoDatabase As Boolean = False

    ''' <summary>The stories that create an account and its first administrator.</summary>
    Private ReadOnly Property NuovoAccount As Boolean
        Get
            Return Storia = TipoStoria.NuovaInstallazione Or Storia = TipoStoria.AggiuntaNuovoAccount
        End Get
    End Property

    Private Sub FStart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Text = "" Then Text = NomeProgramma
        LabelControl1.Text = If(Storia = TipoStoria.NuovaInstallazione, NT.TR("WELCOME"), NT.TR("CREATELOCALDB"))
        LabelControl2.Text = NT.TR("ACCOUNT")
        LabelControl3.Text = NT.TR("DBNAME")
        LabelControl4.Text = NT.TR("USERNAME")
        LabelControl5.Text = NT.TR("PASSWORD")
        LabelControl6.Text = NT.TR("REPEATPASSWORD")
        SimpleButton1.Text = NT.TR("OK")
        For Each c As Control In New Control() {LabelControl2, TextEdit1, LabelControl4, TextEdit3, LabelControl5, TextEdit4, LabelControl6, TextEdit5}
            c.Visible = NuovoAccount
        Next
        If Storia = TipoStoria.AggiungiTemplateDAFile Then TextEdit2.Text = NT.SmontaPercorso(FileTemplate).NomeFile
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Cursor = Cursors.WaitCursor
        Dim Creato As Boolean = Crea(Errore)
        Cursor = Cursors.Default
        If Creato Then
            Close()
        Else
            LabelControl7.Text = Errore.MessaggioErrore
        End If
    End Sub

    ''' <summary>
    ''' Checks the fields as CEditorUtenti checks a new local user, then creates the account, the
    ''' database and its administrator, installs the template and saves MCP.mdb.
    ''' </summary>
    Public Function Crea(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Dim NomeAccount As String = Trim(TextEdit1.Text)
        Dim Etichetta As String = Trim(TextEdit2.Text)
        Dim Utente As String = Trim(TextEdit3.Text)
        Dim Password As String = TextEdit4.Text
        Try
            Dim Account As CPocketSell.CSettaggi = If(SAccount, If(NuovoAccount, Nothing, NT.AccountMCP(NT.AccountAttuale)))
            If NuovoAccount Then
                If NomeAccount = "" Or Utente = "" Then
                    errore.MessaggioErrore = NT.TR("INSERTNAMENEWUSER")
                    Return False
                End If
                If NT.AccountMCP.ContainsKey(NomeAccount) Then
                    errore.MessaggioErrore = NT.TR("USERALREADYEX")
                    Return False
                End If
                If NT.IsCaratteriVietati(Utente) Then
                    errore.MessaggioErrore = NT.TR("WRONGCHARUSERNAME")
                    Return False
                End If
                If Password = "" Then
                    errore.MessaggioErrore = NT.TR("INSERTPASSWORDUSER")
                    Return False
                End If
                If Password <> TextEdit5.Text Then
                    errore.MessaggioErrore = NT.TR("NOMATCHPASSWORD")
                    Return False
                End If
                Account = New CPocketSell.CSettaggi With {.NomeAccount = NomeAccount, .IdAccount = 0}
            Else
                For Each s As CSistema In Account.Sistemi
                    If LCase(s.Etichetta) = LCase(Etichetta) Then
                        errore.MessaggioErrore = NT.TR("NAMEDBALREADYEX")
                        Return False
                    End If
                Next
                Utente = NT.Sistema.NomeUtente
            End If

            Dim Sistema As New CSistema With {.Etichetta = Etichetta, .Settaggi = Account, .IDUtente = Account.IdAccount, .Amministratore = True, .NomeUtente = Utente, .UtenteDefault = Utente}
            If Etichetta <> "" Then Sistema.NomeSistema = NT.CreaNomeSistema(Etichetta)

            ' The template's seed becomes the database's, so that its packages fit it.
            Dim Template As String = If(Storia = TipoStoria.AggiungiTemplateDAFile, FileTemplate, NT.CercaTemplateDefault())
            Dim Pacchetto As Dictionary(Of String, Object) = Nothing
            If Template <> "" Then
                Pacchetto = LeggiPacchetto(Template)
                Dim Seme As JToken = Nothing
                If Pacchetto.ContainsKey("data") AndAlso CType(Pacchetto("data"), JObject).TryGetValue("SEED", Seme) Then Sistema.Seme = Seme.ToString
            End If

            If NuovoAccount Then
                If Not DB.CreaDataBaseBase(Sistema, Utente, Password, True, errore) Then Return False
            Else
                If Not DB.CreaDataBaseBase(Sistema, NT.Sistema.NomeUtente, NT.Sistema.PassWordUtente, False, errore) Then Return False
            End If

            If Not IsNothing(Pacchetto) Then
                Dim Sincro As New CSincro
                If Not Sincro.InstallaPacchetto(Account, Sistema, True, Pacchetto, False, True, False, False, errore, FM?.NavButton2, FM?.TileNavPane1, False) Then Return False
                If Pacchetto.ContainsKey("file") AndAlso Not NT.CaricaFileDaPacchetto(Account, Sistema, CType(Pacchetto("file"), JArray), errore) Then Return False
                If Not Sistema.SalvaSettaggi(errore) OrElse Not Sistema.SalvaSettaggiSO(errore) Then Return False
            End If
            ' The login opens it again.
            Sistema.CN.Close()

            Account.Sistemi.Add(Sistema)
            If NuovoAccount Then NT.AccountMCP.Add(NomeAccount, Account)
            If Storia = TipoStoria.NuovaInstallazione Then
                NT.AccountDefault = NomeAccount
                NT.DBDefault = Sistema.NomeSistema
            End If
            If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, errore) Then Return False

            SSistema = Sistema
            NuovoDatabase = True
            ' What was just created, for the login that follows a first installation.
            TipoNuovo = Storia
            If NuovoAccount Then
                NuovoUsername = Utente
                NuovaPassword = Password
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E470"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Extracts a package (a zip holding estrazione.txt and its files) into the temp folder, as
    ''' NT.InstallaFilePacchetto does, and returns its JSON.
    ''' </summary>
    Private Function LeggiPacchetto(ByVal Percorso As String) As Dictionary(Of String, Object)
        NT.SvuotaTEMP()
        Dim Radice As String = IO.Path.GetFullPath(NT.PercorsoTemp)
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Percorso)
            For Each Voce As Ionic.Zip.ZipEntry In zip.Entries
                If Not IO.Path.GetFullPath(IO.Path.Combine(Radice, Voce.FileName)).StartsWith(Radice, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IO.IOException("invalid entry name: " & Voce.FileName)
                End If
            Next
            zip.ExtractAll(NT.PercorsoTemp)
        End Using
        Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(IO.File.ReadAllText(NT.PercorsoTemp & "estrazione.txt"))
    End Function

End Class
