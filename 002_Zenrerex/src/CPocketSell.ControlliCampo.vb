' These are members of the CPocketSell partial class that cover applying a downloaded update, path
' settings, pick-from-list dialogs, styling and layout of mobile field editors, and opening e-mail
' actions. InstallaAggiornamento takes the version from the VERS files in the temp update folder
' and passes it to SalvaVersioneProgramma, which writes VERS.TXT under PercorsoProgramma.
' SceltaArchivio and SceltaCampo both fill a single-selection FSceltaSuTabella grid and return the
' chosen text. The field helpers act on late-bound DevExpress editors using class-wide colours and
' fonts. The two e-mail methods build one shared popup menu whose clicks go to
' PremoBottonePOPDettaglio.
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports FastColoredTextBoxNS
Imports MoonSharp.Interpreter
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports TXTextControl

Partial Class CPocketSell

    ''' <summary>
    ''' Reads manifest.txt, then takes the largest number found after the first underscore in any
    ''' file name starting with VERS. For example, names VERS_12 and VERS_15 give 15. It saves that
    ''' number only if it is higher than VersioneProgramma, then empties the temp folder. Any
    ''' exception, such as a missing manifest or a VERS name with no numeric part, ends the method
    ''' before the folder is emptied.
    ''' </summary>
    Public Sub InstallaAggiornamento()

        Try

            Dim ResConf As Dictionary(Of String, Object)
            ' The manifest is JSON whose "PACK" entry is read as a sequence of objects, each with
            ' an "NF" key.
            ResConf = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(System.IO.File.ReadAllText(MMain.NT.PercorsoTempUpdate & "manifest.txt"))

            Dim js As JObject
            For Each js In ResConf("PACK")
                If Not UCase(js("NF").ToString) = UCase(MMain.NomeProgramma) & ".EXE" And Not UCase(js("NF").ToString) = "UPOK.EXE" Then

                End If
            Next



            ' Starting at 0 means that with no VERS file, or only non-positive suffixes, the
            ' stored version is left untouched.
            Dim VersioneVero As Integer = 0

            For Each FileAggiorn As String In Directory.GetFiles(MMain.NT.PercorsoTempUpdate)
                Dim Percorso As DatPercorsoFile = MMain.NT.SmontaPercorso(FileAggiorn)
                ' Only the first four characters are compared, upper-cased, so "vers_7" also
                ' matches, as does any longer name beginning with those letters.
                If UCase(Mid(Percorso.NomeFile, 1, 4)) = "VERS" Then
                    Dim SpzA() As String = Split(Percorso.NomeFile, "_")
                    ' CInt throws on a non-numeric part, and Split gives no index 1 when the name
                    ' has no underscore; either failure jumps to the Catch.
                    If CInt(SpzA(1)) > VersioneVero Then
                        VersioneVero = CInt(SpzA(1))
                    End If
                End If

            Next


            ' The saved version can only go up here, never down.
            If VersioneVero > VersioneProgramma Then
                SalvaVersioneProgramma(VersioneVero)
            End If
            SvuotaTEMPUPDATE()

        Catch ex As Exception

        End Try
    End Sub

    Public Property PercorsoDesktop() As String
        Get
            Return _PercorsoDesktop
        End Get
        Set(Value As String)
            _PercorsoDesktop = Value
        End Set
    End Property

    Public Property PercorsoRewind() As String
        Get
            Return _PercorsoRewind
        End Get
        Set(Value As String)
            _PercorsoRewind = Value
        End Set
    End Property

    Public Property PercorsoProgramma() As String
        Get
            Return _PercorsoProgramma
        End Get
        Set(Value As String)
            _PercorsoProgramma = Value
            ' Every assignment of the program path re-reads the PC serial, so SerialePC follows
            ' the latest path.
            SerialePC = LeggiSerialePC()
        End Set
    End Property

    ''' <summary>
    ''' Shows a picker of the non-deleted archive names saved for NomeTabella and returns the chosen
    ''' name. It returns "" if the grid column cannot be added or the dialog is closed with X.
    ''' </summary>
    Public Function SceltaArchivio(NomeTabella As String) As String


        Dim sc As New FSceltaSuTabella
        sc.Text = TR("ARCHIVETABLE") & " " & NomeTabella

        ' This table defines only archivename, yet the loop below also writes gguid, NN and CC.
        ' Those columns must therefore exist in TabellaDati once it is assigned.
        Dim ValueColR As New DataTable
        Dim Ncdv As New DataColumn
        Ncdv.Caption = TR("ARCHIVE")
        Ncdv.ColumnName = "archivename"
        Ncdv.DataType = Type.GetType("System.String")
        ValueColR.Columns.Add(Ncdv)

        ' A Nothing result means the column was not added, and the message is read from the shared
        ' Errore object.
        If IsNothing(DB.AggiungiColonnaGriglia(Sistema,
                                           sc.CTabella1.VistaGriglia,
                                           sc.CTabella1,
                                           New CDati.CCampo(CDati.TipoCampo.Testo, "archivename", TR("ARCHIVE"), 0),
                                           True, Errore, False)) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Return ""
        End If

        sc.SelezioneSingola = True

        sc.CTabella1.TabellaDati = ValueColR

        Dim dt As DataTable

        ' Doubling apostrophes keeps a name like a'b inside the SQL literal as a''b. eli=0 keeps
        ' only rows not flagged, sorted by name.
        dt = Sistema.Tabella("SELECT * From so_archives WHERE tablename='" & Replace(NomeTabella, "'", "''") & "' AND eli=0 order by archivename")

        For Each rw As DataRow In dt.Rows

            ' Rows already marked Deleted in the fetched table are not offered.
            If rw.RowState <> DataRowState.Deleted Then

                Dim ro As DataRow = sc.CTabella1.TabellaDati.NewRow

                ' Each picker row gets a fresh GUID and starts unticked (NN False) with CC 0.
                ro("gguid") = Guid.NewGuid.ToString
                ro("NN") = False
                ro("CC") = 0
                ro("archivename") = rw("archivename")

                sc.CTabella1.TabellaDati.Rows.Add(ro)

            End If
        Next


        ' ShowDialog blocks until the user closes the picker, so the checks below see the final
        ' choice.
        sc.ShowDialog()

        If sc.ChiusoConX Then
            Return ""
        End If

        Return sc.RigaSelezionata("archivename")
    End Function
    ''' <summary>
    ''' Same picker as SceltaArchivio, but filled from the given list instead of the database, with
    ''' an auto-filter row so the user can type to narrow it. Empty strings in the list still become
    ''' selectable rows.
    ''' </summary>
    Public Function SceltaCampo(NomeTabella As String, Lista As List(Of String)) As String


        Dim sc As New FSceltaSuTabella
        sc.Text = TR("FIELDTABLE") & " " & NomeTabella

        Dim ValueColR As New DataTable
        Dim Ncdv As New DataColumn
        Ncdv.Caption = TR("FIELD")
        Ncdv.ColumnName = "nomecampo"
        Ncdv.DataType = Type.GetType("System.String")
        ValueColR.Columns.Add(Ncdv)

        If IsNothing(DB.AggiungiColonnaGriglia(Sistema,
                                           sc.CTabella1.VistaGriglia,
                                           sc.CTabella1,
                                           New CDati.CCampo(CDati.TipoCampo.Testo, "nomecampo", TR("FIELDNAME"), 0),
                                           False, Errore, False)) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Return ""
        End If

        sc.SelezioneSingola = True

        sc.CTabella1.TabellaDati = ValueColR

        sc.CTabella1.VistaGriglia.OptionsView.ShowAutoFilterRow = True
        For Each rw As String In Lista

            Dim ro As DataRow = sc.CTabella1.TabellaDati.NewRow

            ro("gguid") = Guid.NewGuid.ToString
            ro("NN") = False
            ro("CC") = 0

            If rw = "" Then
                ro("nomecampo") = ""
            Else
                ro("nomecampo") = rw
            End If

            sc.CTabella1.TabellaDati.Rows.Add(ro)

        Next


        sc.ShowDialog()

        If sc.ChiusoConX Then
            Return ""
        End If

        Return sc.RigaSelezionata("nomecampo")
    End Function

    ''' <summary>
    ''' Hides the editor and marks the wrapper grey with a white label so a field the user may not
    ''' see stays visibly distinct.
    ''' </summary>
    Public Sub StileControlloCampoNONVisualizzabile(ControlloCampo As Object, ControlloEtichetta As DevExpress.XtraEditors.LabelControl, Controllo As IControlloCampo)
        ControlloCampo.visible = False
        Controllo.ColoreSfondoCampo = Color.Gray
        ControlloEtichetta.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Applies the field's style dictionary: CDT text colour, CDS background, CTE label colour and
    ''' CBO border. Each value goes through CInt into COLORE, and each missing key falls back to the
    ''' class default. TF 1 gives bold, 2 gives italic, and any other value leaves the font as set
    ''' at initialisation.
    ''' </summary>
    Public Sub StileControlloCampoMobile(ControlloCampo As Object, ControlloEtichetta As DevExpress.XtraEditors.LabelControl, Campo As CDati.CCampoControllo, Controllo As IControlloCampo)

        ' With these Use flags off, the appearance colours and font set below would be ignored in
        ' favour of the skin's defaults.
        ControlloCampo.Properties.Appearance.Options.UseForeColor = True
        ControlloCampo.Properties.Appearance.Options.UseBackColor = True
        ControlloCampo.Properties.Appearance.Options.UseFont = True

        ' The tooltip shows the underlying field name in brackets, so the user can tell which
        ' column a label refers to.
        ControlloEtichetta.ToolTip = "[" & Campo.NomeCampo & "]"

        If Campo.Stile.ContainsKey("CDT") Then
            ControlloCampo.Properties.Appearance.ForeColor = COLORE(CInt(Campo.Stile("CDT")))
        Else
            ControlloCampo.Properties.Appearance.ForeColor = ColoreTestoCampo
        End If

        If Campo.Stile.ContainsKey("CDS") Then
            ControlloCampo.Properties.Appearance.BackColor = COLORE(CInt(Campo.Stile("CDS")))
        Else
            ControlloCampo.Properties.Appearance.BackColor = ColoreSfondoCampo
        End If

        ' The resolved background is copied onto the wrapper so it matches the editor, including
        ' when the default colour was used.
        Controllo.ColoreSfondoCampo = ControlloCampo.Properties.Appearance.BackColor

        If Campo.Stile.ContainsKey("CTE") Then
            ControlloEtichetta.ForeColor = COLORE(CInt(Campo.Stile("CTE")))
        Else
            ControlloEtichetta.ForeColor = ColoreEtichettaCampo
        End If

        If Campo.Stile.ContainsKey("CBO") Then
            Controllo.ColoreBordo = COLORE(CInt(Campo.Stile("CBO")))
        Else
            Controllo.ColoreBordo = ColoreBordoControllo
        End If

        Select Case Campo.Stile("TF")
            Case 1
                ControlloCampo.Properties.Appearance.Font = New Font(FontCampoMobile.Name, FontCampoMobile.Size, FontStyle.Bold)
            Case 2
                ControlloCampo.Properties.Appearance.Font = New Font(FontCampoMobile.Name, FontCampoMobile.Size, FontStyle.Italic)
            Case Else

        End Select

        ControlloEtichetta.Text = Campo.EtichettaCampo

    End Sub

    ''' <summary>
    ''' Sets the shared focus colours, skin, borderless look and fonts on a field editor, and aligns
    ''' its label to the top. Field-specific styling comes afterwards from
    ''' StileControlloCampoMobile.
    ''' </summary>
    Public Sub InizializzaControlloCampo(ControlloCampo As Object, ControlloEtichetta As DevExpress.XtraEditors.LabelControl, ControlloPadre As Control)

        ControlloCampo.Properties.AppearanceFocused.Options.UseBackColor = True
        ControlloCampo.Properties.AppearanceFocused.Options.UseForeColor = True
        ControlloCampo.Properties.AppearanceFocused.BackColor = ColoreFocusCampo
        ControlloCampo.Properties.AppearanceFocused.ForeColor = ColoreTestoFocusCampo

        ControlloCampo.Properties.LookAndFeel.SkinName = SkinControllo
        ControlloCampo.BorderStyle = BorderStyles.NoBorder

        ControlloEtichetta.Appearance.Font = FontEtichettaMobile
        ControlloCampo.Font = FontCampoMobile

        ControlloEtichetta.ForeColor = ColoreEtichettaCampo

        ControlloEtichetta.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Default
        ControlloEtichetta.Appearance.Options.UseTextOptions = True
        ControlloEtichetta.Appearance.TextOptions.VAlignment = VertAlignment.Top

    End Sub

    ''' <summary>
    ''' Brings the tab page holding the field to the front in its detail view. Only CDettaglio and
    ''' CDettaglioMobile are handled; any other detail type, or a missing page, leaves the tabs
    ''' unchanged.
    ''' </summary>
    Public Sub TabCampo(ControlloCampo As IControlloCampo)
        If Not IsNothing(ControlloCampo.PaginaTab) AndAlso Not IsNothing(ControlloCampo.Dettaglio) Then

            If TypeOf ControlloCampo.Dettaglio Is CDettaglio Then
                CType(ControlloCampo.Dettaglio, CDettaglio).ContenitoreTAB.SelectedTabPage = ControlloCampo.PaginaTab

            End If
            If TypeOf ControlloCampo.Dettaglio Is CDettaglioMobile Then
                CType(ControlloCampo.Dettaglio, CDettaglioMobile).ContenitoreTAB.SelectedTabPage = ControlloCampo.PaginaTab
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints the wrapper with the editor's focused background and scrolls the container so the
    ''' field is in view. Math.Abs is needed because AutoScrollPosition reads back negative offsets.
    ''' Example: Top 500, height 40, scroll 100 and Bottom 400 give 540 &gt; 500, so it scrolls to
    ''' 490. With Top 50 the field is above 100, so it scrolls to 40.
    ''' </summary>
    Public Sub FocusCampo(ControlloCampo As Control, ControlloFocus As Object, ContenitoreScroll As DevExpress.XtraEditors.XtraScrollableControl)
        ControlloCampo.BackColor = ControlloFocus.Properties.AppearanceFocused.BackColor

        If Not IsNothing(ContenitoreScroll) Then
            If ControlloCampo.Top + ControlloFocus.Height > Math.Abs(ContenitoreScroll.AutoScrollPosition.Y) + ContenitoreScroll.Bottom Then
                ContenitoreScroll.AutoScrollPosition = New Point(0, ControlloCampo.Top - 10)

            ElseIf ControlloCampo.Top < Math.Abs(ContenitoreScroll.AutoScrollPosition.Y) Then
                ContenitoreScroll.AutoScrollPosition = New Point(0, ControlloCampo.Top - 10)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Lays out label and editor inside the parent. On Error Resume Next lets any failing
    ''' assignment be skipped while the rest still run. A CCheck parent gets a 50-wide box at x 20
    ''' with the label spanning the parent. Otherwise the editor spans the width minus 2. The label
    ''' is 16 high at (5,2), so the editor starts at 19. A parent 60 high gives the editor a height
    ''' of 40.
    ''' </summary>
    Public Sub RidimensionaCampo(ControlloCampo As Control, ControlloEtichetta As DevExpress.XtraEditors.LabelControl, ControlloPadre As Control)

        On Error Resume Next

        If TypeOf ControlloPadre Is CCheck Then
            ControlloCampo.Left = 20
            ControlloCampo.Width = 50
            ControlloEtichetta.Width = ControlloPadre.Width - 2
        Else
            ControlloCampo.Left = 1
            ControlloCampo.Width = ControlloPadre.Width - 2
            ControlloEtichetta.Width = ControlloCampo.Width - 2
        End If

        ControlloEtichetta.Height = 16
        ControlloEtichetta.Left = 5
        ControlloEtichetta.Top = 2

        ControlloCampo.Top = ControlloEtichetta.Top + ControlloEtichetta.Height + 1
        ControlloCampo.Height = ControlloPadre.Height - ControlloCampo.Top - 1

    End Sub

    ''' <summary>
    ''' Replaces VERS.TXT with the bare number and updates the in-memory version. PercorsoProgramma
    ''' must end with a path separator, because the file name is appended directly.
    ''' </summary>
    Public Sub SalvaVersioneProgramma(Versione As Integer)

        If System.IO.File.Exists(PercorsoProgramma & "VERS.TXT") Then
            System.IO.File.Delete(PercorsoProgramma & "VERS.TXT")
        End If

        System.IO.File.WriteAllText(PercorsoProgramma & "VERS.TXT", Versione.ToString)

        VersioneProgramma = Versione
    End Sub

    ''' <summary>
    ''' Returns False with a message when the address is empty, and with code E115 on an exception.
    ''' With no templates for the table, it opens the mail popup addressed to Email. Otherwise it
    ''' offers an empty entry plus one entry per template. True means the popup or menu was shown,
    ''' not that a mail was sent.
    ''' </summary>
    Public Function InviaEmailBaseDaDettaglio(NomeTabella As String, Email As String, Dettaglio As IDettaglio, ByRef errore As CErrore) As Boolean
        errore.Reset()
        If Email = "" Then
            errore.MessaggioErrore = TR("NOADDRESSMAIL")
            Return False
        End If
        Try

            Dim dt As DataTable = Sistema.Tabella("SELECT * FROM so_mails WHERE tablename='" & Replace(NomeTabella, "'", "''") & "' AND eli=0 ORDER by mailname")

            If dt.Rows.Count = 0 Then
                Dim CIM As New CInviaMail
                CIM.AddRecipientTo(Email)
                CIM.SendMailPopup("", "")
            Else

                ' The menu is cleared first so entries from a previous call do not pile up in
                ' BottoniMenuPop.
                FM.ResettaPopMenu()

                ' The tag carries the detail, the action name, the address and the template data
                ' (Nothing for the empty entry). PremoBottonePOPDettaglio reads it when the entry
                ' is clicked.
                Dim ButEmpty As BarItem = FM.AggiungiVocePopMenu(TR("EMPTY2"), New Object() {Dettaglio, "INVIAMAILTEMPLATE", Email, Nothing}, My.Resources.Resources.inbox32b, True)

                AddHandler ButEmpty.ItemClick, AddressOf PremoBottonePOPDettaglio

                For Each rw As DataRow In dt.Rows

                    ' Template name, gguid and mailwindows are passed on, with the name also used
                    ' as the entry caption.
                    Dim Tag() As Object = New Object() {rw("mailname"), rw("gguid"), rw("mailwindows")}

                    Dim But As BarItem = FM.AggiungiVocePopMenu(CStr(Tag(0)), New Object() {Dettaglio, "INVIAMAILTEMPLATE", Email, Tag}, My.Resources.Resources.inbox32b, True)

                    AddHandler But.ItemClick, AddressOf PremoBottonePOPDettaglio

                Next
                ' The popup opens at the current mouse position, and only when it has entries.
                If FM.BottoniMenuPop.Count > 0 Then
                    FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                    FM.PM.ShowPopup(Control.MousePosition)
                End If
            End If
            dt = Nothing
        Catch ex As Exception
            errore.CodiceErrore = "E115"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Same flow as InviaEmailBaseDaDettaglio, with error code E116. Here the detail slot is
    ''' Nothing, the action is INVIAMAILTEMPLATERIGA, and the grid row is added as a fifth tag
    ''' element for the click handler.
    ''' </summary>
    Public Function InviaEmailBaseDaRiga(NomeTabella As String, Email As String, Riga As DataRow, ByRef errore As CErrore) As Boolean
        errore.Reset()
        If Email = "" Then
            errore.MessaggioErrore = TR("NOADDRESSMAIL")
            Return False
        End If
        Try

            Dim dt As DataTable = Sistema.Tabella("SELECT * FROM so_mails WHERE tablename='" & Replace(NomeTabella, "'", "''") & "' AND eli=0 ORDER by mailname")

            If dt.Rows.Count = 0 Then
                Dim CIM As New CInviaMail
                CIM.AddRecipientTo(Email)
                CIM.SendMailPopup("", "")
            Else

                FM.ResettaPopMenu()

                Dim ButEmpty As BarItem = FM.AggiungiVocePopMenu(TR("EMPTY2"), New Object() {Nothing, "INVIAMAILTEMPLATERIGA", Email, Nothing, Riga}, My.Resources.Resources.inbox32b, True)

                AddHandler ButEmpty.ItemClick, AddressOf PremoBottonePOPDettaglio

                For Each rw As DataRow In dt.Rows

                    Dim Tag() As Object = New Object() {rw("mailname"), rw("gguid"), rw("mailwindows")}

                    Dim But As BarItem = FM.AggiungiVocePopMenu(CStr(Tag(0)), New Object() {Nothing, "INVIAMAILTEMPLATERIGA", Email, Tag, Riga}, My.Resources.Resources.inbox32b, True)

                    AddHandler But.ItemClick, AddressOf PremoBottonePOPDettaglio

                Next
                If FM.BottoniMenuPop.Count > 0 Then
                    FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                    FM.PM.ShowPopup(Control.MousePosition)
                End If
            End If
            dt = Nothing
        Catch ex As Exception
            errore.CodiceErrore = "E116"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Hashes the password with BCrypt.Net, which generates a new random salt each time. Two calls
    ''' on the same password therefore give different strings, so checking a password needs BCrypt
    ''' verification rather than string comparison. Any exception yields "".
    ''' </summary>
    Public Function ConvertiPassWordPHP(PassWordInChiaro As String) As String
        Try

            Return BCrypt.Net.BCrypt.HashString(PassWordInChiaro)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
