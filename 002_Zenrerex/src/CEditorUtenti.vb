' Provides the user-management panel: it shows users from so_localusers in the CTabella1 grid and
' lets the operator add local or cloud users, change local passwords, delete users and save edits
' back to the database. CaricaUtenti builds the grid's DataTable, adding display-side columns
' (tcategorie, email_utente, opzioni_base, opzioni_admin, colore) filled from the stored ones
' (categories, usermail, optionsbase, optionsadmin, color); Salva maps them back with UPDATE
' statements. Add and password actions open an FSceltaSuVGriglia dialog whose ControllaValori
' event is handled by one of the Controlla* methods, which set ValoriControllati to accept or
' reject the input. The session state in NT.Sistema decides which users and columns are shown and
' is refreshed when the logged-in user's own row is saved.
Imports Newtonsoft.Json
''' <summary>
''' Implements IOpzioni through MODATT (unsaved-changes flag) and Salva (persist grid edits).
''' </summary>
Friend Class CEditorUtenti
    Implements IOpzioni

    ''' <summary>
    ''' Gives the panel and the grid the same application background colour.
    ''' </summary>
    Public Sub New()

        ' Chiamata richiesta da Progettazione componenti.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
    End Sub

    ''' <summary>
    ''' Mirrors the grid's modified flag; deletion sets it to True by hand and a fully successful
    ''' Salva clears it.
    ''' </summary>
    Public ReadOnly Property MODATT() As Boolean Implements IOpzioni.MODATT
        Get
            If CTabella1.MODATT Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Validation handler for the new-cloud-user dialog: rejects an empty address and an address
    ''' already present as a username in the grid, comparing the strings exactly as typed.
    ''' </summary>
    Public Sub ControllaNuovoUtenteCloud(ByVal F As FSceltaSuVGriglia)
        Dim user As String = F.Valore("NOME")
        Dim cat As String = F.Valore("P1")
        If user = "" Then
            FM.VisualizzaErrore(NT.TR(""))
            F.ValoriControllati = False
            Exit Sub
        End If
        ' Deleted rows are skipped because reading a field of a row in Deleted state throws in
        ' ADO.NET.
        For Each rowUtente As DataRow In CTabella1.TabellaDati.Rows
            If Not rowUtente.RowState = DataRowState.Deleted Then
                If rowUtente("username") = user Then
                    FM.VisualizzaErrore(NT.TR("USERALREADYEX"))
                    F.ValoriControllati = False
                    Exit Sub
                End If
            End If
        Next
        DB.GeneraBitWiseCategorieUtenti(NT.Sistema, cat)
    End Sub

    ''' <summary>
    ''' Validation handler for the change-password dialog: P3 is the current password, P1 and P2 the
    ''' new one typed twice.
    ''' </summary>
    Public Sub ControllaNuovaPassword(ByVal F As FSceltaSuVGriglia)
        Dim Pass1 As String = F.Valore("P1")
        Dim Pass2 As String = F.Valore("P2")
        Dim Pass3 As String = F.Valore("P3")

        ' And and AndAlso share precedence, so this reads (differs from SuperPassword And differs
        ' from WhiteLabelPassword) AndAlso (empty or fails the check against
        ' NT.Sistema.PassWordUtente); typing either override value skips the current-password
        ' check.
        If Pass3 <> SuperPassword And Pass3 <> WhiteLabelPassword AndAlso (Pass3 = "" Or Not NT.ControllaPassWordPHP(Pass3, NT.Sistema.PassWordUtente)) Then
            FM.VisualizzaErrore(NT.TR("INCORACTUALPASS"))
            F.ValoriControllati = False
            Exit Sub

        End If

        If Pass1 = "" Then
            FM.VisualizzaErrore(NT.TR("INSERTPASSWORDUSER"))
            F.ValoriControllati = False
            Exit Sub
        Else
            ' Only a matching pair accepts the dialog; e.g. P1 "abc", P2 "abc" sets True, while P1
            ' "abc", P2 "abd" leaves it unset here and the next check sets it False with an error.
            If Pass1 = Pass2 Then F.ValoriControllati = True
        End If
        If Pass1 <> Pass2 Then
            FM.VisualizzaErrore(NT.TR("NOMATCHPASSWORD"))
            F.ValoriControllati = False
        End If
    End Sub

    ''' <summary>
    ''' Validation handler for the new-local-user dialog: name required, no forbidden characters,
    ''' not already in the grid, password required and typed the same twice; only when every check
    ''' passes is ValoriControllati set True.
    ''' </summary>
    Public Sub ControllaNuovoUtenteLocale(ByVal F As FSceltaSuVGriglia)
        Dim user As String = LCase(F.Valore("NOME"))

        If user = "" Then
            FM.VisualizzaErrore(NT.TR("INSERTNAMENEWUSER"))
            F.ValoriControllati = False
            Exit Sub
        End If
        If NT.IsCaratteriVietati(user) Then
            FM.VisualizzaErrore(NT.TR("WRONGCHARUSERNAME"))
            F.ValoriControllati = False
            Exit Sub
        End If

        ' Closing and posting the active grid editor pushes a username still being typed into
        ' TabellaDati, so the duplicate scan below sees it.
        CTabella1.VistaGriglia.CloseEditor()
        CTabella1.VistaGriglia.PostEditor()

        For Each Riga As DataRow In CTabella1.TabellaDati.Rows
            If Not Riga.RowState = DataRowState.Deleted Then
                ' The comparison ignores case on both sides, so "Mario" is rejected when "mario"
                ' already exists.
                If UCase(Riga("username")) = UCase(user) Then
                    FM.VisualizzaErrore(NT.TR("USERALREADYEX"))
                    F.ValoriControllati = False
                    Exit Sub
                End If
            End If
        Next
        Dim pass1 As String = F.Valore("P1")
        Dim pass2 As String = F.Valore("P2")
        If pass1 = "" Then
            FM.VisualizzaErrore(NT.TR("INSERTPASSWORDUSER"))
            F.ValoriControllati = False
            Exit Sub
        End If
        If pass1 <> pass2 Then
            FM.VisualizzaErrore(NT.TR("NOMATCHPASSWORD"))
            F.ValoriControllati = False
            Exit Sub
        End If
        F.ValoriControllati = True
    End Sub

    ''' <summary>
    ''' Creates a guest account on the cloud service, adds it to the grid and writes it straight
    ''' into so_localusers and so_users; only administrators may do this. Returns True also when the
    ''' dialog is cancelled or the account is already listed, so the caller shows an error only on
    ''' real failure.
    ''' </summary>
    Private Function AggiuntiUtenteCLOUD(ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try

            If NT.Sistema.Amministratore = False Then
                errore.CodiceErrore = "E331"
                errore.MessaggioErrore = NT.TR("ONLYADMINADDUSER")
                Return False
            End If

            Dim F As New FSceltaSuVGriglia
            F.Text = NT.TR("NEWUSERCLOUD")
            AddHandler F.ControllaValori, AddressOf ControllaNuovoUtenteCloud
            F.AggiungiRiga(NT.TR("ADDRESSMAIL2"), "NOME", FSceltaSuVGriglia.TipoRiga.Testo, Nothing)
            F.AggiungiRiga(NT.TR("CATEGORY"), "P1", FSceltaSuVGriglia.TipoRiga.CategorieUtenti, Nothing)
            F.Height = 200
            F.ShowDialog()
            ' Closing with the X is treated as a cancel, not an error.
            If F.ChiusoConX Then Return True

            Dim Sin As New CSincro
            ' The address is lowercased and the chosen categories turned into a bitmask before the
            ' call; the returned dictionary supplies gguid, tid_sync, categories and a user_grant
            ' object with email, password and id.
            Dim infoUtente As Dictionary(Of String, Object) = Sin.AggiungiAccountOspite(NT.AccountMCP.Item(NT.AccountAttuale), NT.Sistema, LCase(F.Valore("NOME")), DB.GeneraBitWiseCategorieUtenti(NT.Sistema, F.Valore("P1")), errore)

            ' A Nothing result means the call failed; errore, passed ByRef, carries the message
            ' back to the caller.
            If IsNothing(infoUtente) Then Return False
            Dim user_id = CType(infoUtente.Item("user_grant"), Newtonsoft.Json.Linq.JObject)

            ' Single quotes are doubled for the DataTable filter literal, e.g. a gguid a'b becomes
            ' gguid='a''b'; a match means the account is already in the grid, so no second row is
            ' added.
            If CTabella1.TabellaDati.Select("gguid='" & CType(infoUtente.Item("gguid"), String).Replace("'", "''") & "'").Count > 0 Then Return True
            Dim Rigau As DataRow = CTabella1.AggiungiRiga(True)
            ' Begin/EndDataUpdate suspend grid redraw while the new row's fields are filled one by
            ' one.
            CTabella1.VistaGriglia.BeginDataUpdate()
            Rigau("gguid") = CType(infoUtente.Item("gguid"), String)
            Rigau("NN") = False
            Rigau("CC") = 0
            Rigau("tid") = infoUtente.Item("tid_sync")
            Rigau("eli") = 0
            Rigau("arc") = 0
            Rigau("ut") = NT.Sistema.NomeUtente
            Rigau("ind") = DB.RecuperaIND("so_localusers", NT.Sistema)
            Rigau("opzioni_admin") = 0
            Rigau("opzioni_base") = 0

            Rigau("usermail") = CType(user_id("email"), String)
            ' username and email_utente both mirror the cloud e-mail, since cloud users are
            ' identified by address.
            Rigau("username") = Rigau("usermail")
            Rigau("colore") = -1
            Rigau("password_hash") = CType(user_id("password"), String)

            Rigau("id") = CType(user_id.Item("id"), Single)
            Rigau("usercloud") = 1
            Rigau("param") = "{}"
            Rigau("email_utente") = Rigau("usermail")

            Rigau("categories") = infoUtente.Item("categories")
            ' tcategorie is the readable category text derived from the categories bitmask
            ' returned by the service.
            Rigau("tcategorie") = DB.GeneraStringaCategorieUtenti(NT.Sistema, Rigau("categories"))

            CTabella1.VistaGriglia.EndDataUpdate()

            ' Any earlier rows with this gguid are removed first, so repeating the add leaves
            ' exactly one row per table.
            If Not NT.Sistema.EseguiSQL("DELETE FROM so_localusers WHERE gguid='" & NT.CONVAP(CStr(Rigau("gguid"))) & "'", errore, "283", False) Then Return False
            If Not NT.Sistema.EseguiSQL("DELETE FROM so_users WHERE gguid='" & NT.CONVAP(CStr(Rigau("gguid"))) & "'", errore, "284", False) Then Return False
            ' The insert carries only key columns; the UPDATE built next fills the rest, mapping
            ' grid names to stored ones (opzioni_admin to optionsadmin, colore to color).
            If Not NT.Sistema.EseguiSQL("INSERT INTO so_localusers(gguid, ind,[param],usercloud,utc,tidc) VALUES ('" & NT.CONVAP(CStr(Rigau("gguid"))) & "'," & Rigau("ind") & ",'',1,'" & NT.CONVAP(NT.Sistema.NomeUtente) & "'," & NT.NTID & ")", errore, "285", False) Then Return False

            Dim ComandoSql As String = "UPDATE so_localusers SET tid=" & Rigau("tid") & ","
            ComandoSql &= "eli=" & Rigau("eli").ToString & ","
            ComandoSql &= "arc=" & Rigau("arc").ToString & ","
            ComandoSql &= "uta='',exp='',gguidp='',tap='',dsp='',dsc='',dsq1=0,dsq2=0,"
            ComandoSql &= "ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
            ComandoSql &= "username='" & NT.CONVAP(CStr(Rigau("username"))) & "',"
            ComandoSql &= "optionsadmin=" & Rigau("opzioni_admin") & ","
            ComandoSql &= "optionsbase=" & Rigau("opzioni_base") & ","
            ComandoSql &= "usermail='" & NT.CONVAP(CStr(Rigau("usermail"))) & "',"
            ComandoSql &= "color=" & Rigau("colore") & ","
            ComandoSql &= "id=" & Rigau("id").ToString() & ","
            ComandoSql &= "password_hash='" & NT.CONVAP(CStr(Rigau("password_hash"))) & "',"
            ' The stored categories value is rebuilt from the tcategorie text rather than copied
            ' from the row.
            ComandoSql &= "categories=" & DB.GeneraBitWiseCategorieUtenti(NT.Sistema, CStr(Rigau("tcategorie"))) & " WHERE gguid='" & NT.CONVAP(CStr(Rigau("gguid"))) & "'"
            If Not NT.Sistema.EseguiSQL(ComandoSql, errore, "286", False) Then Return False

            ' The so_users row is written with admin 0, an empty JSON param and the same id,
            ' categories, username and password hash as the local row.
            If Not NT.Sistema.EseguiSQL("INSERT INTO so_users(gguid,tid, ind,[param],eli,arc,ut,id,admin,categories,[username],[password_hash]) VALUES ('" &
                                                NT.CONVAP(CStr(Rigau("gguid"))) & "'," & Rigau("tid") & "," & Rigau("ind") & ",'{}',0,0,''," &
                                                Rigau("id") & ",0," & Rigau("categories") & ",'" & NT.CONVAP(CStr(Rigau("username"))) & "','" & NT.CONVAP(CStr(Rigau("password_hash"))) & "')", errore, "287", False) Then Return False

        Catch ex As Exception
            errore.CodiceErrore = "E332"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds a local user to the grid only; nothing is written to the database here. Salva later
    ''' inserts rows whose gguid is empty or six characters long, and no gguid is assigned in this
    ''' method.
    ''' </summary>
    Private Function AggiungiUtenteLocale(ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try
            Dim F As New FSceltaSuVGriglia
            F.Text = NT.TR("NEWLOCALUSER")
            AddHandler F.ControllaValori, AddressOf ControllaNuovoUtenteLocale
            F.AggiungiRiga(NT.TR("USERNAME"), "NOME", FSceltaSuVGriglia.TipoRiga.Testo, Nothing)
            F.AggiungiRiga(NT.TR("PASSWORD"), "P1", FSceltaSuVGriglia.TipoRiga.Password, Nothing)
            F.AggiungiRiga(NT.TR("REPEATPASSWORD"), "P2", FSceltaSuVGriglia.TipoRiga.Password, Nothing)
            F.Height = 200
            F.ShowDialog()
            If F.ChiusoConX Then Return True
            Dim Rigau As DataRow = CTabella1.AggiungiRiga(True)
            CTabella1.VistaGriglia.BeginDataUpdate()
            Rigau("username") = F.Valore("NOME")
            ' Only the hash produced by ConvertiPassWordPHP is stored in the row, never the typed
            ' password.
            Rigau("password_hash") = NT.ConvertiPassWordPHP(F.Valore("P1"))
            Rigau("id") = 0
            Rigau("usercloud") = 0
            ' New local users start with category value 1 and its matching display text.
            Rigau("categories") = 1
            Rigau("tcategorie") = DB.GeneraStringaCategorieUtenti(NT.Sistema, 1)

            ' Finds the smallest free id. Because the new row already holds id 0, 0 always matches
            ' and the search effectively starts at 1; DataTable.Select skips deleted rows, so
            ' their ids can be reused. Example: other rows with ids 1 and 3 give 0 (hit), 1 (hit),
            ' 2 (free), so id 2.
            Dim idu As Integer = 0
            Dim contati As Boolean = True
            Do While contati
                contati = False
                If CTabella1.TabellaDati.Select("id=" & idu.ToString).Count > 0 Then
                    idu += 1
                    contati = True
                End If

            Loop
            Rigau("id") = idu
            CTabella1.VistaGriglia.EndDataUpdate()

        Catch ex As Exception
            errore.CodiceErrore = "E333"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Dispatches the grid's toolbar buttons by their verb string: PASSWORD, AGGIUNGI and ELIMINA.
    ''' </summary>
    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "PASSWORD"
                Dim rigau As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
                If IsNothing(rigau) Then Exit Sub
                ' Cloud users (usercloud not zero) are refused, because their password is not
                ' managed here.
                If Not rigau("usercloud") = False Then
                    FM.VisualizzaErrore(NT.TR("CLOUDUSERNOCHANGEPASS"))
                    Exit Sub
                End If

                Dim F As New FSceltaSuVGriglia
                F.Text = NT.TR("NEWPASSWORD")
                AddHandler F.ControllaValori, AddressOf ControllaNuovaPassword
                F.AggiungiRiga(NT.TR("ACTUALPASSWORD"), "P3", FSceltaSuVGriglia.TipoRiga.Password, Nothing)
                F.AggiungiRiga(NT.TR("PASSWORD"), "P1", FSceltaSuVGriglia.TipoRiga.Password, Nothing)
                F.AggiungiRiga(NT.TR("REPEATPASSWORD"), "P2", FSceltaSuVGriglia.TipoRiga.Password, Nothing)
                F.Height = 200
                F.ShowDialog()
                If F.ChiusoConX Then Exit Sub
                ' NN marks the row as changed; unlike other edits, the new hash is also written to
                ' so_localusers immediately.
                rigau("NN") = True
                rigau("password_hash") = NT.ConvertiPassWordPHP(F.Valore("P1"))
                rigau("tid") = NT.NTID
                Dim com As String = ""
                com = "UPDATE so_localusers SET tid=" & rigau("tid") & ","
                com &= "ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                com &= "password_hash='" & NT.CONVAP(CStr(rigau("password_hash"))) & "' WHERE gguid='" & NT.CONVAP(CStr(rigau("gguid"))) & "'"
                If Not NT.Sistema.EseguiSQL(com, Errore, "292", False) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                End If
                FM.VisualizzaConferma(NT.TR("CONFIRMPASSWORDMOD"))
                Exit Sub

            Case "AGGIUNGI"
                ' On a cloud-enabled system a popup offers local or cloud user; each item's Tag
                ' array carries the key that PremoBottonePOP switches on. Otherwise the local-user
                ' dialog opens directly.
                If NT.Sistema.Cloud Then
                    ' Clearing the popup first keeps earlier entries from piling up on repeated
                    ' clicks.
                    FM.ResettaPopMenu()
                    AddHandler FM.AggiungiVocePopMenu(NT.TR("NEWLOCALUSER"), New Object() {"UTENTELOCALE"}, My.Resources.Resources.anonymous_1_32, True).ItemClick, AddressOf PremoBottonePOP
                    AddHandler FM.AggiungiVocePopMenu(NT.TR("NEWUSERCLOUD"), New Object() {"UTENTECLOUD"}, My.Resources.Resources.cloud32, True).ItemClick, AddressOf PremoBottonePOP
                    FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                    FM.PM.ShowPopup(Control.MousePosition)
                    Exit Sub
                Else
                    If Not AggiungiUtenteLocale(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                End If
                Exit Sub

            Case "ELIMINA"
                Dim rigau As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
                If IsNothing(rigau) Then Exit Sub

                ' Admin rows cannot be deleted. Rows whose gguid is empty or six characters long
                ' exist only in the grid (the same rule Salva uses for new rows), so they skip the
                ' confirmation and the database steps and are just removed from the table.
                If rigau("admin") = 1 Then
                    FM.VisualizzaErrore(NT.TR("IMPDELETEUSERADMIN"))
                    Exit Sub

                ElseIf rigau("gguid") <> "" And Not (Len(rigau("gguid")) = 6) Then

                    ' Local user: so_users is soft-deleted with eli=1, then the so_localusers row
                    ' is removed through EliminaDefinitivamenteLight.
                    If rigau("usercloud") = 0 Then
                        If NT.CBOX(NT.TR("DELETEUSERLOC"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Exit Sub
                        If Not NT.Sistema.EseguiSQL("UPDATE so_users SET eli=1 WHERE gguid='" & NT.CONVAP(CStr(rigau("gguid"))) & "'", Errore, "288", False) Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If
                        If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_localusers", CStr(rigau("gguid")), Errore) Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If

                    Else

                        If NT.CBOX(NT.TR("DELETEUSERCLUD"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Exit Sub

                        ' Cloud user: the remote guest account is removed first, so if the service
                        ' call fails the local rows stay untouched.
                        Dim Sincro As New CSincro
                        If Not Sincro.RimuoviAccountOspite(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, CStr(rigau("gguid")), Errore) Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If

                        If Not NT.Sistema.EseguiSQL("UPDATE so_users SET eli=1 WHERE gguid='" & NT.CONVAP(CStr(rigau("gguid"))) & "'", Errore, "290", False) Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If

                        If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_localusers", CStr(rigau("gguid")), Errore) Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    End If
                End If
                ' Rows.Remove drops the row outright instead of marking it Deleted, so the row
                ' plays no part in Salva; MODATT is therefore set explicitly.
                CTabella1.TabellaDati.Rows.Remove(rigau)
                CTabella1.MODATT = True

        End Select
    End Sub

    ''' <summary>
    ''' Handles the AGGIUNGI popup items, using the first Tag element set when the items were
    ''' created.
    ''' </summary>
    Public Sub PremoBottonePOP(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Try

            Select Case e.Item.Tag(0)
                Case "UTENTELOCALE"
                    If Not AggiungiUtenteLocale(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                Case "UTENTECLOUD"
                    If Not AggiuntiUtenteCLOUD(Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                        ' For error code "415" from the cloud add, the FSpaziofinito dialog is
                        ' opened in its Utenti mode after the error message.
                        If Errore.CodiceErrore = "415" Then
                            Dim F As New FSpaziofinito
                            F.Tipo = FSpaziofinito.TipoFinito.Utenti
                            F.ShowDialog()
                        End If
                    End If
            End Select
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads users into the grid. The first call, when the view has no columns, also configures the
    ''' grid; later calls only reload the data, so columns and buttons are not added twice.
    ''' </summary>
    Public Function CaricaUtenti(ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try

            If CTabella1.VistaGriglia.Columns.Count = 0 Then
                CTabella1.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
                CTabella1.VistaGriglia.OptionsCustomization.AllowColumnResizing = False
                CTabella1.VistaGriglia.OptionsCustomization.AllowFilter = False
                CTabella1.VistaGriglia.OptionsCustomization.AllowSort = False
                ' Add and delete buttons are shown only when the session has admin options.
                If NT.Sistema.OpzioniAdmin = False Then
                    CTabella1.VisualizzaBottone(CTabella.TipoBottone.Aggiungi) = False
                    CTabella1.VisualizzaBottone(CTabella.TipoBottone.Elimina) = False
                Else
                    CTabella1.VisualizzaBottone(CTabella.TipoBottone.Aggiungi) = True
                    CTabella1.VisualizzaBottone(CTabella.TipoBottone.Elimina) = True
                End If

                CTabella1(CTabella.TipoBottone.Aggiungi) = True
                CTabella1(CTabella.TipoBottone.Elimina) = True
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
                CTabella1.SelezioneMultipla = False
                ' Adds the custom key button whose verb "PASSWORD" is handled in
                ' CTabella1_EventoBottonePremuto.
                CTabella1.AggiungiBottone(NT.TR("CHANGEPASSWORD"), "PASSWORD", My.Resources.Resources.chiave16)
                CTabella1.VisualizzaBottoniSettaggi = True
                CTabella1.VisualizzaBottoneTabella = False
                CTabella1.VisualizzaBottoneGuida = True

                ' AggiungiColonnaGriglia returns Nothing on failure, which ends loading with
                ' False.
                If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "username", NT.TR("USERNAME"), 150, NT.ColoreTestoColonna, NT.ColoreDisattivatoCampo), False, errore, False)) Then Return False

                ' Category, option flags and id columns appear only for a session that has both
                ' admin options and administrator rights; the admin-options column additionally
                ' follows OpzioniTotali.
                If NT.Sistema.OpzioniAdmin And NT.Sistema.Amministratore Then
                    Dim col1 As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.CategorieUtenti, "tcategorie", NT.TR("CATEGORY"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, False)
                    col1.OptionsColumn.FixedWidth = True
                    If IsNothing(col1) Then Return False

                    Dim col2 As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "opzioni_base", NT.TR("OPTIONBASE"), 100, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, False)
                    col2.OptionsColumn.FixedWidth = True
                    If IsNothing(col2) Then Return False

                    Dim col5 As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "opzioni_admin", NT.TR("OPTIONADMIN"), 100, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, False)
                    col5.OptionsColumn.FixedWidth = True
                    col5.Visible = OpzioniTotali
                    If IsNothing(col5) Then Return False

                    Dim col3 As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.NumeroIntero, "id", "ID", 50, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                    col3.OptionsColumn.FixedWidth = True
                    If IsNothing(col3) Then Return False
                End If

                Dim col4 As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "email_utente", NT.TR("MAIL"), 250, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, False)
                col4.OptionsColumn.FixedWidth = True
                If IsNothing(col4) Then Return False

                Dim col6 As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Colore, "colore", NT.TR("USERCOLOR"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, False)
                col6.OptionsColumn.FixedWidth = True
                If IsNothing(col6) Then Return False

                Dim col7 As DevExpress.XtraGrid.Columns.GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "usercloud", NT.TR("CLOUD"), 50, NT.ColoreTestoColonna, NT.ColoreDisattivatoCampo), False, errore, False)
                col7.OptionsColumn.FixedWidth = True
                If IsNothing(col7) Then Return False

            End If
            Dim Tab As DataTable
            ' With admin options every non-deleted user is loaded, otherwise only the row whose id
            ' is the session's IDUtente; admins sort first, then by the option flags.
            If NT.Sistema.OpzioniAdmin Then
                Tab = NT.Sistema.Tabella("SELECT * FROM so_localusers WHERE eli=0 ORDER BY [admin] DESC,optionsadmin DESC,optionsbase DESC")
            Else
                Tab = NT.Sistema.Tabella("SELECT * FROM so_localusers WHERE eli=0 and id=" & NT.Sistema.IDUtente & " ORDER BY [admin] DESC,optionsadmin DESC,optionsbase DESC")
            End If

            ' These display columns are grid-side only; they are filled from the stored columns
            ' below and mapped back by Salva.
            Dim campo As New DataColumn
            campo.ColumnName = "tcategorie"
            campo.DataType = System.Type.GetType("System.String")
            Tab.Columns.Add(campo)

            campo = New DataColumn
            campo.ColumnName = "email_utente"
            campo.DataType = System.Type.GetType("System.String")
            Tab.Columns.Add(campo)

            campo = New DataColumn
            campo.ColumnName = "opzioni_base"
            campo.DataType = System.Type.GetType("System.Int32")
            Tab.Columns.Add(campo)


            campo = New DataColumn
            campo.ColumnName = "opzioni_admin"
            campo.DataType = System.Type.GetType("System.Int32")
            Tab.Columns.Add(campo)

            campo = New DataColumn
            campo.ColumnName = "colore"
            campo.DataType = System.Type.GetType("System.Int32")
            Tab.Columns.Add(campo)

            ' Without admin options, rows for other ids are marked Deleted; each pass deletes at
            ' most one row and restarts the scan, ending after a pass that deletes nothing.
            If NT.Sistema.OpzioniAdmin = False Then
                Dim havedeleted As Boolean = True
                While havedeleted
                    havedeleted = False
                    For Each r As DataRow In Tab.Rows
                        If Not r.RowState = DataRowState.Deleted Then
                            If r("id") <> NT.Sistema.IDUtente Then
                                r.Delete()
                                havedeleted = True
                                Exit For
                            End If
                        End If
                    Next
                End While
            End If


            For Each r As DataRow In Tab.Rows
                If Not r.RowState = DataRowState.Deleted Then
                    ' Users with an empty name appear as "*****".
                    If r("username") = "" Then r("username") = "*****"
                    If NT.SuperU Then r("username") = r("username")
                    ' Each row gets its category text computed from the stored bitmask, then the
                    ' stored option, mail and colour values are copied into the display columns.
                    r("tcategorie") = DB.GeneraStringaCategorieUtenti(NT.Sistema, r("categories"))
                    r("gguidp") = ""
                    r("opzioni_base") = 0
                    r("opzioni_admin") = 0
                    r("email_utente") = ""
                    r("colore") = -1

                    r("opzioni_base") = r("optionsbase")
                    r("opzioni_admin") = r("optionsadmin")
                    r("email_utente") = r("usermail")
                    r("colore") = r("color")
                    ' Admin rows always show both option flags as 1, whatever is stored.
                    If r("admin") = 1 Then
                        r("opzioni_base") = 1
                        r("opzioni_admin") = 1
                    End If

                End If
            Next

            ' Non-administrators do not see the admin row; Exit For is required because removing a
            ' row during For Each breaks the enumeration, so at most one admin row is removed.
            If NT.Sistema.Amministratore = False Then
                For Each r As DataRow In Tab.Rows
                    If r("admin") = 1 Then
                        Tab.Rows.Remove(r)
                        Exit For
                    End If
                Next
            End If

            ' Assigning the prepared table replaces whatever the grid held before.
            CTabella1.TabellaDati = Tab

        Catch ex As Exception
            errore.CodiceErrore = "E214"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Persists grid edits. Admin rows are forced to both option flags, never-stored rows are
    ''' inserted with a fresh GUID, and every row flagged NN gets a full UPDATE (plus so_users for
    ''' cloud users). The statements run one at a time, so a failure returns False with earlier rows
    ''' already written and MODATT still True.
    ''' </summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IOpzioni.Salva

        errore.Reset()

        Try

            ' Committing the active editor makes a cell still being edited part of the save.
            CTabella1.VistaGriglia.CloseEditor()
            CTabella1.VistaGriglia.PostEditor()
            Dim Tabu As DataTable = CTabella1.Griglia.DataSource

            For Each Riga As DataRow In Tabu.Rows
                If Not Riga.RowState = DataRowState.Deleted Then
                    If Riga("admin") = 1 Then
                        Riga("opzioni_base") = 1
                        Riga("opzioni_admin") = 1
                    End If

                End If
            Next

            Dim com As String = ""
            For Each Riga As DataRow In Tabu.Rows
                If Not Riga.RowState = DataRowState.Deleted Then
                    ' An empty or six-character gguid marks a row never stored; it gets a skeleton
                    ' insert with a new GUID, and NN is set so the full UPDATE below follows in
                    ' the same pass.
                    If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                        Riga("NN") = True
                        Riga("ind") = DB.RecuperaIND("so_localusers", NT.Sistema)

                        Dim newggiuid As String = System.Guid.NewGuid.ToString
                        If Not NT.Sistema.EseguiSQL("INSERT INTO so_localusers(gguid, ind,[param],usercloud,utc,tidc,[username]) VALUES ('" & newggiuid & "'," & Riga("ind") & ",'',0,'" & NT.CONVAP(NT.Sistema.NomeUtente) & "'," & NT.NTID & ",'" & NT.CONVAP(Riga("username")) & "')", errore, "295", False) Then Return False
                        Riga("gguid") = newggiuid
                    End If

                    If Riga("NN") = True Then
                        Riga("tid") = NT.NTID

                        ' The categories value is recomputed from the tcategorie text, with the
                        ' previous bitmask passed to MascheraCategorieUtenti.
                        Riga("categories") = DB.MascheraCategorieUtenti(NT.Sistema, Riga("tcategorie").ToString, Riga("categories"))
                        com = "UPDATE so_localusers SET tid=" & Riga("tid") & ","
                        com &= "eli=" & Riga("eli").ToString & ","
                        com &= "arc=" & Riga("arc").ToString & ","
                        com &= "uta='',exp='',gguidp='',tap='',dsp='',dsc='',dsq1=0,dsq2=0,"
                        com &= "ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                        com &= "optionsadmin=" & Riga("opzioni_admin") & ","
                        com &= "optionsbase=" & Riga("opzioni_base") & ","
                        com &= "usermail='" & NT.CONVAP(CStr(Riga("email_utente"))) & "',"
                        com &= "color=" & Riga("colore") & ","
                        com &= "id=" & Riga("id").ToString & ","
                        com &= "password_hash='" & NT.CONVAP(CStr(Riga("password_hash"))) & "',"
                        com &= "categories=" & Riga("categories") & " WHERE gguid='" & NT.CONVAP(CStr(Riga("gguid"))) & "'"


                        If Not NT.Sistema.EseguiSQL(com, errore, "293", False) Then Return False


                        ' Cloud users also have so_users updated; param holds the two option flags
                        ' as JSON, e.g. opzioni_base 1 and opzioni_admin 0 give
                        ' {"is_user":1,"is_admin":0}.
                        If Riga("usercloud") = 1 Then

                            Dim jsone As Dictionary(Of String, Object)

                            jsone = New Dictionary(Of String, Object)
                            jsone.Add("is_user", Riga("opzioni_base"))
                            jsone.Add("is_admin", Riga("opzioni_admin"))

                            Dim jsonstring As String = JsonConvert.SerializeObject(jsone)


                            com = "UPDATE so_users SET tid=" & Riga("tid") & ","
                            com &= "ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                            com &= "categories=" & Riga("categories") & ",param='" & NT.CONVAP(jsonstring) & "' WHERE gguid='" & NT.CONVAP(CStr(Riga("gguid"))) & "'"


                            If Not NT.Sistema.EseguiSQL(com, errore, "294", False) Then Return False
                        End If

                        ' Clearing NN keeps the row from being rewritten on the next save unless
                        ' it changes again.
                        Riga("NN") = False
                        ' When the saved row is the logged-in user, the session's category, id and
                        ' gguid are updated to match.
                        If NT.Sistema.NomeUtente = Riga("username") Then
                            NT.Sistema.CategoriaUtente = Riga("categories")
                            NT.Sistema.IDUtente = Riga("id")
                            NT.Sistema.GGUIDUtente = Riga("gguid")
                        End If

                    End If

                End If

            Next


            ' The session user list is reloaded from the database before the modified flag is
            ' cleared.
            If Not NT.Sistema.CaricaListaUtenti(errore) Then Return False
            CTabella1.MODATT = False

        Catch ex As Exception
            errore.CodiceErrore = "E215"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Refreshes category data through COpzioni.AggiornaCategorie, pairing the text column
    ''' tcategorie with the bitmask column categories.
    ''' </summary>
    Public Function AggiornaCategorieUtenti(ByRef errore As CPocketSell.CErrore) As Boolean
        Return COpzioni.AggiornaCategorie(CTabella1, {"tcategorie"}, {"categories"}, errore)
    End Function

    ''' <summary>
    ''' The help button opens the redirect registered under the key "user"; a failure is shown as an
    ''' error.
    ''' </summary>
    Private Sub CTabella1_PremutoGuida(sender As Object) Handles CTabella1.PremutoGuida
        If Not NT.LinkRedirect("user", Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub
End Class
