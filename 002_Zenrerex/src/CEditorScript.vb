' Hosts an options page for editing the scripts stored in so_scripts. A grid (CTabella1) lists
' each script row with its table, name, type label, enabled flag and an edit link that opens
' FEditorScript. CaricaScript fills the grid once. The Aggiungi toolbar button opens a popup menu
' whose items route through PremoBottonePOP to AggiungiNuovaRigaTabella, and Elimina removes rows
' while remembering their gguid. Salva writes each pending row through SalvaRiga, which also keeps
' NT.Sistema.ElencoScript and IndiceScript in step, then deletes the remembered rows;
' ListaTipiScript is the shared map between numeric script types and their translated labels.
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports Newtonsoft.Json
Partial Friend Class CEditorScript
    Inherits UserControl
    Implements IOpzioni

    ''' <summary>
    ''' Keyed by the numeric script type; each value is {TipoScript member, translated label}. Index
    ''' 1 is what the grid shows in tscripttype and what ListaTipiScriptTONumero searches, so keys
    ''' must stay equal to the enum values stored in so_scripts.scripttype.
    ''' </summary>
    Public ListaTipiScript As New Dictionary(Of Integer, Object())
    ''' <summary>
    ''' Guards CaricaScript: it is set to False at the start of the first call, so every later call
    ''' returns True immediately, even if that first load failed.
    ''' </summary>
    Public PrimoCaricamento As Boolean = True
    ''' <summary>
    ''' Gguids of rows removed with the Elimina button. The rows leave the DataTable at once; Salva
    ''' deletes them from so_scripts and clears this list only after every deletion succeeded.
    ''' </summary>
    Private RigheEliminate As New List(Of String)

    ''' <summary>
    ''' Event kinds a script can be attached to. The numeric values are written to
    ''' so_scripts.scripttype, used as ListaTipiScript keys and built into the IndiceScript key, so
    ''' existing numbers must not change; AzioneStampaScheda is 41 although it is declared among the
    ''' card members.
    ''' </summary>
    Enum TipoScript
        Nessuno = 0
        NuovaScheda = 1
        ApriScheda = 2
        PreSalvataggioScheda = 3
        PostSalvataggioScheda = 4
        PreCestinoScheda = 5
        PostCestinoScheda = 6
        RipristinoScheda = 7
        PreEliminazioneScheda = 8
        PostEliminazioneScheda = 9
        PreStampaScheda = 10
        PostStampaScheda = 11
        AzioneScheda = 12
        ChiudiScheda = 13
        AzioneStampaScheda = 41
        ValoreInModificaScheda = 14
        ValoreCambiatoScheda = 15
        PreArchiviazioneScheda = 30
        PostArchiviazioneScheda = 31
        AggiuntaRigaTabella = 16
        PreSalvataggioRigaTabella = 17
        PostSalvataggioRigaTabella = 18
        PreCestinoRitaTabella = 19
        PostCestinoRigaTabella = 20
        RipristinoRigaTabella = 21
        PreEliminazioneRigaTabella = 22
        PostEliminazioneRigaTabella = 23
        AzioneRigaTabella = 24
        ValoreCambiatoRigaTabella = 25
        PreArchiviazioneRiga = 32
        PostArchiviazioneRiga = 33
        AperturaDataBase = 26
        AperturaProgramma = 27
        ChiusuraProgramma = 28
        AzioneProgramma = 29
        RicezioneNuoviDatiSync = 34
        RicezioneAggiornamentiDatiSync = 35
        InizioSincronizzazione = 36
        FineSincronizzazione = 37
        RicezioneEliminazioneDatiSync = 38
        AcquisizioneContatoreScheda = 39
        AcquisizioneContatoreRiga = 40
        PreStampaRiga = 42
        PostStampaRiga = 43
        PulsanteScheda = 44
        PulsanteProgramma = 45
    End Enum

    ''' <summary>
    ''' Reports pending changes: true when any live row still carries NN = True (not yet written by
    ''' SalvaRiga), or when the grid control's own flag is set, which the Elimina button sets and
    ''' Salva clears.
    ''' </summary>
    Public ReadOnly Property MODATT As Boolean Implements IOpzioni.MODATT
        Get
            ' Rows in Deleted state are skipped because reading a column of a deleted DataRow
            ' throws.
            For Each Riga As DataRow In CTabella1.TabellaDati.Rows
                If Riga.RowState <> DataRowState.Deleted Then
                    If Riga("NN") = True Then
                        Return True
                    End If
                End If
            Next
            If CTabella1.MODATT = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Locks the grid layout (no moving, resizing, filtering or sorting, so rows keep the ind order
    ''' they were loaded in), applies the background colour and builds the type table.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        CTabella1.VisualizzaBottoniSettaggi = False
        CTabella1.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
        CTabella1.VistaGriglia.OptionsCustomization.AllowColumnResizing = False
        CTabella1.VistaGriglia.OptionsCustomization.AllowFilter = False
        CTabella1.VistaGriglia.OptionsCustomization.AllowSort = False
        BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
        ' Each entry pairs its key with the same enum member and a label from NT.TR taken at
        ' construction, so labels follow the language active when the control is created.
        ListaTipiScript.Clear()
        ListaTipiScript.Add(0, New Object() {TipoScript.Nessuno, NT.TR("NOTHINGA")})
        ListaTipiScript.Add(1, New Object() {TipoScript.NuovaScheda, NT.TR("NEWCARD")})
        ListaTipiScript.Add(2, New Object() {TipoScript.ApriScheda, NT.TR("OPENCARD")})
        ListaTipiScript.Add(3, New Object() {TipoScript.PreSalvataggioScheda, NT.TR("PRESAVECARD")})
        ListaTipiScript.Add(4, New Object() {TipoScript.PostSalvataggioScheda, NT.TR("POSTSAVECARD")})
        ListaTipiScript.Add(5, New Object() {TipoScript.PreCestinoScheda, NT.TR("PREGARBCARD")})
        ListaTipiScript.Add(6, New Object() {TipoScript.PostCestinoScheda, NT.TR("POSTGARBCARD")})
        ListaTipiScript.Add(7, New Object() {TipoScript.RipristinoScheda, NT.TR("RESTORECARD")})
        ListaTipiScript.Add(8, New Object() {TipoScript.PreEliminazioneScheda, NT.TR("PREDELCARD")})
        ListaTipiScript.Add(9, New Object() {TipoScript.PostEliminazioneScheda, NT.TR("POSTDELCARD")})
        ListaTipiScript.Add(10, New Object() {TipoScript.PreStampaScheda, NT.TR("PREPRINTCARD")})
        ListaTipiScript.Add(11, New Object() {TipoScript.PostStampaScheda, NT.TR("POSTPRINTCARD")})

        ListaTipiScript.Add(12, New Object() {TipoScript.AzioneScheda, NT.TR("ACTIONONCARD")})
        ' Key 41 sits out of numeric order here; lookups go by key, so the position has no effect
        ' on ListaTipiScript.Item.
        ListaTipiScript.Add(41, New Object() {TipoScript.AzioneStampaScheda, NT.TR("PRINTER")})

        ListaTipiScript.Add(13, New Object() {TipoScript.ChiudiScheda, NT.TR("CLOSECAR")})
        ListaTipiScript.Add(14, New Object() {TipoScript.ValoreInModificaScheda, NT.TR("VALINMODCARD")})
        ListaTipiScript.Add(15, New Object() {TipoScript.ValoreCambiatoScheda, NT.TR("VALMODCARD")})
        ListaTipiScript.Add(16, New Object() {TipoScript.AggiuntaRigaTabella, NT.TR("ADDROWONTABLE")})
        ListaTipiScript.Add(17, New Object() {TipoScript.PreSalvataggioRigaTabella, NT.TR("PRESAVEROWTABLE")})
        ListaTipiScript.Add(18, New Object() {TipoScript.PostSalvataggioRigaTabella, NT.TR("POSTSAVEROWTABLE")})
        ListaTipiScript.Add(19, New Object() {TipoScript.PreCestinoRitaTabella, NT.TR("PREGARROWTABLE")})
        ListaTipiScript.Add(20, New Object() {TipoScript.PostCestinoRigaTabella, NT.TR("POSTGARROWTABLE")})
        ListaTipiScript.Add(21, New Object() {TipoScript.RipristinoRigaTabella, NT.TR("RESTOREROWTABLE")})
        ListaTipiScript.Add(22, New Object() {TipoScript.PreEliminazioneRigaTabella, NT.TR("PREDELROWTABLE")})
        ListaTipiScript.Add(23, New Object() {TipoScript.PostEliminazioneRigaTabella, NT.TR("POSTDELROWTABLE")})

        ListaTipiScript.Add(24, New Object() {TipoScript.AzioneRigaTabella, NT.TR("ACTIONONROWTABLE")})
        ListaTipiScript.Add(25, New Object() {TipoScript.ValoreCambiatoRigaTabella, NT.TR("VALUECHANGEONROWTABLE")})
        ListaTipiScript.Add(26, New Object() {TipoScript.AperturaDataBase, NT.TR("SCRIPTOPENDB")})
        ListaTipiScript.Add(27, New Object() {TipoScript.AperturaProgramma, NT.TR("SCRIPTOPENPROG")})
        ListaTipiScript.Add(28, New Object() {TipoScript.ChiusuraProgramma, NT.TR("SCRIPTCLOSEPROG")})
        ListaTipiScript.Add(29, New Object() {TipoScript.AzioneProgramma, NT.TR("SCRIPTACTIONPROG")})
        ListaTipiScript.Add(30, New Object() {TipoScript.PreArchiviazioneScheda, NT.TR("PREARCCARD")})
        ListaTipiScript.Add(31, New Object() {TipoScript.PostArchiviazioneScheda, NT.TR("POSTARCCARD")})
        ListaTipiScript.Add(32, New Object() {TipoScript.PreArchiviazioneRiga, NT.TR("PREARCROW")})
        ListaTipiScript.Add(33, New Object() {TipoScript.PostArchiviazioneRiga, NT.TR("POSTARCROW")})
        ListaTipiScript.Add(34, New Object() {TipoScript.RicezioneNuoviDatiSync, NT.TR("RECEIVNEWDATASYNC")})
        ListaTipiScript.Add(35, New Object() {TipoScript.RicezioneAggiornamentiDatiSync, NT.TR("RECEIVUPDATASYNC")})
        ListaTipiScript.Add(36, New Object() {TipoScript.InizioSincronizzazione, NT.TR("SCSTARTSYNC")})
        ListaTipiScript.Add(37, New Object() {TipoScript.FineSincronizzazione, NT.TR("SCENDSYNC")})
        ListaTipiScript.Add(38, New Object() {TipoScript.RicezioneEliminazioneDatiSync, NT.TR("DELETEDATASYNC")})
        ListaTipiScript.Add(39, New Object() {TipoScript.AcquisizioneContatoreScheda, NT.TR("RECEIVCOUNTERCARD")})
        ListaTipiScript.Add(40, New Object() {TipoScript.AcquisizioneContatoreRiga, NT.TR("RECEIVCOUNTERTROW")})

        ListaTipiScript.Add(42, New Object() {TipoScript.PreStampaRiga, NT.TR("PREPRINTROW")})
        ListaTipiScript.Add(43, New Object() {TipoScript.PostStampaRiga, NT.TR("POSTPRINTROW")})
        ListaTipiScript.Add(44, New Object() {TipoScript.PulsanteScheda, NT.TR("BUTTONFORM")})
        ListaTipiScript.Add(45, New Object() {TipoScript.PulsanteProgramma, NT.TR("BUTTONPROGRAM")})
    End Sub

    ''' <summary>
    ''' Reverse lookup from a translated label back to its type number, used by SalvaRiga to rebuild
    ''' scripttype from the grid's tscripttype text. It returns the first key whose label equals
    ''' Valore; when none matches, Return Nothing yields 0 for an Integer, which is the Nessuno key.
    ''' </summary>
    Public Function ListaTipiScriptTONumero(Valore As String) As Integer
        Dim Lista As New List(Of Integer)(ListaTipiScript.Keys)
        For Each K As Integer In Lista
            ' Compares index 1, the translated label, not the enum member, so two types translated
            ' to the same text would resolve to whichever is met first.
            If ListaTipiScript.Item(K)(1) = Valore Then Return K
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the grid toolbar verbs: ESPORTASCRIPT writes the selected scripts to a package file,
    ''' AGGIUNGI builds and shows the add-script popup menu, and ELIMINA removes the focused row.
    ''' </summary>
    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "ESPORTASCRIPT"
                ' Closing the edit form and posting the active editor push any uncommitted cell
                ' value into the DataRow before it is exported.
                CTabella1.VistaGriglia.CloseEditForm()
                CTabella1.VistaGriglia.PostEditor()
                ' The focused row is needed only to propose a file name; the rows actually
                ' exported are CTabella1.RigheSelezionate, which may be several.
                Dim Riga As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
                ' With no focused row an error message is shown and the export stops before any
                ' dialog opens.
                If IsNothing(Riga) = True Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                Dim sfd As New SaveFileDialog
                ' The translated filter text contains the placeholder *n*, which is replaced with
                ' the package extension EstensionePacchetto.
                sfd.Filter = Replace(NT.TR("FILETYPE2"), "*n*", EstensionePacchetto)
                sfd.Title = NT.TR("NAMEFILEEXPORT")
                sfd.CheckPathExists = True
                ' The default file name is the focused script's name after
                ' NT.RimpiazzaCaratteriVietati.
                sfd.FileName = NT.RimpiazzaCaratteriVietati(Riga("scriptname"))
                Dim Risultato As DialogResult = sfd.ShowDialog
                ' Cancel, or an empty file name, ends the export with nothing written.
                If (sfd.FileName = "") Or Risultato <> DialogResult.OK Then Exit Sub
                Dim FNT As String = sfd.FileName
                ' Package layout: a sync_box list with one insert command per exported row, plus a
                ' data dictionary added after the loop.
                Dim Definizione As New Dictionary(Of String, Object)
                Definizione.Add("sync_box", New List(Of Object))
                ' The field-type map for so_scripts decides how each column value is converted
                ' below; columns missing from it take the else branch.
                Dim ElencoCampiTP As Dictionary(Of String, CDati.TipoCampo) = NT.Sistema.ElencoTipoCampi("so_scripts")
                ' Only selected rows are exported, each as its own sync_box entry; deleted ones
                ' are skipped because their values cannot be read.
                For Each Rw As DataRow In CTabella1.RigheSelezionate
                    If Rw.RowState <> DataRowState.Deleted Then
                        ' Each entry carries the row's identity and audit columns, client 0, the
                        ' target table and the insert command, while the column values go into
                        ' cvalues.
                        Dim qra As New Dictionary(Of String, Object)
                        qra.Add("gguid", Rw("gguid"))
                        qra.Add("tid", Rw("tid"))
                        qra.Add("arc", Rw("arc"))
                        qra.Add("ut", Rw("ut"))
                        qra.Add("uta", Rw("uta"))
                        qra.Add("client", 0)
                        qra.Add("tablename", "so_scripts")
                        qra.Add("command", "insert")
                        Dim cvalues As New Dictionary(Of String, Object)
                        ' Iterates every column of the grid's table, including any display columns
                        ' added to it in CaricaScript.
                        For Each Colonna As DataColumn In CTabella1.TabellaDati.Columns
                            'Esporto solo campi reali
                            If ElencoCampiTP.ContainsKey(Colonna.ColumnName) = True Then
                                Select Case ElencoCampiTP(Colonna.ColumnName)
                                    ' Global counter fields go through DB.ControllaNull with their
                                    ' column, while typed fields outside the special cases use
                                    ' DB.ControllaNullSYNC.
                                    Case CDati.TipoCampo.ContatoreGlobale
                                        cvalues.Add(Colonna.ColumnName, DB.ControllaNull(Colonna, Rw(Colonna.ColumnName)))
                                    ' Date fields are converted with NT.TidToNum; a DBNull date is
                                    ' exported as 0.
                                    Case CDati.TipoCampo.Data
                                        If IsDBNull(Rw(Colonna.ColumnName)) = False Then
                                            cvalues.Add(Colonna.ColumnName, NT.TidToNum(Rw(Colonna.ColumnName)))
                                        Else
                                            cvalues.Add(Colonna.ColumnName, 0)
                                        End If
                                    Case Else
                                        cvalues.Add(Colonna.ColumnName, DB.ControllaNullSYNC(Colonna, Rw(Colonna.ColumnName)))
                                End Select
                            Else
                                ' Columns without a field type are copied as they are, except
                                ' byte-array columns, which are left out of cvalues entirely.
                                If Colonna.DataType.ToString <> "System.Byte[]" Then
                                    cvalues.Add(Colonna.ColumnName, Rw(Colonna.ColumnName))
                                End If
                            End If
                        Next
                        ' cvalues is serialized on its own, so in the package it is a JSON string
                        ' nested inside each entry rather than an object.
                        qra.Add("cvalues", JsonConvert.SerializeObject(cvalues))
                        ' Late-bound call: Definizione stores the list as Object, and Add is
                        ' resolved at run time on the List(Of Object) created above.
                        CType(Definizione("sync_box"), Object).add(qra)
                    End If
                Next
                ' The data section records SuperSEME, TEMPLATE 0 and the system's Seme alongside
                ' the rows.
                Dim data As New Dictionary(Of String, Object)

                data.Add("SSEED", SuperSEME)
                data.Add("TEMPLATE", 0)
                data.Add("SEED", NT.Sistema.Seme)

                Definizione.Add("data", data)

                ' NT.SalvaPacchetto writes the whole Definizione to FNT and reports failure
                ' through Errore, whose message is shown; success shows a confirmation.
                If NT.SalvaPacchetto(FNT, Definizione, Errore) = False Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                Else
                    FM.VisualizzaConferma(NT.TR("EXPORTSUCCESS"))
                End If
            ' Rebuilds the popup menu from scratch each time. Each item's tag is {verb,
            ' TipoScript}: the verb chooses how PremoBottonePOP asks for a table and name, and the
            ' type is what the new row stores.
            Case "AGGIUNGI"
                FM.ResettaPopMenu()
                ' Card submenu: form events use SCRIPTSCHEDA (one script per table and type),
                ' while the action item uses SCRIPTSCHEDA2 and the print item AZIONESTAMPASCHEDA,
                ' both of which also ask for a name.
                Dim ListaBP As New List(Of DevExpress.XtraBars.BarItem)
                'Menu scheda
                Dim BP = FM.AggiungiVocePopMenu(NT.TR("ONNEW"), New Object() {"SCRIPTSCHEDA", TipoScript.NuovaScheda}, My.Resources.Resources.script32)
                ' Every item gets the same handler; only the tag tells them apart.
                AddHandler BP.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP)
                Dim BP1 = FM.AggiungiVocePopMenu(NT.TR("ONOPENING"), New Object() {"SCRIPTSCHEDA", TipoScript.ApriScheda}, My.Resources.Resources.script32)
                AddHandler BP1.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP1)
                Dim BP2 = FM.AggiungiVocePopMenu(NT.TR("ONCLOSING"), New Object() {"SCRIPTSCHEDA", TipoScript.ChiudiScheda}, My.Resources.Resources.script32)
                AddHandler BP2.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP2)
                Dim BP3 = FM.AggiungiVocePopMenu(NT.TR("ONPRESAVE"), New Object() {"SCRIPTSCHEDA", TipoScript.PreSalvataggioScheda}, My.Resources.Resources.script32)
                AddHandler BP3.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP3)
                Dim BP4 = FM.AggiungiVocePopMenu(NT.TR("ONRECEIVCOUNTERCARD"), New Object() {"SCRIPTSCHEDA", TipoScript.AcquisizioneContatoreScheda}, My.Resources.Resources.script32)
                AddHandler BP4.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP4)
                Dim BP5 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTSAVE"), New Object() {"SCRIPTSCHEDA", TipoScript.PostSalvataggioScheda}, My.Resources.Resources.script32)
                AddHandler BP5.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP5)
                Dim BP6 = FM.AggiungiVocePopMenu(NT.TR("ONPREGARB"), New Object() {"SCRIPTSCHEDA", TipoScript.PreCestinoScheda}, My.Resources.Resources.script32)
                AddHandler BP6.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP6)
                Dim BP7 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTGARB"), New Object() {"SCRIPTSCHEDA", TipoScript.PostCestinoScheda}, My.Resources.Resources.script32)
                AddHandler BP7.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP7)
                Dim BP8 = FM.AggiungiVocePopMenu(NT.TR("ONRESTOREGARB"), New Object() {"SCRIPTSCHEDA", TipoScript.RipristinoScheda}, My.Resources.Resources.script32)
                AddHandler BP8.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP8)
                Dim BP9 = FM.AggiungiVocePopMenu(NT.TR("ONPREDEL"), New Object() {"SCRIPTSCHEDA", TipoScript.PreEliminazioneScheda}, My.Resources.Resources.script32)
                AddHandler BP9.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP9)
                Dim BP10 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTDEL"), New Object() {"SCRIPTSCHEDA", TipoScript.PostEliminazioneScheda}, My.Resources.Resources.script32)
                AddHandler BP10.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP10)
                Dim BP20 = FM.AggiungiVocePopMenu(NT.TR("ONPREARCCARD"), New Object() {"SCRIPTSCHEDA", TipoScript.PreArchiviazioneScheda}, My.Resources.Resources.script32)
                AddHandler BP20.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP20)
                Dim BP30 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTARCCARD"), New Object() {"SCRIPTSCHEDA", TipoScript.PostArchiviazioneScheda}, My.Resources.Resources.script32)
                AddHandler BP30.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP30)
                Dim BP11 = FM.AggiungiVocePopMenu(NT.TR("ONPREPRINT"), New Object() {"SCRIPTSCHEDA", TipoScript.PreStampaScheda}, My.Resources.Resources.script32)
                AddHandler BP11.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP11)
                Dim BP12 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTPRINT"), New Object() {"SCRIPTSCHEDA", TipoScript.PostStampaScheda}, My.Resources.Resources.script32)
                AddHandler BP12.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP12)
                Dim BP13 = FM.AggiungiVocePopMenu(NT.TR("ACTION"), New Object() {"SCRIPTSCHEDA2", TipoScript.AzioneScheda}, My.Resources.Resources.script32)
                AddHandler BP13.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP13)
                Dim BP14 = FM.AggiungiVocePopMenu(NT.TR("PRINTER"), New Object() {"AZIONESTAMPASCHEDA", TipoScript.AzioneStampaScheda}, My.Resources.Resources.script32)
                AddHandler BP14.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP14)
                Dim BP15 = FM.AggiungiVocePopMenu(NT.TR("ONVALUETOMOD"), New Object() {"SCRIPTSCHEDA", TipoScript.ValoreInModificaScheda}, My.Resources.Resources.script32)
                AddHandler BP15.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP15)
                Dim BP16 = FM.AggiungiVocePopMenu(NT.TR("ONVALUECHANGE"), New Object() {"SCRIPTSCHEDA", TipoScript.ValoreCambiatoScheda}, My.Resources.Resources.script32)
                AddHandler BP16.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP16)
                FM.AggiungiMenuPopMenu(NT.TR("CARD"), My.Resources.Resources.cms32, ListaBP)
                'Menu Tabella
                Dim ListaBP1 As New List(Of DevExpress.XtraBars.BarItem)
                ' Table items use SCRIPTTABELLA for row events and SCRIPTTABELLA2 for the row
                ' action, mirroring the card verbs but prompting with SELECTTABLE.
                Dim BP101 = FM.AggiungiVocePopMenu(NT.TR("ONNEWROW"), New Object() {"SCRIPTTABELLA", TipoScript.AggiuntaRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP101.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP101)
                Dim BP102 = FM.AggiungiVocePopMenu(NT.TR("ONPRESAVEROW"), New Object() {"SCRIPTTABELLA", TipoScript.PreSalvataggioRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP102.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP102)
                Dim BP1043 = FM.AggiungiVocePopMenu(NT.TR("ONRECEIVCOUNTERTROW"), New Object() {"SCRIPTTABELLA", TipoScript.AcquisizioneContatoreRiga}, My.Resources.Resources.script32)
                AddHandler BP1043.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP1043)
                Dim BP103 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTSAVEROW"), New Object() {"SCRIPTTABELLA", TipoScript.PostSalvataggioRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP103.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP103)
                Dim BP104 = FM.AggiungiVocePopMenu(NT.TR("ONPREGARBROW"), New Object() {"SCRIPTTABELLA", TipoScript.PreCestinoRitaTabella}, My.Resources.Resources.script32)
                AddHandler BP104.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP104)
                Dim BP105 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTGARBROW"), New Object() {"SCRIPTTABELLA", TipoScript.PostCestinoRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP105.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP105)
                Dim BP106 = FM.AggiungiVocePopMenu(NT.TR("ONRESTOREROW"), New Object() {"SCRIPTTABELLA", TipoScript.RipristinoRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP106.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP106)
                Dim BP107 = FM.AggiungiVocePopMenu(NT.TR("ONPREDELROW"), New Object() {"SCRIPTTABELLA", TipoScript.PreEliminazioneRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP107.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP107)
                Dim BP108 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTDELROW"), New Object() {"SCRIPTTABELLA", TipoScript.PostEliminazioneRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP108.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP108)
                Dim BP28 = FM.AggiungiVocePopMenu(NT.TR("ONPREARCROW"), New Object() {"SCRIPTTABELLA", TipoScript.PreArchiviazioneRiga}, My.Resources.Resources.script32)
                AddHandler BP28.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP28)
                Dim BP298 = FM.AggiungiVocePopMenu(NT.TR("ONPOSTARCROW"), New Object() {"SCRIPTTABELLA", TipoScript.PostArchiviazioneRiga}, My.Resources.Resources.script32)
                AddHandler BP298.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP298)
                Dim BP1045 = FM.AggiungiVocePopMenu(NT.TR("PREPRINTROW"), New Object() {"SCRIPTTABELLA", TipoScript.PreStampaRiga}, My.Resources.Resources.script32)
                AddHandler BP1045.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP1045)
                Dim BP1046 = FM.AggiungiVocePopMenu(NT.TR("POSTPRINTROW"), New Object() {"SCRIPTTABELLA", TipoScript.PostStampaRiga}, My.Resources.Resources.script32)
                AddHandler BP1046.ItemClick, AddressOf PremoBottonePOP
                ListaBP.Add(BP1046)
                Dim BP109 = FM.AggiungiVocePopMenu(NT.TR("ACTION"), New Object() {"SCRIPTTABELLA2", TipoScript.AzioneRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP109.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP109)
                Dim BP110 = FM.AggiungiVocePopMenu(NT.TR("ONVALUECHANGEROW"), New Object() {"SCRIPTTABELLA", TipoScript.ValoreCambiatoRigaTabella}, My.Resources.Resources.script32)
                AddHandler BP110.ItemClick, AddressOf PremoBottonePOP
                ListaBP1.Add(BP110)
                FM.AggiungiMenuPopMenu(NT.TR("TABLE"), My.Resources.Resources.table32, ListaBP1)

                ' Program submenu: SCRIPTPROGRAMMA items attach to the pseudo-table "**" &
                ' NomeProgramma rather than a chosen table, and SCRIPTPROGRAMMA2 also asks for an
                ' action name.
                Dim ListaBP2 As New List(Of DevExpress.XtraBars.BarItem)
                Dim BP17 = FM.AggiungiVocePopMenu(NT.TR("ONOPENDB"), New Object() {"SCRIPTPROGRAMMA", TipoScript.AperturaDataBase}, My.Resources.Resources.script32)
                AddHandler BP17.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP17)
                Dim BP18 = FM.AggiungiVocePopMenu(NT.TR("ONOPENPROG"), New Object() {"SCRIPTPROGRAMMA", TipoScript.AperturaProgramma}, My.Resources.Resources.script32)
                AddHandler BP18.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP18)
                Dim BP19 = FM.AggiungiVocePopMenu(NT.TR("ONCLOSEPROG"), New Object() {"SCRIPTPROGRAMMA", TipoScript.ChiusuraProgramma}, My.Resources.Resources.script32)
                AddHandler BP19.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP19)
                Dim BP17b = FM.AggiungiVocePopMenu(NT.TR("ONACTIONPROF"), New Object() {"SCRIPTPROGRAMMA2", TipoScript.AzioneProgramma}, My.Resources.Resources.script32)
                AddHandler BP17b.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP17b)
                Dim BP201 = FM.AggiungiVocePopMenu(NT.TR("ONRECEIVNEWDATASYNC"), New Object() {"SCRIPTPROGRAMMA", TipoScript.RicezioneNuoviDatiSync}, My.Resources.Resources.script32)
                AddHandler BP201.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP201)
                Dim BP202 = FM.AggiungiVocePopMenu(NT.TR("ONRECEIVUPDATASYNC"), New Object() {"SCRIPTPROGRAMMA", TipoScript.RicezioneAggiornamentiDatiSync}, My.Resources.Resources.script32)
                AddHandler BP202.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP202)
                Dim BP28a = FM.AggiungiVocePopMenu(NT.TR("ONDELETEDATASYNC"), New Object() {"SCRIPTPROGRAMMA", TipoScript.RicezioneEliminazioneDatiSync}, My.Resources.Resources.script32)
                AddHandler BP28a.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP28a)

                Dim BP21 = FM.AggiungiVocePopMenu(NT.TR(""), New Object() {"SCRIPTPROGRAMMA", TipoScript.InizioSincronizzazione}, My.Resources.Resources.script32)
                AddHandler BP21.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP21)
                Dim BP22 = FM.AggiungiVocePopMenu(NT.TR("ONSCENDSYNC"), New Object() {"SCRIPTPROGRAMMA", TipoScript.FineSincronizzazione}, My.Resources.Resources.script32)
                AddHandler BP22.ItemClick, AddressOf PremoBottonePOP
                ListaBP2.Add(BP22)
                FM.AggiungiMenuPopMenu(NT.TR("PROGRAM"), My.Resources.razzo32, ListaBP2)
                ' The submenus collected by FM are added to the shared popup, which opens at the
                ' current mouse position; the chosen item raises ItemClick into PremoBottonePOP.
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(MousePosition)
            Case "ELIMINA"
                Dim T As DataTable = CTabella1.TabellaDati
                Dim R As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
                If IsNothing(R) = False Then
                    ' BeginDataUpdate and EndDataUpdate hold grid refresh while the underlying
                    ' table changes.
                    CTabella1.VistaGriglia.BeginDataUpdate()
                    ' Rows.Remove takes the row out of the table instead of marking it Deleted, so
                    ' its gguid is kept here for Salva to delete from so_scripts.
                    RigheEliminate.Add(R("gguid"))
                    T.Rows.Remove(R)
                    CTabella1.VistaGriglia.EndDataUpdate()
                    ' Flags unsaved changes, because no remaining row carries NN for this deletion
                    ' and MODATT would otherwise report nothing pending.
                    CTabella1.MODATT = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Shows a modal single-selection list of table names and returns the chosen name, or "" when
    ''' the dialog is closed with its X button; callers treat "" as cancel.
    ''' </summary>
    Public Function SceltaTabella(Titolo As String) As String
        Dim F As New FSceltaSuTabella
        F.Text = Titolo
        F.Width = 300
        F.CTabella1.VisualizzaBottoni = False
        F.SelezioneSingola = True
        ' Grid source: one tablename column plus the base columns from DB.CreaColonneBase; NN and
        ' CC are filled for each row added below.
        Dim TB1 As New DataTable
        Dim Col As New DataColumn
        Col.ColumnName = "tablename"
        Col.DataType = Type.GetType("System.String")
        TB1.Columns.Add(Col)
        DB.CreaColonneBase(TB1)
        DB.AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tablename", NT.TR("TABLE"), 150, NT.ColoreTestoColonna, NT.ColoreDisattivatoCampo), False, Errore)
        NT.Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0 ORDER BY tablename")
        ' Names come from the keys of NT.Sistema.ElencoTabelle.
        Dim Elenco As Dictionary(Of String, Double) = NT.Sistema.ElencoTabelle
        Dim Lista = New List(Of String)(Elenco.Keys)
        For Each K As String In Lista
            ' Users without NT.SuperU don't see tables whose first three characters are so_ or lo_
            ' in any letter case, e.g. SO_Scripts is hidden while orders is listed; super users
            ' see every name.
            If NT.SuperU = False Then
                If LCase(Mid(K, 1, 3)) <> "so_" And LCase(Mid(K, 1, 3)) <> "lo_" Then
                    Dim R = TB1.NewRow
                    R("tablename") = K
                    R("NN") = False
                    R("CC") = 0
                    TB1.Rows.Add(R)
                End If
            Else
                Dim R = TB1.NewRow
                R("tablename") = K
                R("NN") = False
                R("CC") = 0
                TB1.Rows.Add(R)
            End If
        Next
        F.CTabella1.TabellaDati = TB1
        F.ShowDialog()
        ' ChiusoConX separates closing the window from confirming; otherwise the tablename of the
        ' selected row is returned.
        If F.ChiusoConX = True Then
            Return ""
        Else
            Return F.RigaSelezionata("tablename")
        End If
    End Function

    ''' <summary>
    ''' Duplicate check for named action scripts: true when a live row has the same table and script
    ''' name, whatever its type.
    ''' </summary>
    Public Function IsEsisteScriptTabellaAzione(NomeTabella As String, NomeAzione As String) As Boolean
        Dim T As DataTable = CTabella1.TabellaDati
        For Each R As DataRow In T.Rows
            If R.RowState <> DataRowState.Deleted Then
                ' The name is compared with the stored scriptname exactly as entered.
                If R("tablename") = NomeTabella And R("scriptname") = NomeAzione Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Duplicate check for event scripts: true when a live row already has this table and type,
    ''' which keeps the menu from adding a second script for the same table and event.
    ''' </summary>
    Public Function IsEsisteScriptTabella(NomeTabella As String, TipoScript As TipoScript) As Boolean
        Dim T As DataTable = CTabella1.TabellaDati
        For Each R As DataRow In T.Rows
            If R.RowState <> DataRowState.Deleted Then
                If R("tablename") = NomeTabella And R("scripttype") = TipoScript Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Chooses the starter body for a new script: card events get Script_Card, card field events
    ''' Script_FieldCard, row events Script_Row, row archive events Script_GGUIDRow, row value
    ''' changes Script_FieldRow, program and sync start/end Script_Program, received sync data
    ''' Script_DataSync. Nessuno, the row print types and both button types fall to Case Else and
    ''' get an empty body.
    ''' </summary>
    Public Function CaricaTemplateScript(Tipo As TipoScript) As String
        Select Case Tipo
            Case TipoScript.NuovaScheda
                Return My.Resources.Script_Card
            Case TipoScript.ApriScheda
                Return My.Resources.Script_Card
            Case TipoScript.PreSalvataggioScheda
                Return My.Resources.Script_Card
            Case TipoScript.AcquisizioneContatoreScheda
                Return My.Resources.Script_Card
            Case TipoScript.PostSalvataggioScheda
                Return My.Resources.Script_Card
            Case TipoScript.PreCestinoScheda
                Return My.Resources.Script_Card
            Case TipoScript.PostCestinoScheda
                Return My.Resources.Script_Card
            Case TipoScript.RipristinoScheda
                Return My.Resources.Script_Card
            Case TipoScript.PreEliminazioneScheda
                Return My.Resources.Script_Card
            Case TipoScript.PostEliminazioneScheda
                Return My.Resources.Script_Card
            Case TipoScript.PreStampaScheda
                Return My.Resources.Script_Card
            Case TipoScript.PostStampaScheda
                Return My.Resources.Script_Card
            Case TipoScript.AzioneScheda
                Return My.Resources.Script_Card
            Case TipoScript.AzioneStampaScheda
                Return My.Resources.Script_Card
            Case TipoScript.ChiudiScheda
                Return My.Resources.Script_Card
            Case TipoScript.ValoreInModificaScheda
                Return My.Resources.Script_FieldCard
            Case TipoScript.ValoreCambiatoScheda
                Return My.Resources.Script_FieldCard
            Case TipoScript.PreArchiviazioneScheda
                Return My.Resources.Script_Card
            Case TipoScript.PostArchiviazioneScheda
                Return My.Resources.Script_Card

            Case TipoScript.AggiuntaRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.PreSalvataggioRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.AcquisizioneContatoreRiga
                Return My.Resources.Script_Row
            Case TipoScript.PostSalvataggioRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.PreCestinoRitaTabella
                Return My.Resources.Script_Row
            Case TipoScript.PostCestinoRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.RipristinoRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.PreEliminazioneRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.PostEliminazioneRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.PreArchiviazioneRiga
                Return My.Resources.Script_GGUIDRow
            Case TipoScript.PostArchiviazioneRiga
                Return My.Resources.Script_GGUIDRow
            Case TipoScript.AzioneRigaTabella
                Return My.Resources.Script_Row
            Case TipoScript.ValoreCambiatoRigaTabella
                Return My.Resources.Script_FieldRow
            Case TipoScript.AperturaDataBase
                Return My.Resources.Script_Program
            Case TipoScript.AperturaProgramma
                Return My.Resources.Script_Program
            Case TipoScript.ChiusuraProgramma
                Return My.Resources.Script_Program
            Case TipoScript.AzioneProgramma
                Return My.Resources.Script_Program
            Case TipoScript.RicezioneNuoviDatiSync
                Return My.Resources.Script_DataSync
            Case TipoScript.RicezioneAggiornamentiDatiSync
                Return My.Resources.Script_DataSync
            Case TipoScript.RicezioneEliminazioneDatiSync
                Return My.Resources.Script_DataSync
            Case TipoScript.InizioSincronizzazione
                Return My.Resources.Script_Program
            Case TipoScript.FineSincronizzazione
                Return My.Resources.Script_Program
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Appends a new script row and fills it; NomeScript overrides the default name, which is the
    ''' type's translated label. The row is left with NN = True so the next Salva inserts and writes
    ''' it.
    ''' </summary>
    Public Sub AggiungiNuovaRigaTabella(NomeTabella As String, Tipo As TipoScript, Optional NomeScript As String = "")
        Dim T As DataTable = CTabella1.TabellaDati
        ' DB.AggiungiRigaVuota creates the row in T; on Nothing the message it put into Errore is
        ' shown and nothing else changes.
        Dim R As DataRow = DB.AggiungiRigaVuota(NT.Sistema, T, Errore)
        If IsNothing(R) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If
        CTabella1.VistaGriglia.BeginDataUpdate()
        R("tablename") = NomeTabella
        ' An empty NomeScript means an event script, named after its type label.
        If NomeScript = "" Then
            R("scriptname") = ListaTipiScript.Item(Tipo)(1)
        Else
            R("scriptname") = NomeScript
        End If
        R("scripttype") = Tipo
        ' Grid label for the type; SalvaRiga later converts it back into scripttype with
        ' ListaTipiScriptTONumero.
        R("tscripttype") = ListaTipiScript.Item(Tipo)(1)
        ' NN marks the row as unsaved for both SalvaRiga and MODATT.
        R("NN") = True
        R("tedita") = NT.TR("EDIT1")
        ' The body starts from CaricaTemplateScript and is passed through NT.CRIPTA before being
        ' stored in scriptbody.
        R("scriptbody") = NT.CRIPTA(CaricaTemplateScript(Tipo), "")
        ' New scripts start enabled in both the stored flag and the grid's abilitato column, which
        ' SalvaRiga copies back into scriptenable.
        R("scriptenable") = 1
        R("abilitato") = 1
        ' ind becomes the highest ind among live rows plus one, e.g. existing 1, 4 and 2 give 5,
        ' so the new row sorts last when the grid is reloaded ORDER BY ind.
        Dim Ind As Integer = 0
        For Each Rg As DataRow In T.Rows
            If Rg.RowState <> DataRowState.Deleted Then
                If Rg("ind") > Ind Then Ind = Rg("ind")
            End If
        Next
        R("ind") = Ind + 1
        CTabella1.VistaGriglia.EndDataUpdate()
    End Sub

    ''' <summary>
    ''' Handles a popup item: Tag(0) is the verb and Tag(1) the TipoScript. Each path collects a
    ''' table (chosen, or "**" &amp; NomeProgramma for program scripts) and, for action verbs, a
    ''' name, rejects duplicates with a translated message, then calls AggiungiNuovaRigaTabella. Any
    ''' cancel (empty table or name) exits silently, and exceptions are shown as errors.
    ''' </summary>
    Public Sub PremoBottonePOP(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Try

            Select Case e.Item.Tag(0)
                Case "SCRIPTPROGRAMMA"
                    ' Program scripts share the pseudo-table "**" & NomeProgramma, so only one
                    ' script per program event can be added here.
                    If IsEsisteScriptTabella("**" & NomeProgramma, e.Item.Tag(1)) = True Then
                        FM.VisualizzaErrore(NT.TR("SCRIPTALREADYEXISTPROG"))
                        Exit Sub
                    End If
                    ' Program event scripts are added without asking for a table.
                    AggiungiNuovaRigaTabella("**" & NomeProgramma, e.Item.Tag(1))
                Case "SCRIPTPROGRAMMA2"
                    ' NT.CINPUT asks for the action name; an empty answer is treated as cancel.
                    Dim NomeScript As String = NT.CINPUT(NT.TR("NAMEACTION"), NT.TR("ACTION"))
                    If NomeScript = "" Then Exit Sub
                    If IsEsisteScriptTabellaAzione("**" & NomeProgramma, NomeScript) = True Then
                        FM.VisualizzaErrore(NT.TR("SCRIPTACTALREADYEXISTPROG"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella("**" & NomeProgramma, e.Item.Tag(1), NomeScript)
                Case "SCRIPTSCHEDA"
                    ' Card scripts: pick a table first, then refuse a second script of the same
                    ' type on it.
                    Dim Tab As String = SceltaTabella(NT.TR("SELECTCARD"))
                    If Tab = "" Then Exit Sub
                    If IsEsisteScriptTabella(Tab, e.Item.Tag(1)) = True Then
                        FM.VisualizzaErrore(NT.TR("SCRIPTALREADYEXISTCARD"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(Tab, e.Item.Tag(1))
                Case "SCRIPTSCHEDA2"
                    Dim Tab As String = SceltaTabella(NT.TR("SELECTCARD"))
                    If Tab = "" Then Exit Sub
                    Dim NomeScript As String = NT.CINPUT(NT.TR("NAMEACTION"), NT.TR("ACTION"))
                    If NomeScript = "" Then Exit Sub
                    If IsEsisteScriptTabellaAzione(Tab, NomeScript) = True Then
                        FM.VisualizzaErrore(NT.TR("SCRIPTACTALREADYEXISTCARD"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(Tab, e.Item.Tag(1), NomeScript)
                ' Print actions follow the SCRIPTSCHEDA2 flow, but the prompt uses the PRINTER
                ' caption and the stored type is AzioneStampaScheda from the tag.
                Case "AZIONESTAMPASCHEDA"
                    Dim Tab As String = SceltaTabella(NT.TR("SELECTCARD"))
                    If Tab = "" Then Exit Sub
                    Dim NomeScript As String = NT.CINPUT(NT.TR("NAMEACTION"), NT.TR("PRINTER"))
                    If NomeScript = "" Then Exit Sub
                    If IsEsisteScriptTabellaAzione(Tab, NomeScript) = True Then
                        FM.VisualizzaErrore(NT.TR("SCRIPTACTALREADYEXISTCARD"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(Tab, e.Item.Tag(1), NomeScript)
                ' Row scripts use the same flow as card scripts, with a table prompt and
                ' table-specific messages.
                Case "SCRIPTTABELLA"
                    Dim Tab As String = SceltaTabella(NT.TR("SELECTTABLE"))
                    If Tab = "" Then Exit Sub
                    If IsEsisteScriptTabella(Tab, e.Item.Tag(1)) = True Then
                        FM.VisualizzaErrore(NT.TR("SCRIPTALREADYEXISTTAB"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(Tab, e.Item.Tag(1))
                Case "SCRIPTTABELLA2"
                    Dim Tab As String = SceltaTabella(NT.TR("SELECTTABLE"))
                    If Tab = "" Then Exit Sub
                    Dim NomeScript As String = NT.CINPUT(NT.TR("NAMEACTION"), NT.TR("ACTION"))
                    If NomeScript = "" Then Exit Sub
                    If IsEsisteScriptTabellaAzione(Tab, NomeScript) = True Then
                        FM.VisualizzaErrore(NT.TR("SCRIPTACTALREADYEXISTTAB"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(Tab, e.Item.Tag(1), NomeScript)
            End Select
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the grid columns and loads so_scripts into the grid, once per control: after the
    ''' first call PrimoCaricamento is False and later calls return True at once. Column setup
    ''' failures return False with errore filled, and exceptions become E356.
    ''' </summary>
    Public Function CaricaScript(ByRef errore As CPocketSell.CErrore) As Boolean
        ' errore is reset before any work, so it only carries messages from this call.
        errore.Reset()
        If PrimoCaricamento = True Then
            PrimoCaricamento = False
        Else
            Return True
        End If
        Try
            ' Columns are built only when the grid has none or no data table is attached, so an
            ' already configured grid keeps its columns.
            If CTabella1.VistaGriglia.Columns.Count = 0 Or IsNothing(CTabella1.TabellaDati) = True Then
                CTabella1.VistaGriglia.Columns.Clear()
                CTabella1.SelezioneMultipla = True
                CTabella1.Bottone(CTabella.TipoBottone.Aggiungi) = True
                CTabella1.Bottone(CTabella.TipoBottone.Elimina) = True
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False
                ' Extra toolbar button whose verb ESPORTASCRIPT is handled in
                ' CTabella1_EventoBottonePremuto.
                CTabella1.AggiungiBottone("", "ESPORTASCRIPT", My.Resources.Resources.esporta16)

                ' Each AggiungiColonnaGriglia call returns Nothing on failure, having filled
                ' errore, and the load then stops with False.
                Dim Col1 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tablename", NT.TR("TABLENAME"), 50, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore)
                If IsNothing(Col1) = True Then Return False
                Col1 = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "scriptname", NT.TR("SCRIPTNAME"), 100, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore)
                If IsNothing(Col1) = True Then Return False
                Col1 = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tscripttype", NT.TR("SCRIPTTYPE"), 100, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore)
                If IsNothing(Col1) = True Then Return False
                Col1 = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "abilitato", NT.TR("ENABLE"), 100, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore)
                Col1.OptionsColumn.FixedWidth = True
                If IsNothing(Col1) = True Then Return False
                Col1 = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tedita", NT.TR("SCRIPTBODY"), 100, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore)
                Col1.OptionsColumn.FixedWidth = True
                If IsNothing(Col1) = True Then Return False
                ' The tedita column shows a hyperlink; clicking it calls PremutoEditazione for the
                ' focused row.
                Dim Hl As New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
                AddHandler Hl.Click, AddressOf PremutoEditazione
                CTabella1.VistaGriglia.GridControl.RepositoryItems.Add(Hl)
                Col1.ColumnEdit = Hl
            End If
            ' Only rows with eli = 0 are loaded, in ind order.
            Dim T = NT.Sistema.Tabella("SELECT * FROM so_scripts WHERE eli=0 ORDER BY ind")
            ' Four display columns are added to the loaded table: trepotscript, tscripttype (type
            ' label), tedita (link caption) and abilitato (editable copy of scriptenable).
            Dim Col As New DataColumn
            Col.ColumnName = "trepotscript"
            Col.DataType = Type.GetType("System.String")
            T.Columns.Add(Col)
            Col = New DataColumn
            Col.ColumnName = "tscripttype"
            Col.DataType = Type.GetType("System.String")
            T.Columns.Add(Col)
            Col = New DataColumn
            Col.ColumnName = "tedita"
            Col.DataType = Type.GetType("System.String")
            T.Columns.Add(Col)
            Col = New DataColumn
            Col.ColumnName = "abilitato"
            Col.DataType = Type.GetType("System.Int32")
            T.Columns.Add(Col)
            For Each R As DataRow In T.Rows
                If R.RowState <> DataRowState.Deleted Then
                    ' The label is looked up by the stored type number; a scripttype with no
                    ' ListaTipiScript key throws KeyNotFoundException, caught below as E356.
                    R("tscripttype") = ListaTipiScript.Item(R("scripttype"))(1)
                    R("tedita") = NT.TR("EDIT1")
                    R("abilitato") = R("scriptenable")
                End If
            Next
            CTabella1.TabellaDati = T
        Catch ex As Exception
            errore.CodiceErrore = "E356"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens the script editor window modelessly for the focused row, handing it this control
    ''' through CEditor.
    ''' </summary>
    Private Sub PremutoEditazione(sender As Object, e As EventArgs)
        Dim B As New FEditorScript
        B.CEditor = Me
        B.Riga = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
        B.Show()
    End Sub

    ''' <summary>
    ''' Writes one row to so_scripts when it is marked NN, then brings the in-memory registry
    ''' (NT.Sistema.ElencoScript and IndiceScript) in line with its enabled flag. Returns False with
    ''' errore filled on any failed statement or exception (E357); rows without NN only trigger the
    ''' script-button refresh.
    ''' </summary>
    Public Function SalvaRiga(Riga As DataRow, errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' A row whose gguid is empty or six characters long is treated as not yet in the
            ' database: a stub record is inserted under a fresh GUID, which then replaces the
            ' row's gguid, and NN is forced so the full UPDATE below runs.
            If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                Riga("NN") = True
                Dim Nuova As String = Guid.NewGuid.ToString
                ' The stub insert fills only gguid, ind, utc (current user name) and tidc
                ' (NT.NTID); 309 and 310 tag the insert and the update in EseguiSQL.
                If NT.Sistema.EseguiSQL("INSERT INTO so_scripts(gguid,ind,utc,tidc) VALUES ('" & Nuova & "'," & Riga("ind") & ",'" & NT.CONVAP(NT.Sistema.NomeUtente) & "'," & NT.NTID & ")", errore, "309") = False Then Return False
                Riga("gguid") = Nuova
            End If
            If Riga("NN") = True Then
                ' Every column is written in one UPDATE keyed by gguid; text values go through
                ' NT.CONVAP before being quoted, numeric ones are inlined with ToString.
                Dim SQL As String = "UPDATE so_scripts SET tid=" & NT.NTID & ","
                SQL &= "eli=" & Riga("eli").ToString & ","
                SQL &= "arc=" & Riga("arc").ToString & ","
                SQL &= "ind=" & Riga("ind").ToString & ","
                SQL &= "ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                SQL &= "uta='" & NT.CONVAP(Riga("uta").ToString) & "',"
                SQL &= "gguidp='" & NT.CONVAP(Riga("gguidp").ToString) & "',"
                SQL &= "tap='" & NT.CONVAP(Riga("tap").ToString) & "',"
                SQL &= "dsp='" & NT.CONVAP(Riga("dsp").ToString) & "',"
                SQL &= "dsc='" & NT.CONVAP(Riga("dsc").ToString) & "',"
                SQL &= "dsq1=" & Riga("dsq1").ToString & ","
                SQL &= "dsq2=" & Riga("dsq2").ToString & ","
                SQL &= "exp='" & NT.CONVAP(Riga("exp").ToString) & "',"
                SQL &= "tablename='" & NT.CONVAP(Riga("tablename")) & "',"
                SQL &= "scriptname='" & NT.CONVAP(Riga("scriptname")) & "',"
                ' scripttype is recomputed from the grid label, so the label must be one of the
                ' current ListaTipiScript labels; an unknown label gives 0.
                Riga("scripttype") = ListaTipiScriptTONumero(Riga("tscripttype"))
                SQL &= "scripttype=" & Riga("scripttype") & ","
                SQL &= "scriptenable=" & Riga("abilitato") & ","
                SQL &= "scriptbody='" & NT.CONVAP(Riga("scriptbody")) & "' WHERE GGUID='" & NT.CONVAP(Riga("gguid")) & "'"
                If NT.Sistema.EseguiSQL(SQL, errore, "310") = False Then Return False
                ' Cleared only after the UPDATE succeeds, so a failed save leaves the row pending
                ' and MODATT still true.
                Riga("NN") = False
                ' scriptenable is synced from the editable abilitato column.
                Riga("scriptenable") = Riga("abilitato")
                If Riga("scriptenable") = 1 Then
                    Dim Trovato As Boolean = False
                    ' ElencoScript entries are {tablename, scripttype, scriptname, IScript,
                    ' enabled, gguid}; a match needs table, type and gguid all equal.
                    For Each S As Object() In NT.Sistema.ElencoScript
                        If S(0) = Riga("tablename") And S(1) = Riga("scripttype") And S(5) = Riga("gguid") Then
                            ' An entry already present keeps its compiled IScript; only its name
                            ' and enabled value are refreshed here.
                            S(2) = Riga("scriptname")
                            S(4) = Riga("scriptenable")
                            Trovato = True
                            Exit For
                        End If
                    Next
                    If Trovato = False Then
                        ' Not registered yet, so the body is compiled with NT.GeneraScript; a
                        ' Nothing result returns False with errore holding the reason.
                        Dim Script As IScript = NT.GeneraScript(Riga("scriptbody"), True, Riga("scripttype"), errore)
                        If IsNothing(Script) = True Then Return False
                        ' The new entry follows the same six-slot layout searched above.
                        NT.Sistema.ElencoScript.Add(New Object() {Riga("tablename"), Riga("scripttype"), Riga("scriptname"), Script, Riga("scriptenable"), Riga("gguid")})
                        ' Action types are kept out of IndiceScript: several may exist per table,
                        ' told apart by name, while the index holds one script per table-and-type
                        ' key.
                        If Riga("scripttype") <> TipoScript.AzioneScheda And
                           Riga("scripttype") <> TipoScript.AzioneRigaTabella And
                           Riga("scripttype") <> TipoScript.AzioneProgramma And
                           Riga("scripttype") <> TipoScript.AzioneStampaScheda Then
                            ' The key is table & "-" & type, e.g. table orders with
                            ' PreSalvataggioScheda gives "orders-3"; any script already under that
                            ' key is replaced.
                            If NT.Sistema.IndiceScript.ContainsKey(Riga("tablename") & "-" & Riga("scripttype")) = True Then
                                NT.Sistema.IndiceScript.Remove(Riga("tablename") & "-" & Riga("scripttype"))
                            End If
                            NT.Sistema.IndiceScript.Add(Riga("tablename") & "-" & Riga("scripttype"), Script)
                        End If
                    End If
                Else
                    ' A disabled script is removed from the index by its table-and-type key and
                    ' from ElencoScript by its table, type and gguid.
                    If NT.Sistema.IndiceScript.ContainsKey(Riga("tablename") & "-" & Riga("scripttype")) = True Then
                        NT.Sistema.IndiceScript.Remove(Riga("tablename") & "-" & Riga("scripttype"))
                    End If
                    For Each S As Object() In NT.Sistema.ElencoScript
                        If S(0) = Riga("tablename") And S(1) = Riga("scripttype") And S(5) = Riga("gguid") Then
                            ' Exit For straight after Remove matters: continuing a For Each over a
                            ' List after changing it throws.
                            NT.Sistema.ElencoScript.Remove(S)
                            Exit For
                        End If
                    Next
                End If
            End If
            ' FM may be Nothing; otherwise its script button display is refreshed after each row.
            If IsNothing(FM) = False Then
                FM.VisualizzaPulsanteScript()
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E357"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves the page: commits the active grid editor, writes each live row through SalvaRiga, then
    ''' deletes the rows listed in RigheEliminate. The first failure returns False at once; rows
    ''' written before it stay written, and RigheEliminate and the grid's MODATT flag keep their
    ''' values.
    ''' </summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IOpzioni.Salva
        errore.Reset()
        Try
            ' CloseEditor then PostEditor move a pending cell edit into the DataRow before rows
            ' are read.
            CTabella1.VistaGriglia.CloseEditor()
            CTabella1.VistaGriglia.PostEditor()
            Dim T As DataTable = CTabella1.TabellaDati
            For Each R As DataRow In T.Rows
                If R.RowState <> DataRowState.Deleted Then
                    If SalvaRiga(R, errore) = False Then Return False
                End If
            Next
            For Each Gg As String In RigheEliminate
                ' Empty and six-character gguids belong to rows that never received a database
                ' GUID in SalvaRiga, so no delete is issued for them.
                If Gg <> "" And Len(Gg) <> 6 Then
                    If DB.EliminaDefinitivamenteLight(NT.Sistema, "so_scripts", Gg, errore) = False Then Return False
                End If
            Next
            ' Cleared only once every deletion succeeded, so a failed run retries the same list on
            ' the next save.
            RigheEliminate.Clear()
            ' Every written row now has NN cleared, so with this flag reset MODATT reports no
            ' pending changes.
            CTabella1.MODATT = False
        Catch ex As Exception
            errore.CodiceErrore = "E358"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
