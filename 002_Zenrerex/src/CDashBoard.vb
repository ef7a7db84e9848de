' Keeps a per-user dashboard: a grid of panels, each holding one widget, with the layout number
' and each widget's settings stored as JSON. Setting VoceMenu loads the dashboard from the user's
' so_dashboard row, or else from the module's so_forms parameters. There it looks for the user's
' own entry under USERS, then the "*" entry, then "admin", then a built-in default. It then sets
' TipoGriglia to build the panels and calls CaricaDashBoard to fill them. Each action in the popup
' built by CreaMenuWidget is handled in PremoBottonePOP and ends in SalvaDashBoard, which rebuilds
' the JSON from the live panels and writes it back. Pannelli is the shared state: its order
' matches the WIDGET array, and each of its panels is expected to hold one IWidget at Controls(0).
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Friend Class CDashBoard
    Implements IPagina


    ''' <summary>
    ''' Always returns Nothing; this page exposes no CTabella to the host.
    ''' </summary>
    Public ReadOnly Property Tabella As CTabella Implements IPagina.Tabella
        Get

            Return Nothing
        End Get
    End Property


    Private _VisualizzaTabella As Boolean = True
    Public Property VisualizzaTabella As Boolean Implements IPagina.VisualizzaTabella
        Get

            Return _VisualizzaTabella
        End Get
        Set(value As Boolean)

            _VisualizzaTabella = value
        End Set
    End Property

    Public Property Cestino() As Integer Implements IPagina.Cestino
        Get
        End Get
        Set(value As Integer)

        End Set

    End Property


    Public Property Editabile() As Boolean Implements IPagina.Editabile
        Get
        End Get
        Set(value As Boolean)

        End Set

    End Property
    Public Property NumeroArchivio() As Integer Implements IPagina.NumeroArchivio
        Get
        End Get
        Set(value As Integer)

        End Set
    End Property
    Private _PaginaTAB As DevExpress.XtraTab.XtraTabPage = Nothing
    Public Property PaginaTAB As DevExpress.XtraTab.XtraTabPage Implements IPagina.PaginaTAB
        Get

            Return _PaginaTAB
        End Get
        Set(value As DevExpress.XtraTab.XtraTabPage)

            _PaginaTAB = value
        End Set
    End Property


    Private _TipoModulo As CDati.TipoModulo = CDati.TipoModulo.Nessuno
    Public Property TipoModulo As CDati.TipoModulo Implements IPagina.TipoModulo
        Get

            Return _TipoModulo
        End Get
        Set(value As CDati.TipoModulo)
            _TipoModulo = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the built-in starting dashboard: GRIDTYPE 4, which is the 2x2 layout with four
    ''' panels, and a WIDGET array of four entries. Each panel therefore gets one entry and none
    ''' falls back to CDVuoto. Each call returns a new JObject.
    ''' </summary>
    Private Function CreaDashBoardDefault() As JObject
        CreaDashBoardDefault = New JObject
        CreaDashBoardDefault.Add("GRIDTYPE", 4)
        Dim widget As New JArray
        ' GL is created only to read the Parametri of a fresh CDGraficoLinea, which becomes the
        ' PARAM of each entry.
        Dim GL As CDGraficoLinea = New CDGraficoLinea
        For n = 1 To 4
            Dim Oggetto As New JObject
            ' TYPE is stored as the integer of TipoWidget, here 1, which CaricaDashBoard maps back
            ' to CDGraficoIstogramma.
            Oggetto.Add("TYPE", CInt(TipoWidget.GraficoIstogramma))
            Oggetto.Add("PARAM", GL.Parametri)
            widget.Add(Oggetto)
        Next
        CreaDashBoardDefault.Add("WIDGET", widget)

    End Function

    ''' <summary>
    ''' The current user's dashboard as JSON: GRIDTYPE holds the TipoGriglia number and WIDGET holds
    ''' one object with TYPE and PARAM per panel, in Pannelli order. CaricaDashBoard reads it and
    ''' SalvaDashBoard replaces it.
    ''' </summary>
    Private DashUtente As JObject
    ''' <summary>
    ''' Writes Dashboard as the current user's row for this module in so_dashboard, updating the
    ''' newest row or inserting one when none exists. Returns False with errore set when the SQL
    ''' call fails or an exception is thrown. _VoceMenu must already be set because its module GUID
    ''' keys the row. The user comes from NT.Sistema.NomeUtente, so a call made from
    ''' SalvaDashBoard("*", ...) still writes the signed-in user's row.
    ''' </summary>
    Private Function SalvaDUtente(Dashboard As JObject, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try

            ' ORDER BY tid DESC puts the row with the highest tid first, so Rows(0) is the one
            ' updated when several rows exist for the same user and module.
            Dim DT As DataTable = NT.Sistema.Tabella("SELECT [param],gguid FROM so_dashboard WHERE [username]='" & NT.CONVAP(NT.Sistema.NomeUtente) & "' AND gguidp='" & _VoceMenu.Modulo.GGUIDModulo & "' ORDER BY tid DESC")


            If DT.Rows.Count > 0 Then

                Dim StrJSON As String
                StrJSON = JsonConvert.SerializeObject(Dashboard)

                ' The stored text is compared with a fresh serialization, so an unchanged
                ' dashboard causes no UPDATE. Any textual difference, even only in key order,
                ' counts as a change.
                If DT.Rows(0)("param") <> StrJSON Then
                    ' The UPDATE gives the row a new NT.NTID() value in tid and the current user
                    ' in ut, and keeps its gguid.
                    If NT.Sistema.EseguiSQL("UPDATE so_dashboard SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',[param]='" & NT.CONVAP(StrJSON) & "' WHERE gguid='" & DT.Rows(0)("gguid") & "'", errore, "278", False) = False Then
                        Return False
                    End If
                End If

            Else

                ' The column list and the VALUES list are built in the same order and must stay
                ' aligned one to one: 18 columns and 18 values.
                Dim SQLI As String
                SQLI = "INSERT INTO so_dashboard ("
                SQLI &= "gguid,"
                SQLI &= "tid,"
                SQLI &= "eli,"
                SQLI &= "arc,"
                SQLI &= "ut,"
                SQLI &= "uta,"
                SQLI &= "exp,"
                SQLI &= "gguidp,"
                SQLI &= "ind,"
                SQLI &= "utc,"
                SQLI &= "tidc,"
                SQLI &= "tap,"
                SQLI &= "dsp,"
                SQLI &= "dsc,"
                SQLI &= "dsq1,"
                SQLI &= "dsq2,"
                SQLI &= "username,"
                SQLI &= "param,"
                ' Each column is appended with a trailing comma, and Mid keeps all but the last
                ' character. For example, "...username,param," becomes "...username,param)".
                SQLI = Mid(SQLI, 1, Len(SQLI) - 1) & ")"
                SQLI &= " VALUES('" & Guid.NewGuid().ToString() & "',"
                SQLI &= NT.NTID() & ","
                SQLI &= "0,"
                SQLI &= "0,"
                SQLI &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                SQLI &= "'" & NT.Sistema.IDUtente & "',"
                SQLI &= "'',"
                ' gguidp links the row to this module's so_forms record; both SELECTs on
                ' so_dashboard filter on it and on username.
                SQLI &= "'" & _VoceMenu.Modulo.GGUIDModulo & "',"
                SQLI &= "0,"
                SQLI &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                SQLI &= NT.NTID() & ","
                SQLI &= "'',"
                SQLI &= "'',"
                SQLI &= "'',"
                SQLI &= "0,"
                SQLI &= "0,"
                SQLI &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                ' The dashboard is serialized again here, into the param column.
                SQLI &= "'" & NT.CONVAP(JsonConvert.SerializeObject(Dashboard)) & "',"
                ' Same trailing-comma trim as for the column list.
                SQLI = Mid(SQLI, 1, Len(SQLI) - 1) & ")"

                If NT.Sistema.EseguiSQL(SQLI, errore, "282", False) = False Then
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Any exception becomes error code E999A with its message, so the caller gets False
            ' instead of the exception.
            errore.CodiceErrore = "E999A"
            errore.MessaggioErrore = ex.Message

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Starts the module's parameters from nothing. A USERS object holding only the current user's
    ''' built-in dashboard is added to Parametri and written to the module's so_forms row, then a
    ''' built-in dashboard is written to so_dashboard. Callers reach it only when Parametri has no
    ''' USERS key, either because it is empty or was just cleared. Errors are shown to the user and
    ''' do not stop the later steps.
    ''' </summary>
    Private Sub CreaPrimaDashBoard()

        Dim Value As JObject = New JObject
        Value.Add(NT.Sistema.NomeUtente, CreaDashBoardDefault())
        _VoceMenu.Modulo.Parametri.Add("USERS", Value)

        If NT.Sistema.EseguiSQL("UPDATE so_forms SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',[param]='" & NT.CONVAP(JsonConvert.SerializeObject(_VoceMenu.Modulo.Parametri)) & "' WHERE gguid='" & _VoceMenu.Modulo.GGUIDModulo & "'", Errore, "279", False) = False Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If

        ' CreaDashBoardDefault is called again, so the so_dashboard copy is a separate object from
        ' the one stored under USERS.
        If SalvaDUtente(CreaDashBoardDefault(), Errore) = False Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
    End Sub
    ''' <summary>
    ''' Menu entry that opened this page. Its Modulo supplies the module GUID used in every so_forms
    ''' and so_dashboard query here, and the Parametri object that holds USERS.
    ''' </summary>
    Private _VoceMenu As FMain.CVoceMenu = Nothing
    ''' <summary>
    ''' Setting this property loads and shows the dashboard, so it must be assigned once the page is
    ''' ready to show widgets.
    ''' </summary>
    Public Property VoceMenu() As FMain.CVoceMenu Implements IPagina.VoceMenu
        Get
            Return _VoceMenu
        End Get
        Set(value As FMain.CVoceMenu)
            ' Stored first, because the queries below and SalvaDUtente, CreaPrimaDashBoard and
            ' SalvaDashBoard all read _VoceMenu.Modulo.
            _VoceMenu = value

            ' A saved so_dashboard row for this user and module takes priority over anything in
            ' the module's so_forms parameters.
            Dim DT As DataTable = NT.Sistema.Tabella("SELECT param FROM so_dashboard WHERE [username]='" & NT.CONVAP(NT.Sistema.NomeUtente) & "' AND gguidp='" & _VoceMenu.Modulo.GGUIDModulo & "'")
            If DT.Rows.Count > 0 Then
                Dim StrJSONDashboard As String = DT.Rows(0)("param")
                ' param must hold a JSON object with GRIDTYPE and WIDGET; the next line reads
                ' GRIDTYPE from it.
                DashUtente = JsonConvert.DeserializeObject(Of JObject)(DT.Rows(0)("param"))

                ' TipoGriglia must be set before CaricaDashBoard: its setter rebuilds the layout
                ' and Pannelli, which CaricaDashBoard then fills entry by entry.
                TipoGriglia = DashUtente("GRIDTYPE").ToObject(Of Integer)
                Me.CaricaDashBoard()

                ' Widgets are refreshed with an empty table name; CaricaDashBoard ends with the
                ' same refresh.
                For Each Pannello In Pannelli
                    CType(Pannello.Controls(0), IWidget).AggiornaDati("")
                Next
            Else

                ' With no so_dashboard row, the dashboard comes from the module's shared
                ' parameters. With no parameters at all, a first dashboard is created and saved.
                If _VoceMenu.Modulo.Parametri.Count = 0 Then

                    CreaPrimaDashBoard()
                Else


                    ' A user without a personal entry gets the "*" entry (saved by the DEFAULT
                    ' popup action), otherwise "admin", otherwise the built-in default. For
                    ' example, if USERS holds only "admin", the user gets a deep clone of it.
                    If _VoceMenu.Modulo.Parametri.ContainsKey("USERS") Then

                        Dim User As JObject = CType(_VoceMenu.Modulo.Parametri("USERS"), JObject)
                        ' A user who already has an entry under USERS uses it as it stands, and
                        ' nothing is written on that path.
                        If IsNothing(CType(User(NT.Sistema.NomeUtente), JObject)) Then


                            Dim UsersDefault As JObject = CType(User("*"), JObject)
                            If IsNothing(UsersDefault) Then
                                Dim Val As JToken = Nothing
                                If User.TryGetValue("admin", Val) Then
                                    ' DeepClone gives the new user a separate copy, so later saves
                                    ' for that user do not change the "admin" entry.
                                    CType(_VoceMenu.Modulo.Parametri("USERS"), JObject).Add(NT.Sistema.NomeUtente, User("admin").DeepClone)
                                Else
                                    CType(_VoceMenu.Modulo.Parametri("USERS"), JObject).Add(NT.Sistema.NomeUtente, CreaDashBoardDefault())
                                End If
                            Else
                                CType(_VoceMenu.Modulo.Parametri("USERS"), JObject).Add(NT.Sistema.NomeUtente, UsersDefault.DeepClone)
                            End If

                            ' Only the so_forms row is written on this path; so_dashboard gets the
                            ' user's row at the next SalvaDashBoard.
                            Dim StrJSONDashboard = JsonConvert.SerializeObject(_VoceMenu.Modulo.Parametri)
                            If NT.Sistema.EseguiSQL("UPDATE so_forms SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',[param]='" & NT.CONVAP(StrJSONDashboard) & "' WHERE gguid='" & _VoceMenu.Modulo.GGUIDModulo & "'", Errore, "280", False) = False Then
                                FM.VisualizzaErrore(Errore.MessaggioErrore)
                            End If
                        End If

                    Else

                        ' Parameters exist but without USERS, so they are all cleared before
                        ' CreaPrimaDashBoard; any other keys in Parametri are not kept.
                        _VoceMenu.Modulo.Parametri.Clear()
                        CreaPrimaDashBoard()
                    End If
                End If

                ' Every branch above leaves an entry for the current user under USERS, so this
                ' lookup finds one.
                DashUtente = _VoceMenu.Modulo.Parametri("USERS")(NT.Sistema.NomeUtente)
                TipoGriglia = DashUtente("GRIDTYPE").ToObject(Of Integer)
                Me.CaricaDashBoard()
                For Each Pannello In Pannelli
                    CType(Pannello.Controls(0), IWidget).AggiornaDati("")
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Fills the current panels from DashUtente, one WIDGET entry per panel in Pannelli order, then
    ''' refreshes every widget. The first loop handles widgets in the panels dropped by the last
    ''' grid change, then releases them. A note may be saved to a file the user picks, and a text
    ''' widget writes its content back to its file.
    ''' </summary>
    Private Sub CaricaDashBoard()

        ' Old panels still hold the previous layout's widgets. Their content is written out here,
        ' before ControlliPrecedenti is disposed below, because the text is read from the widgets'
        ' editors.
        For Each Pann In PannelliPrecedenti
            If Pann.Controls.Count > 0 Then
                Dim ww As IWidget = CType(Pann.Controls(0), IWidget)


                If TypeOf ww Is CDNote Then

                    ' Asks once per note widget, showing its label text; answering No drops the
                    ' note text.
                    If NT.CBOX(NT.TR("SAVENOTE?") & " (" & CType(ww, CDNote).LabelControl1.Text & ")", FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.Si Then
                        Dim SD As New SaveFileDialog
                        SD.Filter = NT.TR("FILETYPETXT")
                        SD.CheckPathExists = True
                        Dim R As DialogResult = SD.ShowDialog
                        ' The file is written only when the dialog was confirmed and a file name
                        ' was chosen.
                        If Not SD.FileName = "" And R = DialogResult.OK Then
                            System.IO.File.WriteAllText(SD.FileName, CType(CType(ww, CDNote).MemoEdit1, DevExpress.XtraEditors.TextEdit).Text)
                        End If

                    End If

                End If

                If TypeOf ww Is CDTesto Then


                    ' A text widget with a Percorso writes its editor content back to that path
                    ' without asking; an empty Percorso skips it.
                    If Not CType(ww, CDTesto).Percorso = "" Then
                        System.IO.File.WriteAllText(CType(ww, CDTesto).Percorso, CType(CType(ww, CDTesto).MemoEdit1, DevExpress.XtraEditors.TextEdit).Text)
                    End If
                End If
            End If
        Next
        ' Both lists are cleared after use, so each grid change releases the old layout once.
        PannelliPrecedenti.Clear()
        ' ControlliPrecedenti holds the top-level controls removed from both tab pages; disposing
        ' them also disposes their child panels and widgets.
        For Each C In ControlliPrecedenti
            C.Dispose()
        Next
        ControlliPrecedenti.Clear()
        Dim I As Integer = 0
        Dim Widget As IWidget = Nothing
        For Each Ob As JObject In DashUtente("WIDGET")

            If I <= Pannelli.Count - 1 Then
                Widget = Nothing
                ' TYPE is read as the TipoWidget number written by SalvaDashBoard; each of the
                ' twelve enum members has a case here.
                Select Case Ob("TYPE").ToObject(Of TipoWidget)

                    Case TipoWidget.Pulsanti

                        Widget = New CDPulsanti
                    Case TipoWidget.Nessuno

                        Widget = New CDVuoto

                    Case TipoWidget.TabellaRiepilogativa

                        Widget = New CDTabellaRiassunto
                    Case TipoWidget.TabellaGenerica
                        Widget = New CDTabella

                    Case TipoWidget.Promemoria
                        Widget = New CDPromemoria

                    Case TipoWidget.GraficoLinea

                        Widget = New CDGraficoLinea

                    Case TipoWidget.GraficoIstogramma
                        Widget = New CDGraficoIstogramma

                    Case TipoWidget.Note
                        Widget = New CDNote


                    Case TipoWidget.Testo
                        Widget = New CDTesto

                    Case TipoWidget.ObbiettivoRotondo
                        Widget = New CDObbiettivoR
                    Case TipoWidget.GraficoTorta
                        Widget = New CDGraficoTorta

                    Case TipoWidget.Indicatore

                        Widget = New CDIndicatore
                End Select

                ' A PARAM that is missing or not a JSON object gives the widget an empty JObject.
                If TypeOf Ob("PARAM") Is JObject Then
                    Widget.Parametri = Ob("PARAM")
                Else
                    Widget.Parametri = New JObject

                End If

                ' Clears whatever the panel held, so Controls(0) is the new widget, which
                ' SalvaDashBoard and AggiornaDati read.
                Pannelli(I).Controls.Clear()

                Pannelli(I).Controls.Add(Widget)
                ' TagC, Padre and DockC are set after the widget joins the panel; Padre gives it
                ' this dashboard instance.
                Widget.TagC = Pannelli(I)
                Widget.Padre = Me
                Widget.DockC = DockStyle.Fill

                I += 1
            End If
        Next


        If I < Pannelli.Count Then
            For II As Integer = I To Pannelli.Count - 1
                Dim VUOTO = New CDVuoto
                Pannelli(II).Controls.Clear()
                Pannelli(II).Controls.Add(VUOTO)
                VUOTO.Tag = Pannelli(II)
                VUOTO.Padre = Me
                VUOTO.Dock = DockStyle.Fill
            Next
        End If

        ' Every panel now holds one widget, so each is refreshed with an empty table name.
        For Each Pannello In Pannelli
            CType(Pannello.Controls(0), IWidget).AggiornaDati("")
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the dashboard JSON from the live panels, stores it under NomeUtente in USERS, and
    ''' saves it. The so_forms row is updated only when SalvaInDataBase is True and the serialized
    ''' Parametri differ from before. The signed-in user's so_dashboard row is written on every call
    ''' through SalvaDUtente. Errors are shown, not thrown.
    ''' </summary>
    Public Sub SalvaDashBoard(ByVal NomeUtente As String, ByVal SalvaInDataBase As Boolean)

        Try


            Dim StrJSON As String
            ' Snapshot of Parametri before any change, compared with the new text below to skip a
            ' needless UPDATE.
            StrJSON = JsonConvert.SerializeObject(_VoceMenu.Modulo.Parametri)
            Dim JOutU As JObject = New JObject
            ' Without a USERS key, JOutU starts empty and becomes the new USERS object.
            If _VoceMenu.Modulo.Parametri.ContainsKey("USERS") Then
                JOutU = _VoceMenu.Modulo.Parametri("USERS")
                ' Removed first, so the Add below does not meet an existing key for NomeUtente.
                JOutU.Remove(NomeUtente)
            End If
            Dim JNew As JObject = New JObject
            ' GRIDTYPE comes from _TipoGriglia, so after a grid change it records the new layout
            ' number.
            JNew.Add("GRIDTYPE", _TipoGriglia)

            Dim JArr As JArray = New JArray
            ' One WIDGET entry per panel in Pannelli order, the order in which CaricaDashBoard
            ' reads them back. Each panel must hold an IWidget at Controls(0).
            For Each Pannello In Pannelli

                Dim ww As IWidget = CType(Pannello.Controls(0), IWidget)


                Dim JWidget = New JObject
                ' TYPE is the widget's TipoWidget as an integer, the number that CaricaDashBoard's
                ' Select Case maps back to a class.
                JWidget.Add("TYPE", CInt(ww.TipoWidget))

                JWidget.Add("PARAM", ww.Parametri)
                JArr.Add(JWidget)

                ' Text widgets also write their content to Percorso on every save.
                If TypeOf ww Is CDTesto Then


                    If Not CType(ww, CDTesto).Percorso = "" Then
                        System.IO.File.WriteAllText(CType(ww, CDTesto).Percorso, CType(CType(ww, CDTesto).MemoEdit1, DevExpress.XtraEditors.TextEdit).Text)
                    End If

                End If

            Next
            JNew.Add("WIDGET", JArr)

            ' DashUtente becomes the saved state, so a following grid change reloads exactly these
            ' widgets.
            DashUtente = JNew

            JOutU.Add(NomeUtente, JNew)
            ' USERS is removed and added again, so Parametri ends with one USERS key holding the
            ' updated object.
            _VoceMenu.Modulo.Parametri.Remove("USERS")
            _VoceMenu.Modulo.Parametri.Add("USERS", JOutU)

            Dim StrJSONNew As String
            StrJSONNew = JsonConvert.SerializeObject(_VoceMenu.Modulo.Parametri)

            ' With SalvaInDataBase False, as for the DEFAULT action, the so_forms row is not
            ' written here. The new entry stays in Parametri in memory and reaches so_forms with
            ' the whole Parametri on a later call that passes True and finds a change.
            If SalvaInDataBase And Not StrJSON = StrJSONNew Then
                If NT.Sistema.EseguiSQL("UPDATE so_forms SET tid=" & NT.NTID() & ",ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',[param]='" & NT.CONVAP(StrJSONNew) & "' WHERE gguid='" & _VoceMenu.Modulo.GGUIDModulo & "'", Errore, "281", False) = False Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                End If

            End If

            ' DashUtente is saved as the signed-in user's so_dashboard row even when NomeUtente is
            ' "*", since SalvaDUtente keys by NT.Sistema.NomeUtente.
            If SalvaDUtente(DashUtente, Errore) = False Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If


        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles every popup item built by CreaMenuWidget, using the Tag array given there. Tag(0) is
    ''' the action; Tag(1) is the panel for widget-type actions or the widget for PARAMETRI; grid
    ''' actions carry only the action. Each action ends by calling SalvaDashBoard.
    ''' </summary>
    Public Sub PremoBottonePOP(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Select Case e.Item.Tag(0)
            Case "DEFAULT"
                ' Stores the current layout as the "*" entry of USERS, which the VoceMenu setter
                ' copies for users without their own entry.
                SalvaDashBoard("*", False)
                FM.VisualizzaConferma(NT.TR("DASHIMPDEFNEWUSERS"))
            Case "NESSUNWIDGET"
                ' Each widget-type action replaces the panel's content with a new widget that has
                ' empty Parametri, then saves at once so Pannelli, DashUtente and the database
                ' agree.
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim VUOTO = New CDVuoto
                VUOTO.Parametri = New JObject
                PanFF.Controls.Add(VUOTO)
                VUOTO.Tag = PanFF
                VUOTO.Padre = Me
                VUOTO.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "NOTEWIDGET"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim NOTA = New CDNote
                NOTA.Parametri = New JObject
                PanFF.Controls.Add(NOTA)
                NOTA.Tag = PanFF
                NOTA.Padre = Me
                NOTA.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "TESTOWIDGET"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim TS = New CDTesto
                TS.Parametri = New JObject
                PanFF.Controls.Add(TS)
                TS.Tag = PanFF
                TS.Padre = Me
                TS.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "OBBIETTIVOAWIDGET"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim OA = New CDObbiettivoR
                OA.Parametri = New JObject
                PanFF.Controls.Add(OA)
                OA.Tag = PanFF
                OA.Padre = Me
                OA.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "BOTTONI"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim PLS = New CDPulsanti
                PLS.Parametri = New JObject
                PanFF.Controls.Add(PLS)
                PLS.Tag = PanFF
                PLS.Padre = Me
                PLS.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "TABELLAGEN"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim PLS = New CDTabella
                PLS.Parametri = New JObject
                PanFF.Controls.Add(PLS)
                PLS.Tag = PanFF
                PLS.Padre = Me
                PLS.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "TABELLARIEPI"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim PLS = New CDTabellaRiassunto
                PLS.Parametri = New JObject
                PanFF.Controls.Add(PLS)
                PLS.Tag = PanFF
                PLS.Padre = Me
                PLS.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)

            Case "PROMEMORIA"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim PLS = New CDPromemoria
                PLS.Parametri = New JObject
                PanFF.Controls.Add(PLS)
                PLS.Tag = PanFF
                PLS.Padre = Me
                PLS.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
                ' Of the widget-type actions, only the reminder widget is refreshed right after
                ' being placed.
                PLS.AggiornaDati("")
            Case "GRAFICOWIDGET"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim GL = New CDGraficoLinea
                GL.Parametri = New JObject
                PanFF.Controls.Add(GL)
                GL.Tag = PanFF
                GL.Padre = Me
                GL.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "ISTOGRAMMAWIDGET"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim GL = New CDGraficoIstogramma
                GL.Parametri = New JObject
                PanFF.Controls.Add(GL)
                GL.Tag = PanFF
                GL.Padre = Me
                GL.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "TORTAWIDGET"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim GL = New CDGraficoTorta
                GL.Parametri = New JObject
                PanFF.Controls.Add(GL)
                GL.Tag = PanFF
                GL.Padre = Me
                GL.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "INDICATOREWIDGET"
                Dim PanFF As Panel = e.Item.Tag(1)
                PanFF.Controls.Clear()
                Dim GL = New CDIndicatore
                GL.Parametri = New JObject
                PanFF.Controls.Add(GL)
                GL.Tag = PanFF
                GL.Padre = Me
                GL.Dock = DockStyle.Fill
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "PARAMETRI"
                Dim W As IWidget = e.Item.Tag(1)
                ' SalvaDashBoard reads each widget's Parametri after ImpostaParametri returns, so
                ' any change it made to them is saved.
                W.ImpostaParametri()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)

            Case "1Q"
                ' Grid actions follow one order: set TipoGriglia (new layout and Pannelli), reload
                ' the widgets from DashUtente into it, then save. For example, going from 4 to 1
                ' keeps and saves only the first of four widgets.
                TipoGriglia = 1
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "2Q"
                TipoGriglia = 2
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "3Q"
                TipoGriglia = 3
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "4Q"
                TipoGriglia = 4
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "5Q"
                TipoGriglia = 5
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "6Q"
                TipoGriglia = 6
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "7Q"
                TipoGriglia = 7
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "8Q"
                TipoGriglia = 8
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "9Q"
                TipoGriglia = 9
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "10Q"
                TipoGriglia = 10
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "11Q"
                TipoGriglia = 11
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "12Q"
                TipoGriglia = 12
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "13Q"
                TipoGriglia = 13
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)

            Case "14Q"
                TipoGriglia = 14
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "15Q"
                TipoGriglia = 15
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
            Case "16Q"
                TipoGriglia = 16
                Me.CaricaDashBoard()
                SalvaDashBoard(NT.Sistema.NomeUtente, True)
        End Select
    End Sub
    ''' <summary>
    ''' Builds and shows the context popup for one panel. It holds a parameters item for Widget, a
    ''' TYPE submenu of twelve widget kinds that target Pannello, a GRIDSHAPE submenu grouped by
    ''' panel count, and a DEFAULT item for NT.SuperU. Every item's ItemClick goes to
    ''' PremoBottonePOP, which reads the tag array given here.
    ''' </summary>
    Public Sub CreaMenuWidget(Widget As IWidget, Pannello As Panel)


        Dim BP As DevExpress.XtraBars.BarItem
        ' True is passed for the four entries not placed inside a list (this item, TYPE, GRIDSHAPE
        ' and DEFAULT); items and submenus inside a list pass False.
        BP = FM.AggiungiVocePopMenu(NT.TR("PARAMWIDGET"), {"PARAMETRI", Widget}, My.Resources.Resources.equipment32, True)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP

        Dim Vocip As List(Of DevExpress.XtraBars.BarItem) = New List(Of DevExpress.XtraBars.BarItem)

        ' Widget-type tags carry the panel at index 1, where PremoBottonePOP places the new
        ' widget.
        BP = FM.AggiungiVocePopMenu(NT.TR("NOTHINGA"), {"NESSUNWIDGET", Pannello, Widget}, My.Resources.Resources.check_box_empty32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)

        BP = FM.AggiungiVocePopMenu(NT.TR("NOTE"), {"NOTEWIDGET", Pannello, Widget}, My.Resources.Resources.notepad32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)


        BP = FM.AggiungiVocePopMenu(NT.TR("TEXT"), {"TESTOWIDGET", Pannello, Widget}, My.Resources.Resources.document32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)

        BP = FM.AggiungiVocePopMenu(NT.TR("CHART"), {"GRAFICOWIDGET", Pannello, Widget}, My.Resources.Resources.diagram32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)

        BP = FM.AggiungiVocePopMenu(NT.TR("CHARTPIE"), {"TORTAWIDGET", Pannello, Widget}, My.Resources.Resources.piechart32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)

        BP = FM.AggiungiVocePopMenu(NT.TR("CHARTHISTOGRAM"), {"ISTOGRAMMAWIDGET", Pannello, Widget}, My.Resources.Resources.istogramma32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)
        BP = FM.AggiungiVocePopMenu(NT.TR("VALUEGOAL"), {"OBBIETTIVOAWIDGET", Pannello, Widget}, My.Resources.Resources.target24, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)


        BP = FM.AggiungiVocePopMenu(NT.TR("INDICATOR"), {"INDICATOREWIDGET", Pannello, Widget}, My.Resources.Resources.indicatore32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)
        BP = FM.AggiungiVocePopMenu(NT.TR("SUMMARYTABLE"), {"TABELLARIEPI", Pannello, Widget}, My.Resources.Resources.table32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)


        BP = FM.AggiungiVocePopMenu(NT.TR("REMINDER"), {"PROMEMORIA", Pannello, Widget}, My.Resources.Resources.bell32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)



        BP = FM.AggiungiVocePopMenu(NT.TR("TABLE"), {"TABELLAGEN", Pannello, Widget}, My.Resources.Resources.table32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)

        BP = FM.AggiungiVocePopMenu(NT.TR("BUTTONS"), {"BOTTONI", Pannello, Widget}, My.Resources.Resources.button32, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        Vocip.Add(BP)


        FM.AggiungiMenuPopMenu(NT.TR("TYPE"), My.Resources.Resources.dash32, Vocip, True)

        Dim GridType As List(Of DevExpress.XtraBars.BarItem) = New List(Of DevExpress.XtraBars.BarItem)

        ' Grid tags carry only the layout number. The submenus group layouts by how many panels
        ' they make: 1; 2 (2Q, 3Q); 3 (8Q, 9Q); 4 (4Q to 7Q); 5 (10Q, 11Q, 13Q to 16Q); 9 (12Q).
        BP = FM.AggiungiVocePopMenu(NT.TR("1SQUARE"), {"1Q"}, My.Resources.Resources.dash1, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        GridType.Add(BP)


        Dim SottoMenu2 As List(Of DevExpress.XtraBars.BarItem) = New List(Of DevExpress.XtraBars.BarItem)

        BP = FM.AggiungiVocePopMenu("", {"2Q"}, My.Resources.Resources.dash2, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu2.Add(BP)

        BP = FM.AggiungiVocePopMenu("", {"3Q"}, My.Resources.Resources.dash3, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu2.Add(BP)

        Dim MM2 As DevExpress.XtraBars.BarItem = FM.AggiungiMenuPopMenu(NT.TR("2SQUARE"), My.Resources.Resources.dash2, SottoMenu2, False)

        GridType.Add(MM2)
        Dim SottoMenu3 As List(Of DevExpress.XtraBars.BarItem) = New List(Of DevExpress.XtraBars.BarItem)

        BP = FM.AggiungiVocePopMenu("", {"8Q"}, My.Resources.Resources.dash8, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu3.Add(BP)

        BP = FM.AggiungiVocePopMenu("", {"9Q"}, My.Resources.Resources.dash9, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu3.Add(BP)

        Dim MM3 As DevExpress.XtraBars.BarItem = FM.AggiungiMenuPopMenu(NT.TR("3SQUARE"), My.Resources.Resources.dash8, SottoMenu3, False)

        GridType.Add(MM3)


        Dim SottoMenu4 As List(Of DevExpress.XtraBars.BarItem) = New List(Of DevExpress.XtraBars.BarItem)

        BP = FM.AggiungiVocePopMenu("", {"4Q"}, My.Resources.Resources.dash4, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu4.Add(BP)

        BP = FM.AggiungiVocePopMenu("", {"5Q"}, My.Resources.Resources.dash5, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu4.Add(BP)

        BP = FM.AggiungiVocePopMenu("", {"6Q"}, My.Resources.Resources.dash6, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu4.Add(BP)

        BP = FM.AggiungiVocePopMenu("", {"7Q"}, My.Resources.Resources.dash7, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu4.Add(BP)


        Dim MM4 As DevExpress.XtraBars.BarItem = FM.AggiungiMenuPopMenu(NT.TR("4SQUARE"), My.Resources.Resources.dash4, SottoMenu4, False)

        GridType.Add(MM4)


        Dim SottoMenu5 As List(Of DevExpress.XtraBars.BarItem) = New List(Of DevExpress.XtraBars.BarItem)

        BP = FM.AggiungiVocePopMenu("", {"10Q"}, My.Resources.Resources.dash10, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu5.Add(BP)

        BP = FM.AggiungiVocePopMenu("", {"11Q"}, My.Resources.Resources.dash11, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu5.Add(BP)


        BP = FM.AggiungiVocePopMenu("", {"13Q"}, My.Resources.Resources.dash13, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu5.Add(BP)
        BP = FM.AggiungiVocePopMenu("", {"14Q"}, My.Resources.Resources.dash14, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu5.Add(BP)
        BP = FM.AggiungiVocePopMenu("", {"15Q"}, My.Resources.Resources.dash15, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu5.Add(BP)
        BP = FM.AggiungiVocePopMenu("", {"16Q"}, My.Resources.Resources.dash16, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu5.Add(BP)

        Dim MM5 As DevExpress.XtraBars.BarItem = FM.AggiungiMenuPopMenu(NT.TR("5SQUARE"), My.Resources.Resources.dash10, SottoMenu5, False)

        GridType.Add(MM5)


        Dim SottoMenu9 As List(Of DevExpress.XtraBars.BarItem) = New List(Of DevExpress.XtraBars.BarItem)

        BP = FM.AggiungiVocePopMenu("", {"12Q"}, My.Resources.Resources.dash12, False)
        AddHandler BP.ItemClick, AddressOf PremoBottonePOP
        SottoMenu9.Add(BP)

        Dim MM9 As DevExpress.XtraBars.BarItem = FM.AggiungiMenuPopMenu(NT.TR("9SQUARE"), My.Resources.Resources.dash12, SottoMenu9, False)

        GridType.Add(MM9)

        FM.AggiungiMenuPopMenu(NT.TR("GRIDSHAPE"), My.Resources.Resources.gridw32, GridType, True)


        If NT.SuperU Then


            BP = FM.AggiungiVocePopMenu(NT.TR("SETDEFDASHBOARD"), {"DEFAULT"}, My.Resources.Resources.flag32, True)
            AddHandler BP.ItemClick, AddressOf PremoBottonePOP


        End If


        ' The items in FM.BottoniMenuPop are added to FM.PM, which then opens at the current mouse
        ' position in screen coordinates.
        CType(FM.PM, DevExpress.XtraBars.PopupMenuBase).AddItems(FM.BottoniMenuPop.ToArray())
        FM.PM.ShowPopup(MousePosition)
    End Sub


    ''' <summary>
    ''' Returns True without running StringaSQL; widget content is refreshed through AggiornaDati
    ''' instead.
    ''' </summary>
    Public Function CaricaDati(StringaSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean Implements IPagina.CaricaDati
        Return True

    End Function


    ''' <summary>
    ''' These integers are what saved dashboards store as TYPE, both in so_dashboard and under USERS
    ''' in so_forms, so renumbering a member changes which widget old JSON loads.
    ''' </summary>
    Enum TipoWidget
        Nessuno = 0
        GraficoIstogramma = 1
        Note = 2
        ObbiettivoRotondo = 3
        GraficoTorta = 4
        GraficoLinea = 5
        Indicatore = 6
        TabellaRiepilogativa = 7
        Promemoria = 8
        TabellaGenerica = 9
        Testo = 10
        Pulsanti = 11
    End Enum
    ''' <summary>
    ''' The tab header is hidden; the layout built by TipoGriglia sits in XtraTabPage1.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False
        Me.BackColor = NT.ColoreSfondo

    End Sub

    Public Pannelli As List(Of Panel) = New List(Of Panel)

    ' Panels and page controls dropped by the last grid change, kept until CaricaDashBoard has
    ' handled their widgets and released them.
    Private PannelliPrecedenti As List(Of Panel) = New List(Of Panel)
    Private ControlliPrecedenti As List(Of Control) = New List(Of Control)

    ''' <summary>
    ''' Creates one white panel docked in the given cell with the given margin and appends it to
    ''' Pannelli, so the call order in TipoGriglia fixes the widget order.
    ''' </summary>
    Private Function AggiungiPannello(LA1 As TableLayoutPanel, IndiceColonna As Integer, IndiceRiga As Integer, Margini As Padding) As Panel
        Dim P1 As New Panel
        P1.BackColor = Color.White

        P1.Margin = Margini
        LA1.Controls.Add(P1, IndiceColonna, IndiceRiga)
        P1.Dock = DockStyle.Fill

        Pannelli.Add(P1)
        Return P1
    End Function
    ''' <summary>
    ''' Each added row gets a 100 percent style, and TableLayoutPanel shares space among percent
    ''' rows in proportion. Two rows at 100 split the height in half; a row later set to 33 beside
    ''' one at 100 gets about a quarter.
    ''' </summary>
    Private Sub AggiungiRiga(LA1 As TableLayoutPanel)
        LA1.RowCount += 1
        LA1.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
    End Sub


    ''' <summary>
    ''' Same proportional rule for columns: with one column at 100 and one set to 25, as in layouts
    ''' 5, 10 and 11, the widths split about 80/20.
    ''' </summary>
    Private Sub AggiungiColonna(LA1 As TableLayoutPanel)
        LA1.ColumnCount += 1
        LA1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
    End Sub

    ''' <summary>
    ''' Layout number, saved as GRIDTYPE; the setter builds a layout for values 1 to 16.
    ''' </summary>
    Private _TipoGriglia As Integer = 1
    ''' <summary>
    ''' Assigning a value rebuilds the layout but places no widgets, so CaricaDashBoard must run
    ''' afterwards. A value outside 1 to 16 matches no case, leaving Pannelli empty, so no widget is
    ''' placed and the next save writes an empty WIDGET array.
    ''' </summary>
    Public Property TipoGriglia As Integer
        Get
            Return _TipoGriglia
        End Get

        Set(value As Integer)
            _TipoGriglia = value

            ' Only XtraTabPage1 receives the new table. Pannelli is cleared with it; panels and
            ' controls from the previous layout are kept aside for CaricaDashBoard.
            PannelliPrecedenti.AddRange(Pannelli)
            For Each C As Control In XtraTabPage1.Controls
                ControlliPrecedenti.Add(C)
            Next
            For Each C As Control In XtraTabPage2.Controls
                ControlliPrecedenti.Add(C)
            Next
            XtraTabPage1.Controls.Clear()
            XtraTabPage2.Controls.Clear()
            Pannelli.Clear()

            Dim LA1 As New TableLayoutPanel
            LA1.BackColor = NT.ColoreSfondo
            ' Margins are 10 on the page edges and 5 between panels, so neighbouring panels are 5
            ' + 5 = 10 apart, the same as the outer border.
            Select Case TipoGriglia
                ' One panel filling the page.
                Case 1
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10))


                ' Two rows with one panel each, top panel first.
                Case 2
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 10, 5))
                    Me.AggiungiPannello(LA1, 0, 1, New Padding(10, 10, 10, 5))

                ' Two columns side by side, left panel first.
                Case 3
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 5, 10))
                    Me.AggiungiPannello(LA1, 1, 0, New Padding(5, 10, 10, 10))
                ' 2x2 grid, in the order top-left, top-right, bottom-left, bottom-right.
                Case 4
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 5, 5))
                    Me.AggiungiPannello(LA1, 1, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiPannello(LA1, 0, 1, New Padding(10, 5, 5, 10))
                    Me.AggiungiPannello(LA1, 1, 1, New Padding(5, 5, 10, 10))

                ' Wide left panel and a right column set to 25 against 100, about 20 percent,
                ' split into three rows: four panels, left first, then right from the top.
                Case 5
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiColonna(LA1)
                    LA1.ColumnStyles(1).Width = 25

                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 5, 10))
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 1, 0)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiRiga(LA1r2)
                    Me.AggiungiRiga(LA1r2)
                    Me.AggiungiRiga(LA1r2)
                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiPannello(LA1r2, 0, 1, New Padding(5, 5, 10, 5))
                    Me.AggiungiPannello(LA1r2, 0, 2, New Padding(5, 5, 10, 10))
                ' Short top row of three panels (33 against 100, about a quarter of the height)
                ' above one wide panel; the top three come first in Pannelli.
                Case 6
                    Me.AggiungiRiga(LA1)
                    LA1.RowStyles(0).Height = 33
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 0)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 1, 0, New Padding(5, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 2, 0, New Padding(5, 10, 10, 5))

                    Me.AggiungiRiga(LA1)
                    Me.AggiungiPannello(LA1, 0, 1, New Padding(10, 5, 10, 10))

                ' One wide panel above a short row of three: four panels, the wide one first.
                Case 7
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 10, 5))
                    Me.AggiungiRiga(LA1)
                    LA1.RowStyles(1).Height = 33
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 1)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)

                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 5, 5, 10))
                    Me.AggiungiPannello(LA1r2, 1, 0, New Padding(5, 5, 5, 10))
                    Me.AggiungiPannello(LA1r2, 2, 0, New Padding(5, 5, 10, 10))


                ' Three equal columns.
                Case 8
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiColonna(LA1)
                    LA1.ColumnStyles(0).Width = 33
                    LA1.ColumnStyles(1).Width = 33
                    LA1.ColumnStyles(2).Width = 33
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 5, 10))
                    Me.AggiungiPannello(LA1, 1, 0, New Padding(5, 10, 5, 10))
                    Me.AggiungiPannello(LA1, 2, 0, New Padding(5, 10, 10, 10))

                ' Three equal rows.
                Case 9
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiRiga(LA1)
                    LA1.RowStyles(0).Height = 33
                    LA1.RowStyles(1).Height = 33
                    LA1.RowStyles(2).Height = 33
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 10, 5))
                    Me.AggiungiPannello(LA1, 0, 1, New Padding(10, 5, 10, 5))
                    Me.AggiungiPannello(LA1, 0, 2, New Padding(10, 5, 10, 10))

                    '10QUADRATINI PAGINA
                Case 10
                    ' Five panels: two side by side on the left, then three stacked in the right
                    ' column set to 25 against 100.
                    Me.AggiungiColonna(LA1)
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 0)
                    LA1r2.Dock = DockStyle.Fill

                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 10, 5, 10))

                    Me.AggiungiPannello(LA1r2, 1, 0, New Padding(5, 10, 5, 10))

                    Me.AggiungiColonna(LA1)
                    LA1.ColumnStyles(1).Width = 25
                    Dim LA1r3 As New TableLayoutPanel
                    LA1r3.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r3, 1, 0)
                    LA1r3.Dock = DockStyle.Fill
                    Me.AggiungiRiga(LA1r3)
                    Me.AggiungiRiga(LA1r3)
                    Me.AggiungiRiga(LA1r3)
                    Me.AggiungiPannello(LA1r3, 0, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiPannello(LA1r3, 0, 1, New Padding(5, 5, 10, 5))
                    Me.AggiungiPannello(LA1r3, 0, 2, New Padding(5, 5, 10, 10))

                    '11QUADRATINI PAGINA
                Case 11
                    ' Five panels: two stacked on the left, then three stacked in the narrow right
                    ' column.
                    Me.AggiungiColonna(LA1)
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 0)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiRiga(LA1r2)
                    Me.AggiungiRiga(LA1r2)

                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 0, 1, New Padding(10, 5, 5, 10))

                    Me.AggiungiColonna(LA1)
                    LA1.ColumnStyles(1).Width = 25
                    Dim LA1r3 As New TableLayoutPanel
                    LA1r3.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r3, 1, 0)
                    LA1r3.Dock = DockStyle.Fill
                    Me.AggiungiRiga(LA1r3)
                    Me.AggiungiRiga(LA1r3)
                    Me.AggiungiRiga(LA1r3)
                    Me.AggiungiPannello(LA1r3, 0, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiPannello(LA1r3, 0, 1, New Padding(5, 5, 10, 5))
                    Me.AggiungiPannello(LA1r3, 0, 2, New Padding(5, 5, 10, 10))

                    '12QUADRATINI PAGINA
                Case 12
                    ' Nine panels in a 3x3 grid, added row by row, so WIDGET index 4 is the
                    ' centre.
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiColonna(LA1)
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiRiga(LA1)
                    Me.AggiungiPannello(LA1, 0, 0, New Padding(10, 10, 5, 5))
                    Me.AggiungiPannello(LA1, 1, 0, New Padding(5, 10, 5, 5))
                    Me.AggiungiPannello(LA1, 2, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiPannello(LA1, 0, 1, New Padding(10, 5, 5, 5))
                    Me.AggiungiPannello(LA1, 1, 1, New Padding(5, 5, 5, 5))
                    Me.AggiungiPannello(LA1, 2, 1, New Padding(5, 5, 10, 5))
                    Me.AggiungiPannello(LA1, 0, 2, New Padding(10, 5, 5, 10))
                    Me.AggiungiPannello(LA1, 1, 2, New Padding(5, 5, 5, 10))
                    Me.AggiungiPannello(LA1, 2, 2, New Padding(5, 5, 10, 10))
                    '13QUADRATINI PAGINA
                Case 13
                    ' Five panels: a short top row of three over a bottom row of two.
                    Me.AggiungiRiga(LA1)
                    LA1.RowStyles(0).Height = 33
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 0)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 1, 0, New Padding(5, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 2, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiRiga(LA1)
                    Dim LA1r3 As New TableLayoutPanel
                    LA1r3.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r3, 0, 1)
                    LA1r3.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r3)
                    Me.AggiungiColonna(LA1r3)

                    Me.AggiungiPannello(LA1r3, 0, 0, New Padding(10, 5, 5, 10))
                    Me.AggiungiPannello(LA1r3, 1, 0, New Padding(5, 5, 10, 10))

                Case 14
                    ' Five panels: a short top row of three over two stacked rows.
                    Me.AggiungiRiga(LA1)
                    LA1.RowStyles(0).Height = 33
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 0)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 1, 0, New Padding(5, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 2, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiRiga(LA1)
                    Dim LA1r3 As New TableLayoutPanel
                    LA1r3.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r3, 0, 1)
                    LA1r3.Dock = DockStyle.Fill
                    Me.AggiungiRiga(LA1r3)
                    Me.AggiungiRiga(LA1r3)

                    Me.AggiungiPannello(LA1r3, 0, 0, New Padding(10, 5, 10, 5))
                    Me.AggiungiPannello(LA1r3, 0, 1, New Padding(10, 10, 10, 5))
                Case 15
                    ' Five panels: a row of two over a short bottom row of three.
                    Me.AggiungiRiga(LA1)
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 0)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiColonna(LA1r2)
                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 10, 5, 5))
                    Me.AggiungiPannello(LA1r2, 1, 0, New Padding(5, 10, 10, 5))
                    Me.AggiungiRiga(LA1)
                    LA1.RowStyles(1).Height = 33
                    Dim LA1r3 As New TableLayoutPanel
                    LA1r3.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r3, 0, 1)
                    LA1r3.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r3)
                    Me.AggiungiColonna(LA1r3)
                    Me.AggiungiColonna(LA1r3)
                    Me.AggiungiPannello(LA1r3, 0, 0, New Padding(10, 5, 5, 10))
                    Me.AggiungiPannello(LA1r3, 1, 0, New Padding(5, 5, 5, 10))
                    Me.AggiungiPannello(LA1r3, 2, 0, New Padding(5, 5, 10, 10))

                Case 16
                    ' Five panels: two stacked rows over a short bottom row of three.
                    Me.AggiungiRiga(LA1)
                    Dim LA1r2 As New TableLayoutPanel
                    LA1r2.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r2, 0, 0)
                    LA1r2.Dock = DockStyle.Fill
                    Me.AggiungiRiga(LA1r2)
                    Me.AggiungiRiga(LA1r2)
                    Me.AggiungiPannello(LA1r2, 0, 0, New Padding(10, 10, 10, 5))
                    Me.AggiungiPannello(LA1r2, 0, 1, New Padding(10, 5, 10, 5))
                    Me.AggiungiRiga(LA1)
                    LA1.RowStyles(1).Height = 33
                    Dim LA1r3 As New TableLayoutPanel
                    LA1r3.Margin = New Padding(0)
                    LA1.Controls.Add(LA1r3, 0, 1)
                    LA1r3.Dock = DockStyle.Fill
                    Me.AggiungiColonna(LA1r3)
                    Me.AggiungiColonna(LA1r3)
                    Me.AggiungiColonna(LA1r3)
                    Me.AggiungiPannello(LA1r3, 0, 0, New Padding(10, 5, 5, 10))
                    Me.AggiungiPannello(LA1r3, 1, 0, New Padding(5, 5, 5, 10))
                    Me.AggiungiPannello(LA1r3, 2, 0, New Padding(5, 5, 10, 10))

            End Select

            ' Only the outer table is added to the page; nested tables were added into it as
            ' cells.
            XtraTabPage1.Controls.Add(LA1)
            LA1.Dock = DockStyle.Fill

        End Set
    End Property

    ''' <summary>
    ''' Passes NomeTabella to every widget's AggiornaDati in Pannelli order. The loop sits inside
    ''' the Try, so the first widget that throws shows its message and the remaining widgets are not
    ''' refreshed.
    ''' </summary>
    Public Shadows Sub AggiornaDati(NomeTabella As String) Implements IPagina.AggiornaDati
        Try
            For Each Pannello In Pannelli
                CType(Pannello.Controls(0), IWidget).AggiornaDati(NomeTabella)
            Next

        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub
End Class
