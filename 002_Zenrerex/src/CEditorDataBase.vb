' Manages the accounts and their databases in two DevExpress grids: CTabella4 lists the accounts
' in NT.AccountMCP, and CTabella5 lists the CSistema entries of the account focused in it.
' CaricaDataBase builds both tables, and SelezionaAccount refills the right one whenever the
' account focus changes, storing that account in NomeAccountAttuale for later handlers. Button
' handlers either act at once or build a popup whose items carry a verb in Tag(0), and all of
' those items go to PremoBottonePOP. PremoBottonePOP renames, reseeds, disconnects, creates,
' imports, exports or uploads the focused database. Many actions end by saving NT.AccountMCP
' through NT.SalvaSettaggiMCP and calling CaricaDataBase again, so the grids match the saved
' state.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports Zenrerex.My.Resources
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The PremoBottonePOP actions that need a database find the CSistema behind the focused right-grid
''' row by matching its matricola to NomeSistema, inside the account named by the row's nomeaccount.
''' A missing row or system ends the action with a message.
''' </summary>
Friend Class CEditorDataBase

    ''' <summary>
    ''' Handles the account grid's buttons by verb. Verbs that open a popup are carried out later in
    ''' PremoBottonePOP; AGGIUNGI and ELIMINA act here.
    ''' </summary>
    Private Sub CTabella4_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella4.EventoBottonePremuto
        Select Case Verbo
            Case "D-ONE"
                FM.ResettaPopMenu()
                ' D-ONE only builds a popup. Each item carries its verb as Tag(0) for
                ' PremoBottonePOP, and the list in FM.BottoniMenuPop is added to FM.PM and shown
                ' at the mouse after FM.ResettaPopMenu.
                AddHandler FM.AggiungiVocePopMenu(NT.TR("DELETEALL"), New Object() {"ELIMINATUTTO"}, Resources.bomb32, True).ItemClick, AddressOf PremoBottonePOP
                AddHandler FM.AggiungiVocePopMenu(NT.TR("DISCONNECTALL"), New Object() {"SCOLLEGATUTTO"}, Resources.disconnect32, True).ItemClick, AddressOf PremoBottonePOP
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(MousePosition)
            Case "AGGIUNGI"
                Dim form As New FStart
                form.Text = "Add new Account"
                form.Storia = FStart.TipoStoria.AggiuntaNuovoAccount
                form.ShowDialog()
                ' Both grids are rebuilt after the modal FStart closes, whatever happened in it.
                If Not CaricaDataBase(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            Case "ELIMINA"
                Dim Riga As DataRow = CTabella4.VistaGriglia.GetDataRow(CTabella4.VistaGriglia.FocusedRowHandle)
                If IsNothing(Riga) Then
                    FM.VisualizzaErrore(NT.TR("SELACTOSCOL"))
                    Exit Sub
                End If
                ' Records whether the row is NT.AccountAttuale before the account is removed,
                ' because in that case the process ends instead of reloading.
                Dim màAA As Boolean = False
                If NT.AccountAttuale = Riga("nomeaccount") Then màAA = True
                ' The test is against No, so any other result of NT.CBOX goes ahead with the
                ' removal.
                If NT.CBOX(Replace(NT.TR("SCOLACC"), "*A*", Riga("nomeaccount")), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) <> FMessaggio.TipoMessaggio.No Then
                    ' The key removed is the displayed name, which CaricaDataBase took from
                    ' NomeAccount. This relies on each dictionary key matching its account's
                    ' NomeAccount.
                    NT.AccountMCP.Remove(Riga("nomeaccount"))
                    If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                        Exit Sub
                    Else
                        ' End stops the whole process at once when the removed account was the
                        ' current one or no account remains. Otherwise both grids are rebuilt from
                        ' the saved dictionary.
                        If màAA Or NT.AccountMCP.Count = 0 Then End
                        If Not CaricaDataBase(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                    End If
                End If
        End Select
    End Sub
#Disable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    ''' <summary>
    ''' Carica l'elenco dei database su griglia.
    ''' </summary>
#Enable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    ''' <summary>
    ''' Rebuilds both grids from NT.AccountMCP and returns False with errore filled on failure. Grid
    ''' columns and the right grid's extra buttons are created only while a view has no columns, so
    ''' later calls only swap in fresh DataTables. Exceptions become code E197 with the exception
    ''' message.
    ''' </summary>
    Public Function CaricaDataBase(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            'Carica le colonne se non caricate
            Dim StringaFocus As String = ""
            ' Sorting, filtering and column moving are switched off on both views on every call,
            ' and the right view keeps the widths set per column.
            CTabella4.VistaGriglia.OptionsCustomization.AllowFilter = False
            CTabella4.VistaGriglia.OptionsCustomization.AllowSort = False
            CTabella4.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
            CTabella5.VistaGriglia.OptionsCustomization.AllowFilter = False
            CTabella5.VistaGriglia.OptionsCustomization.AllowSort = False
            CTabella5.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
            CTabella5.VistaGriglia.OptionsView.ColumnAutoWidth = False
            ' The indexer on CTabella4 is set for Aggiungi and Elimina. VisualizzaBottone then
            ' hides both buttons again when NT.Sistema.OpzioniAdmin is False.
            CTabella4(CTabella.TipoBottone.Aggiungi) = True
            CTabella4(CTabella.TipoBottone.Elimina) = True
            CTabella4.VisualizzaBottone(CTabella.TipoBottone.Su) = False
            CTabella4.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
            If Not NT.Sistema.OpzioniAdmin Then
                CTabella4.VisualizzaBottone(CTabella.TipoBottone.Aggiungi) = False
                CTabella4.VisualizzaBottone(CTabella.TipoBottone.Elimina) = False
            End If
            ' The account table has a name, a fresh gguid per row and CC. The row of
            ' NT.AccountAttuale gets 5 in CC and every other row gets 0, and only the name column
            ' is added to the view.
            Dim DTAccount As New DataTable
            Dim CCX As New DataColumn
            CCX.ColumnName = "nomeaccount"
            CCX.DataType = Type.GetType("System.String")
            DTAccount.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "gguid"
            CCX.DataType = Type.GetType("System.String")
            DTAccount.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "CC"
            CCX.DataType = Type.GetType("System.Int32")
            DTAccount.Columns.Add(CCX)
            ' A column count of zero marks the first call. A Nothing from
            ' DB.AggiungiColonnaGriglia returns False with errore as that call left it.
            If CTabella4.VistaGriglia.Columns.Count = 0 Then
                CTabella4.VisualizzaBottoniSettaggi = False
                If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella4.VistaGriglia, CTabella4, New CDati.CCampo(CDati.TipoCampo.Testo, "nomeaccount", NT.TR("ACCOUNT"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)) Then Return False
            End If
            ' The keys are copied into a list before the loop, and rows are added in that key
            ' order. StringaFocus keeps the first name, so after loading, the right grid shows the
            ' first account and not necessarily the current one.
            Dim listaaccount As New List(Of String)(NT.AccountMCP.Keys)
            For Each elem As String In listaaccount
                Dim Riga As DataRow = DTAccount.NewRow
                ' The gguid is a new Guid on every call, so it does not identify a row across
                ' reloads.
                Riga("gguid") = Guid.NewGuid.ToString
                Riga("nomeaccount") = NT.AccountMCP(elem).NomeAccount
                If NT.AccountAttuale = Riga("nomeaccount") Then
                    Riga("CC") = 5
                Else
                    Riga("CC") = 0
                End If
                DTAccount.Rows.Add(Riga)
                If StringaFocus = "" Then StringaFocus = Riga("nomeaccount")
            Next
            CTabella4.TabellaDati = DTAccount
            '******************************************
            'COLONNE SULLA TABELLA DI DESTRA
            '******************************************
            If CTabella5.VistaGriglia.Columns.Count = 0 Then
                ' On the first call the right grid gets its extra buttons, whose verbs reach
                ' CTabella5_EventoBottonePremuto. Import is offered only when NT.SuperU is set,
                ' and AGGIORNA starts hidden until SelezionaAccount shows it for a registered
                ' account.
                CTabella5.AggiungiBottone(NT.TR("EDIT1"), "EDITADB", Resources.edita16nero)
                CTabella5.AggiungiBottone(NT.TR("EXPORTDB"), "ESPORTASTRUTTURA", Resources.esporta16)
                If NT.SuperU Then CTabella5.AggiungiBottone(NT.TR("IMPORTDB"), "IMPORTASTRUTTURA", Resources.importa16)
                CTabella5.AggiungiBottone(NT.TR("UPDATE"), "AGGIORNA", Resources.refresh16)
                CTabella5.VisualizzaBottone("AGGIORNA") = False
                CTabella5.VisualizzaBottoneTabella = False
                CTabella5.VisualizzaBottoneGuida = True
                CTabella5.VisualizzaBottone(CTabella.TipoBottone.Su) = False
                CTabella5.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
                CTabella5.VistaGriglia.OptionsSelection.MultiSelect = False
                CTabella5(CTabella.TipoBottone.Aggiungi) = True
                CTabella5(CTabella.TipoBottone.Elimina) = True
            End If
            'Popolo la griglia DESTRA
            Dim DTDataBase As New DataTable
            ' The database table holds display fields plus hidden ones that the handlers read
            ' back: matricola identifies the CSistema, nomeaccount its account, and
            ' stringadatabase its connection string.
            CCX = New DataColumn
            CCX.ColumnName = "database"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "gguid"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "matricola"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "seme"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "percorso"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "tipo"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "stringadatabase"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "nomeaccount"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "taglia"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "scadenza"
            CCX.DataType = Type.GetType("System.String")
            DTDataBase.Columns.Add(CCX)
            ' Backup columns hold a folder string and an integer flag; SelezionaAccount fills them
            ' only for local databases.
            DTDataBase.Columns.Add("cartellabackup", GetType(String))
            DTDataBase.Columns.Add("tipobackup", GetType(Integer))
            If CTabella5.VistaGriglia.Columns.Count = 0 Then
                ' Each text column gets a fixed width and white cells. Percorso, added last, is
                ' the only text column without a fixed width.
                Dim CGX As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Testo, "database", NT.TR("DATABASE"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                CGX.OptionsColumn.FixedWidth = True
                CGX.AppearanceCell.BackColor = Color.White
                If IsNothing(CGX) Then Return False
                Dim CGX1 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Testo, "seme", NT.TR("SEED"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                CGX1.OptionsColumn.FixedWidth = True
                CGX1.AppearanceCell.BackColor = Color.White
                If IsNothing(CGX1) Then Return False
                Dim CGX2 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Testo, "matricola", NT.TR("MREGISTER"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                CGX2.OptionsColumn.FixedWidth = True
                CGX2.AppearanceCell.BackColor = Color.White
                If IsNothing(CGX2) Then Return False
                Dim CGX4 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Testo, "tipo", NT.TR("TYPE"), 80, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                CGX4.OptionsColumn.FixedWidth = True
                CGX4.AppearanceCell.BackColor = Color.White
                If IsNothing(CGX4) Then Return False
                Dim CGX3 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Testo, "taglia", NT.TR("SIZECLOUD"), 40, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                CGX3.OptionsColumn.FixedWidth = True
                CGX3.AppearanceCell.BackColor = Color.White
                If IsNothing(CGX3) Then Return False
                Dim CGX5 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Testo, "scadenza", NT.TR("SCADCLOUD"), 120, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                CGX5.OptionsColumn.FixedWidth = True
                CGX5.AppearanceCell.BackColor = Color.White
                If IsNothing(CGX5) Then Return False
                ' The backup on closing of a local database: its folder (a link that asks for it) and whether to make it.
                Dim CGX7 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.LinkImpostazioni, "cartellabackup", NT.TR("BACKUPFOLDER"), 200, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, False)
                ' OrElse stops at the first Nothing, so the check column is not added when the
                ' link column has failed.
                If IsNothing(CGX7) OrElse IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Check, "tipobackup", NT.TR("ONCLOSEPROG"), 120, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), True, errore, False)) Then Return False
                ' The link click and every cell edit of the view both go to CambioBackup, which
                ' tells them apart by the type of the event arguments. Both handlers are attached
                ' inside the first-call block, so reloads do not attach them again.
                AddHandler CType(CGX7.ColumnEdit, DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit).Click, AddressOf CambioBackup
                AddHandler CTabella5.VistaGriglia.CellValueChanged, AddressOf CambioBackup
                Dim CGX6 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, CTabella5.VistaGriglia, CTabella5, New CDati.CCampo(CDati.TipoCampo.Testo, "percorso", NT.TR("DBPATH"), 450, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)
                CGX6.AppearanceCell.BackColor = Color.White
                If IsNothing(CGX6) Then Return False
            End If
            ' The table is assigned before SelezionaAccount, which does nothing while TabellaDati
            ' is Nothing. With no accounts, StringaFocus stays empty and the right grid keeps an
            ' empty table.
            CTabella5.TabellaDati = DTDataBase
            If StringaFocus <> "" Then SelezionaAccount(StringaFocus)
        Catch ex As Exception
            errore.CodiceErrore = "E197"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Handles the database grid's buttons by verb. Popup verbs are carried out later by
    ''' PremoBottonePOP; AGGIORNA, AGGIUNGI and ELIMINA act here.
    ''' </summary>
    Private Sub CTabella5_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella5.EventoBottonePremuto
        Dim Messaggio As FMessaggio.TipoMessaggio
        Select Case Verbo
            Case "EDITADB"
                FM.ResettaPopMenu()
                AddHandler FM.AggiungiVocePopMenu(NT.TR("RENAME"), New Object() {"CAMBIANOME"}, Resources.edit32, True).ItemClick, AddressOf PremoBottonePOP
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(MousePosition)
            Case "AGGIORNA"
                ' Updates the account of NT.AccountAttuale, not that of NomeAccountAttuale, and
                ' then rebuilds the grids. The not_logged test runs after either branch, so it
                ' sees whatever code the last call left in Errore, and on a match it retries with
                ' AggiornaPasswordAccount.
                Dim SincroX As New CSincro
                If Not SincroX.AggiornaAccount(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                ElseIf Not CaricaDataBase(Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                Else
                    FM.VisualizzaConferma(NT.TR("UPDATINGACCOUNTCORRECT"))
                End If
                If Errore.CodiceErrore = "not_logged" Then
                    If Not SincroX.AggiornaPasswordAccount(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                    End If
                End If
            Case "AGGIUNGI"
                Dim form As New FStart
                ' The new database goes to the account shown on the right (NomeAccountAttuale).
                ' That account differs from NT.AccountAttuale when another account row is focused.
                form.SAccount = NT.AccountMCP(NomeAccountAttuale)
                form.Storia = FStart.TipoStoria.AggiungiDataBase
                form.ShowDialog()
                If Not CaricaDataBase(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            Case "ELIMINA"
                ' Rows not marked Deleted are counted, and disconnecting is refused at one or
                ' fewer. With two rows the focused one may go; with one it may not, so this path
                ' never removes an account's last listed database.
                Dim numRowVisibleC As Integer = 0
                For Each r As DataRow In CTabella5.TabellaDati.Rows
                    If Not r.RowState = DataRowState.Deleted Then
                        numRowVisibleC += 1
                    End If
                Next
                If numRowVisibleC <= 1 Then
                    FM.VisualizzaErrore(NT.TR("IMPDISCONNECTDB"))
                    Exit Sub
                End If
                Dim Riga As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(Riga) Then
                    FM.VisualizzaErrore(NT.TR("SELDISCONNECTDB"))
                    Exit Sub
                End If
                ' The database whose matricola equals NT.Sistema.NomeSistema cannot be
                ' disconnected here.
                If NT.Sistema.NomeSistema = Riga("matricola") Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                Messaggio = NT.CBOX(NT.TR("DISCONNECTDB") & " """ & Riga("database") & """?", FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda)
                If Messaggio <> FMessaggio.TipoMessaggio.No Then
                    ' Only the first CSistema with that name is removed. Exit For leaves the loop
                    ' straight after Remove, before the enumerator of the modified list is used
                    ' again.
                    For Each sistema In NT.AccountMCP(NomeAccountAttuale).Sistemi
                        If sistema.NomeSistema = Riga("matricola") Then
                            NT.AccountMCP(NomeAccountAttuale).Sistemi.Remove(sistema)
                            Exit For
                        End If
                    Next
                    If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                        Exit Sub
                    Else
                        If Not CaricaDataBase(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                    End If
                End If
            ' The D-ONE popup always offers a seed change and a cloud disconnect. The open-file
            ' item is added only when the focused row's CSistema is an Access database, and it
            ' carries that CSistema as Tag(1) for APRIFILEDB.
            Case "D-ONE"
                FM.ResettaPopMenu()
                AddHandler FM.AggiungiVocePopMenu(NT.TR("MODIFYSEED"), New Object() {"CAMBIASEME"}, Resources.ecology24, True).ItemClick, AddressOf PremoBottonePOP
                Dim rigafocus = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If Not IsNothing(rigafocus) Then
                    Dim selsistema As CSistema = Nothing
                    For Each sistema In NT.AccountMCP(rigafocus("nomeaccount")).Sistemi
                        If sistema.NomeSistema = rigafocus("matricola") Then
                            selsistema = sistema
                            Exit For
                        End If
                    Next
                    If Not IsNothing(selsistema) Then
                        If selsistema.TipoDB = CDati.TipoDataBase.Access Then
                            AddHandler FM.AggiungiVocePopMenu(NT.TR("OPENDB"), New Object() {"APRIFILEDB", selsistema}, Resources.access232, True).ItemClick, AddressOf PremoBottonePOP
                        End If
                    End If
                End If
                AddHandler FM.AggiungiVocePopMenu("Disconnect Cloud", New Object() {"STACCACLOUD"}, Resources.done32, True).ItemClick, AddressOf PremoBottonePOP
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(MousePosition)
            ' The export submenu always starts with the structure export. A CSistema with
            ' Amministratore adds structure-and-data, INVIADONE and MODELLOSITO, and NT.SuperU
            ' adds MYNIOS with SiglaProgramma in place of *s*. The items are grouped under one
            ' EXPORTDB submenu by FM.AggiungiMenuPopMenu; with no focused row or CSistema, no
            ' popup is shown.
            Case "ESPORTASTRUTTURA"
                FM.ResettaPopMenu()
                Dim ElencoBottoni As New List(Of BarItem)
                Dim BB As DevExpress.XtraBars.BarItem = FM.AggiungiVocePopMenu(NT.TR(""), New Object() {"ESPORTASTRUTTURA"}, Resources.flow32, False)
                AddHandler BB.ItemClick, AddressOf PremoBottonePOP
                ElencoBottoni.Add(BB)
                Dim BCloud As Boolean = False
                Dim Riga As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(Riga) Then Exit Sub
                Dim SDB As CSistema = Nothing
                For Each sistema In NT.AccountMCP(Riga("nomeaccount")).Sistemi
                    If sistema.NomeSistema = Riga("matricola") Then
                        SDB = sistema
                        Exit For
                    End If
                Next
                If IsNothing(SDB) Then Exit Sub
                If SDB.Amministratore Then BCloud = True

                If BCloud Then
                    BB = FM.AggiungiVocePopMenu(NT.TR(""), New Object() {"ESPORTASTRUTTURAEDATI"}, Resources.storage_432, False)
                    AddHandler BB.ItemClick, AddressOf PremoBottonePOP
                    ElencoBottoni.Add(BB)
                    BB = FM.AggiungiVocePopMenu(NT.TR(""), New Object() {"INVIADONE"}, Resources.done32, False)
                    AddHandler BB.ItemClick, AddressOf PremoBottonePOP
                    ElencoBottoni.Add(BB)
                End If

                If NT.SuperU Then
                    BB = FM.AggiungiVocePopMenu(Replace(NT.TR("SAVEINMYNIOS"), "*s*", SiglaProgramma), New Object() {"MYNIOS"}, Resources.razzo32, False)
                    AddHandler BB.ItemClick, AddressOf PremoBottonePOP
                    ElencoBottoni.Add(BB)
                End If

                If BCloud Then
                    BB = FM.AggiungiVocePopMenu(NT.TR("BUILDMODELSITE"), New Object() {"MODELLOSITO"}, Resources.box32, False)
                    AddHandler BB.ItemClick, AddressOf PremoBottonePOP
                    ElencoBottoni.Add(BB)
                End If

                If ElencoBottoni.Count > 0 Then
                    FM.AggiungiMenuPopMenu(NT.TR("EXPORTDB"), Resources.export_database32, ElencoBottoni, True)
                    FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                    FM.PM.ShowPopup(MousePosition)
                End If

            ' The import submenu offers structure only and structure with data; PremoBottonePOP
            ' tells them apart by the verb.
            Case "IMPORTASTRUTTURA"
                FM.ResettaPopMenu()
                Dim ElencoBottoni As New List(Of BarItem)
                Dim BB As DevExpress.XtraBars.BarItem = FM.AggiungiVocePopMenu(NT.TR(""), New Object() {"IMPORTASTRUTTURA"}, Nothing, False)
                AddHandler BB.ItemClick, AddressOf PremoBottonePOP
                ElencoBottoni.Add(BB)
                'Struttura e dati
                BB = FM.AggiungiVocePopMenu(NT.TR(""), New Object() {"IMPORTASTRUTTURAEDATI"}, Nothing, False)
                AddHandler BB.ItemClick, AddressOf PremoBottonePOP
                ElencoBottoni.Add(BB)
                FM.AggiungiMenuPopMenu(NT.TR("IMPORTDB"), Resources.import_database32, ElencoBottoni, True)
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(MousePosition)
        End Select
    End Sub

    ''' <summary>
    ''' Builds a site model package from the focused database. It extracts the database with data,
    ''' lets the user tick tables in FSceltaSuTabella, strips the records of unticked tables, blanks
    ''' cloud settings and counters, and zips the JSON as estrazione.txt into a file the user picks.
    ''' It returns False on a closed selection dialog, a cancelled save or an error (E385, E386, or
    ''' E387 with the exception message).
    ''' </summary>
    Public Function PreparaModello(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.MessaggioErrore = ""
        Try
            '************************************************************
            '1 di 2 - Cerco il database corrispondente
            '************************************************************
            Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
            If IsNothing(RigaCorrente) Then
                errore.CodiceErrore = "E385"
                errore.MessaggioErrore = NT.TR("")
                Return False
            End If
            Dim SDB As CSistema = Nothing
            For Each sis As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                If sis.NomeSistema = RigaCorrente("matricola") Then
                    SDB = sis
                    Exit For
                End If
            Next
            If IsNothing(SDB) Then
                errore.CodiceErrore = "E386"
                errore.MessaggioErrore = NT.TR("NOFINDDB")
                Return False
            End If
            '***************************************************************
            '2 di 2 - Estraggo il database
            '***************************************************************
            Dim C1 As New CSincro
            ' EstraiDataBase returns Nothing on failure and leaves errore as it set it.
            Dim pstruttura As Dictionary(Of String, Object) = C1.EstraiDataBase(SDB, True, errore)
            If IsNothing(pstruttura) Then Return False
            ' The serialize-and-deserialize round trip turns nested values into Json.NET JArray
            ' and JObject instances. The loops below depend on this, because they enumerate these
            ' values as JObject and cast sync_box to JArray for Remove.
            Dim stringa As String = JsonConvert.SerializeObject(pstruttura)
            pstruttura = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(stringa)
            ' Numeror holds the number of sync_box records per table, and seleziona is the check
            ' column, where 1 means exported.
            Dim DTModello As New DataTable
            Dim CCX As New DataColumn
            CCX.ColumnName = "tabella"
            CCX.DataType = Type.GetType("System.String")
            DTModello.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "numeror"
            CCX.DataType = Type.GetType("System.Single")
            DTModello.Columns.Add(CCX)
            CCX = New DataColumn
            CCX.ColumnName = "seleziona"
            CCX.DataType = Type.GetType("System.Int32")
            DTModello.Columns.Add(CCX)
            Dim VSelezione = New FSceltaSuTabella With {.Text = NT.TR("EXPORTDB")}
            Dim CGX1 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, VSelezione.CTabella1.VistaGriglia, VSelezione.CTabella1, New CDati.CCampo(CDati.TipoCampo.Check, "seleziona", NT.TR("SEL."), 60), True, errore, False)
            CGX1.OptionsColumn.FixedWidth = True
            Dim CGX2 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, VSelezione.CTabella1.VistaGriglia, VSelezione.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "numeror", NT.TR("NUMBERREC"), 80), False, errore, False)
            CGX2.OptionsColumn.FixedWidth = True
            Dim CGX3 As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, VSelezione.CTabella1.VistaGriglia, VSelezione.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "tabella", NT.TR("TABLE"), 80), False, errore, False)
            ' Tables in this list never reach the model: their sync_box records are removed, and
            ' they get no grid row. Contains is not affected by the repeated names.
            Dim ControlloNoSuperW As Boolean = True
            Dim ElencoTabelle2 As New List(Of String)
            ElencoTabelle2.Add("so_notifications")
            ElencoTabelle2.Add("so_gridusers")
            ElencoTabelle2.Add("so_localuser")
            ElencoTabelle2.Add("so_categories")
            ElencoTabelle2.Add("so_my")
            ElencoTabelle2.Add("info")
            ElencoTabelle2.Add("so_dbversion")
            ElencoTabelle2.Add("so_gridusers")
            ElencoTabelle2.Add("so_localusers")
            ElencoTabelle2.Add("so_my")
            ElencoTabelle2.Add("so_tempimport")

            ' Removing from a JArray while a For Each walks it would break the enumeration, so
            ' each pass removes one match and starts over. For example, three so_my records take
            ' three removing passes and one final pass that finds none.
            While ControlloNoSuperW
                ControlloNoSuperW = False
                For Each ojb As JObject In pstruttura("sync_box")
                    If ElencoTabelle2.Contains(ojb("tablename").ToString) Then
                        CType(pstruttura("sync_box"), JArray).Remove(ojb)
                        ControlloNoSuperW = True
                        Exit For
                    End If
                Next
            End While
            Dim ElencoTabelleVo As New List(Of String)
            Dim NoVuote As Boolean = True
            Dim ElencoTutte As New List(Of String)
            ' Grid rows come from the tables list, skipping excluded names and so_settings. For
            ' users without NT.SuperU, names starting with so_ or lo_ in any case get no row and
            ' are kept in ElencoTabelleVo; with NT.SuperU every other table gets a row.
            For Each ojb As JObject In pstruttura("tables")
                If ElencoTabelle2.Contains(ojb("tablename").ToString) Then Continue For
                If ojb("tablename").ToString = "so_settings" Then Continue For
                NoVuote = True
                If Not NT.SuperU Then
                    If LCase(Mid(ojb("tablename").ToString, 1, 3)) = "so_" Or LCase(Mid(ojb("tablename").ToString, 1, 3)) = "lo_" Then
                        NoVuote = False
                        ElencoTabelleVo.Add(ojb("tablename").ToString)
                    End If
                End If
                If NoVuote Then
                    Dim nr As DataRow = DTModello.NewRow
                    nr("tabella") = ojb("tablename").ToString
                    nr("seleziona") = 0
                    ElencoTutte.Add(nr("tabella"))
                    DTModello.Rows.Add(nr)
                End If
            Next
            '6. Se troviamo tabelle non previste le aggiungiamo
            For Each ojb As JObject In pstruttura("sync_box")
                If ElencoTutte.Contains(ojb("tablename").ToString) = False And ElencoTabelle2.Contains(ojb("tablename").ToString) = False And ElencoTabelleVo.Contains(ojb("tablename").ToString) = False Then
                    If ojb("tablename").ToString = "so_settings" Then Continue For
                    Dim nr As DataRow = DTModello.NewRow
                    nr("tabella") = ojb("tablename").ToString
                    nr("seleziona") = 0
                    ElencoTutte.Add(nr("tabella"))
                    DTModello.Rows.Add(nr)
                End If
            Next
            '7. Conteggio dei record per tabella
            For Each nr As DataRow In DTModello.Rows
                Dim c As Integer = 0
                For Each ojb As JObject In pstruttura("sync_box")
                    If nr("tabella") = ojb("tablename").ToString Then c += 1
                Next
                nr("numeror") = c
            Next
            ' Preselects names that begin with lowercase so_. Mid here is case-sensitive, unlike
            ' the LCase test above.
            For Each nr As DataRow In DTModello.Rows
                If Mid(nr("tabella"), 1, 3) = "so_" Then nr("seleziona") = 1
            Next
            VSelezione.CTabella1.VisualizzaBottoni = False
            VSelezione.CTabella1.VisualizzaBottoniSettaggi = False
            VSelezione.CTabella1.TabellaDati = DTModello

            VSelezione.ShowDialog()
            ' Closing the selection form with ChiusoConX returns False before any file is touched.
            If VSelezione.ChiusoConX Then Return False
            '*************************************************
            '5. Ottengo file su cui salvare
            '*************************************************
            Dim SaveFileDialog1 As New SaveFileDialog()
            ' The filter comes from the FILETYPE2 text with EstensionePacchetto in place of *n*,
            ' the same filter the import and export dialogs use.
            SaveFileDialog1.Filter = Replace(NT.TR("FILETYPE2"), "*n*", EstensionePacchetto)
            SaveFileDialog1.Title = NT.TR("NAMEMODELSITE")
            SaveFileDialog1.CheckPathExists = True
            SaveFileDialog1.FileName = "dbdefault"
            Dim result As DialogResult = SaveFileDialog1.ShowDialog
            If SaveFileDialog1.FileName = "" Or Not result = DialogResult.OK Then Return False
            ' Any earlier estrazione.txt in NT.PercorsoTemp is deleted before it is written again.
            If File.Exists(NT.PercorsoTemp & "estrazione.txt") Then File.Delete(NT.PercorsoTemp & "estrazione.txt")
            '*************************************************
            '7. Salvataggio dati e sistema JSON
            '*************************************************
            DTModello = VSelezione.CTabella1.TabellaDati
            ' Tables kept in ElencoTabelleVo have no row in DTModello. The stripping loop below
            ' therefore never removes their records, and they are always exported.
            For Each sTabella In ElencoTabelleVo
                If Not ElencoTabelle2.Contains(sTabella) Then
                    Dim nr As DataRow = DTModello.NewRow
                    nr("tabella") = sTabella
                    nr("seleziona") = 1
                    ElencoTutte.Add(nr("tabella"))
                End If
            Next
            ControlloNoSuperW = False
            ' Every record of an unticked table is removed with the same restart-after-Remove
            ' loop, and ticked tables keep all their records.
            For Each nr As DataRow In DTModello.Rows
                If nr("seleziona") = 0 Then
                    ControlloNoSuperW = True
                    While ControlloNoSuperW
                        ControlloNoSuperW = False
                        For Each ojb As JObject In pstruttura("sync_box")
                            If nr("tabella") = ojb("tablename").ToString Then
                                CType(pstruttura("sync_box"), JArray).Remove(ojb)
                                ControlloNoSuperW = True
                                Exit For
                            End If
                        Next
                    End While
                End If
            Next
            ' The cvalues of so_settings is JSON whose param entry is itself a JSON string, so
            ' both levels are parsed. Param gets TCLOUD blank, CSCAD 0 and no KEY, and then param
            ' and cvalues are serialized back in that order.
            For Each ojb As JObject In pstruttura("sync_box")
                If ojb("tablename").ToString = "so_settings" Then
                    Dim D0 As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CStr(ojb("cvalues")))
                    Dim D1 As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(D0("param"))
                    D1("TCLOUD") = ""
                    D1("CSCAD") = 0
                    D1.Remove("KEY")
                    D0("param") = JsonConvert.SerializeObject(D1)
                    ojb("cvalues") = JsonConvert.SerializeObject(D0)
                End If
            Next
            ' Counters are reset in the model to countervalue 0 and an empty countermask.
            For Each ojb As JObject In pstruttura("sync_box")
                If ojb("tablename").ToString = "so_counters" Then
                    Dim D0 As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CStr(ojb("cvalues")))
                    D0("countervalue") = 0
                    D0("countermask") = ""
                    ojb("cvalues") = JsonConvert.SerializeObject(D0)
                End If
            Next
            stringa = JsonConvert.SerializeObject(pstruttura)
            File.WriteAllText(NT.PercorsoTemp & "estrazione.txt", stringa)
            '*************************************************
            '8. Creazione file ZIP
            '*************************************************
            Using zip1 As ZipFile = New ZipFile()
                ' The entry is stored at the archive root as estrazione.txt, the name the import
                ' branch reads back from NT.PercorsoTemp after extraction.
                zip1.AddFile(NT.PercorsoTemp & "estrazione.txt", "")
                zip1.Password = "<zip-password>"
                zip1.Save(SaveFileDialog1.FileName)
            End Using
        Catch ex As Exception
            errore.CodiceErrore = "E387"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Carries out popup verbs: Tag(0) of the clicked item selects the branch, and for APRIFILEDB
    ''' Tag(1) holds the CSistema. Any exception not caught inside a branch is shown through
    ''' FM.VisualizzaErrore.
    ''' </summary>
    Public Sub PremoBottonePOP(sender As Object, e As ItemClickEventArgs)
        Try
            Dim n As Object = e.Item.Tag(0)
            '==================================================================================
            '======INVIA DONE=================================================================
            '==================================================================================
            If n = "INVIADONE" Then
                ' If the current account is not registered, the user must confirm a login in
                ' FLoginServer before sending.
                If Not NT.AccountMCP(NT.AccountAttuale).UtenteRegistrato Then
                    Dim ff As New FLoginServer
                    ff.ShowDialog()
                    If Not ff.UtenteConfermato Then Exit Sub
                End If
                Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(RigaCorrente) Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                ' A row whose percorso is empty has no file to send.
                If RigaCorrente("percorso") = "" Then
                    FM.VisualizzaErrore(NT.TR("NODBSEND"))
                    Exit Sub
                End If
                If NT.CBOX(NT.TR("SENDDATABASE"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Exit Sub

                Try
                    ' For example, IDAnonimo 42 and matricola shop give N4_42_shop.zip. The server
                    ' listing below is compared with this name without case.
                    Dim nomefile As String = "N4_" & NT.IDAnonimo & "_" & RigaCorrente("matricola") & ".zip"
                    ' The FM indexer is set to True here and back to False on every exit from this
                    ' Try: duplicate, success or exception.
                    FM(NT.TR("SEND"), NT.TR("DBSENDWAIT")) = True
                    NT.SvuotaTEMP()
                    If File.Exists(NT.PercorsoTemp & nomefile) Then File.Delete(NT.PercorsoTemp & nomefile)
                    ' After NT.SvuotaTEMP and the removal of any stale zip of that name, the
                    ' database file is zipped at the archive root into NT.PercorsoTemp.
                    Using zip1 As ZipFile = New ZipFile()
                        zip1.AddFile(RigaCorrente("percorso"), "")
                        zip1.Password = "<zip-password>"
                        zip1.Save(NT.PercorsoTemp & nomefile)
                    End Using
                    ' The server's listing of zip files is read as a JSON array of objects with a
                    ' name field. A match ends the send with DBSENDALEXIST before anything is
                    ' uploaded.
                    Dim request As HttpWebRequest = HttpWebRequest.Create(NT.IndirizzoServer & "/_databases/?ext=zip")
                    Dim response As HttpWebResponse = request.GetResponse()
                    Dim sr As New StreamReader(response.GetResponseStream())
                    Dim aaa As List(Of Object) = JsonConvert.DeserializeObject(Of List(Of Object))(sr.ReadToEnd)
                    sr.Close()
                    response.Close()
                    For Each ojb As JObject In aaa
                        If LCase(nomefile) = LCase(ojb("name").ToString) Then
                            FM("", "") = False
                            FM.VisualizzaErrore(NT.TR("DBSENDALEXIST"))
                            Exit Sub
                        End If
                    Next
                    ' Uploads with no progress UI and a 50000 ms timeout, that is 50 seconds;
                    ' failures land in the catch as E392.
                    My.Computer.Network.UploadFile(NT.PercorsoTemp & nomefile, NT.IndirizzoServer & "/_databases/" & nomefile,
                                                   "databases", "<ftp-password>", False, 50000, FileIO.UICancelOption.DoNothing)
                    FM.VisualizzaConferma(NT.TR("DBSENDSUCCESFULL"))
                    FM("", "") = False
                Catch ex As Exception
                    FM("", "") = False
                    Errore.CodiceErrore = "E392"
                    Errore.MessaggioErrore = ex.Message
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End Try
                '==================================================================================
                '====== RINOMINA DATABASE =========================================================
                '==================================================================================
            ElseIf n = "CAMBIANOME" Then
                ' A rename changes only the Etichetta label. NomeSistema, which rows and the other
                ' actions match on, stays as it is.
                Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(RigaCorrente) Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                Dim SDB As CSistema = Nothing
                For Each sta As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                    If sta.NomeSistema = RigaCorrente("matricola") Then
                        ' A matching CSistema without Amministratore refuses the rename with
                        ' IMPRENDB.
                        If Not sta.Amministratore Then
                            FM.VisualizzaErrore(NT.TR("IMPRENDB"))
                            Exit Sub
                        Else
                            SDB = sta
                            Exit For
                        End If
                    End If
                Next
                If IsNothing(SDB) Then
                    FM.VisualizzaErrore(NT.TR("NOFINDDB"))
                    Exit Sub
                End If
                '3. CHIEDERE IL NUOVO NOME DEL DATABASE
                Dim ss As String = NT.CINPUT(NT.TR("DBNAME"), SDB.Etichetta, False)
                ' An empty answer, or the same label in another case such as shop for Shop, ends
                ' the rename with no change.
                If UCase(ss) = UCase(SDB.Etichetta) Or ss = "" Then Exit Sub
                ' Labels must be unique within the account, compared without case and ignoring
                ' this database itself.
                For Each sta As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                    If UCase(sta.Etichetta) = UCase(ss) And sta.NomeSistema <> SDB.NomeSistema Then
                        FM.VisualizzaErrore(NT.TR("NAMEDBALREADYEX"))
                        Exit Sub
                    End If
                Next
                SDB.Etichetta = ss
                ' Cloud databases are also renamed through CSincro.RinominaSistema before the
                ' account store is saved.
                If SDB.Cloud Then
                    If Not New CSincro().RinominaSistema(NT.AccountMCP(RigaCorrente("nomeaccount")), SDB, ss, Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                        Exit Sub
                    End If
                End If

                If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                ' Only the focused row is updated and refreshed; the grids are not reloaded.
                RigaCorrente("database") = ss
                CTabella5.VistaGriglia.RefreshRow(CTabella5.VistaGriglia.FocusedRowHandle)
                '========================================================================================
                If SDB.NomeSistema = NT.Sistema.NomeSistema Then FM.EtichettaDB.Text = NT.Sistema.Etichetta
                '==================================================================================
                '====== STACCA DATABASE CLOUD =====================================================
                '==================================================================================
            ElseIf n = "STACCACLOUD" Then
                ' Turns a cloud database into a local one. It needs Cloud set and a non-empty
                ' PercorsoDataBase, and after confirmation it clears Cloud, VersionePRO and
                ' VersioneStandard and appends _loc to NomeSistema. For example, shop becomes
                ' shop_loc, and SelezionaAccount then shows its type as FREE.
                Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(RigaCorrente) Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                Dim SDB As CSistema = Nothing
                For Each sta As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                    If sta.NomeSistema = RigaCorrente("matricola") Then
                        SDB = sta
                        Exit For
                    End If
                Next
                If IsNothing(SDB) Then
                    FM.VisualizzaErrore(NT.TR("NOFINDDB"))
                    Exit Sub
                End If
                If Not SDB.Cloud Or SDB.PercorsoDataBase = "" Then
                    FM.VisualizzaErrore("The selected database is not a cloud.")
                    Exit Sub
                End If
                Dim Messaggio As FMessaggio.TipoMessaggio
                Messaggio = NT.CBOX("Disconnect from the cloud? The database on the server will not be deleted.", FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda)
                If Messaggio = FMessaggio.TipoMessaggio.No Then Exit Sub
                SDB.Cloud = False
                Dim strAppoggio As String = SDB.NomeSistema
                SDB.VersionePRO = False
                SDB.VersioneStandard = False
                SDB.NomeSistema = SDB.NomeSistema & "_loc"
                If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                ' The grids are rebuilt before the menu check, which compares the new NomeSistema
                ' with that of NT.Sistema.
                If Not CaricaDataBase(Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                If SDB.NomeSistema = NT.Sistema.NomeSistema Then
                    If Not FM.GeneraMenu(True, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                End If
                '==================================================================================
                '=== APRI DB ON FOLDER ============================================================
                '==================================================================================
            ElseIf n = "APRIFILEDB" Then
                ' Hands the path to the shell, which opens it with the program associated with its
                ' file type.
                Diagnostics.Process.Start(CType(e.Item.Tag(1), CSistema).PercorsoDataBase)

                '==================================================================================
                '======SCOLLEGA TUTTI DATABASE=====================================================
                '==================================================================================
            ElseIf n = "SCOLLEGATUTTO" Then
                ' After a critical confirmation, every row of the MCP table on NT.CNMCP is
                ' deleted, NT.Sistema.CN is closed and End stops the process. Unlike ELIMINATUTTO,
                ' this leaves the database files on disk.
                If NT.CBOX(NT.TR("CONFIRMDISCONNECTALL"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico) = FMessaggio.TipoMessaggio.No Then Exit Sub
                Try
                    Dim comando As OleDbCommand = NT.CNMCP.CreateCommand
                    comando.CommandText = "DELETE FROM MCP"
                    ' ExecuteReader runs the DELETE, and RecordsAffected reports the number of
                    ' rows it removed.
                    Dim RA As Integer = comando.ExecuteReader.RecordsAffected
                    NT.Sistema.CN.Close()
                    NT.CBOX(NT.TR("OPERATIONCOMPLETE"), FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Info)
                    End
                Catch ex As Exception

                End Try
                '==================================================================================
                '======ELIMINA TUTTO DATABASE=====================================================
                '==================================================================================
            ElseIf n = "ELIMINATUTTO" Then
                ' Two critical confirmations are needed before the store is emptied and any file
                ' is deleted.
                If NT.CBOX(NT.TR("CONFIRMDELETEALL1"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico) = FMessaggio.TipoMessaggio.No Then Exit Sub
                If NT.CBOX(NT.TR("CONFIRMDELETEALL2"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico) = FMessaggio.TipoMessaggio.No Then Exit Sub
                Try
                    Dim comando As OleDbCommand = NT.CNMCP.CreateCommand
                    comando.CommandText = "DELETE FROM MCP"
                    Dim RA As Integer = comando.ExecuteReader.RecordsAffected
                    NT.Sistema.CN.Close()
                    ' The keys are copied to a list first. The Access file of every CSistema not
                    ' marked Eliminato is then deleted, across all accounts.
                    Dim ll As New List(Of String)(NT.AccountMCP.Keys)
                    For Each ss As String In ll
                        For Each sss As CSistema In NT.AccountMCP(ss).Sistemi
                            If Not sss.Eliminato And sss.TipoDB = CDati.TipoDataBase.Access Then File.Delete(sss.PercorsoDataBase)
                        Next
                    Next
                    NT.CBOX(NT.TR("DELETEALLCOMPLETE"), FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Info)
                    End
                Catch ex As Exception
                    ' The process also ends after an error, once the message has been shown.
                    FM.VisualizzaErrore(ex.Message)
                    End
                End Try
                '==================================================================================
                '======CREA DATABASE LOCALE=======================================================
                '==================================================================================
            ElseIf n = "CREADATABASELOCALE" Then
                ' Creates a local Access database for the account of NT.AccountAttuale. It takes a
                ' label unique without case, a NomeSistema derived from it, a folder chosen by the
                ' user and a copy of Data\DUMMY.mdb, then runs DB.CreaDataBaseBase; the CSistema
                ' is added and saved only if that call succeeds.
                Dim et As String = NT.CINPUT(NT.TR("INSERTNAMEDBTOCREATE"), "", False)
                If et = "" Then Exit Sub
                For Each sta As CSistema In NT.AccountMCP(NT.AccountAttuale).Sistemi
                    If LCase(sta.Etichetta) = LCase(et) Then
                        FM.VisualizzaErrore(NT.TR("NAMEDBALREADYEX"))
                        Exit Sub
                    End If
                Next
                ' NT.RimpiazzaCaratteriVietati gives the base name. If it matches an existing
                ' NomeSistema without case, 1 is appended and the check restarts, so with Shop and
                ' Shop1 taken the result is Shop11.
                Dim nomes As String = NT.RimpiazzaCaratteriVietati(et)
                Dim continua As Boolean = True
                While continua
                    continua = False
                    For Each sta As CSistema In NT.AccountMCP(NT.AccountAttuale).Sistemi
                        If LCase(sta.NomeSistema) = LCase(nomes) Then
                            nomes = nomes & "1"
                            continua = True
                            Exit For
                        End If
                    Next
                End While
                Dim fd As New FolderBrowserDialog
                fd.Description = NT.TR("SELECTDIRFORNEWDB")
                Dim Result As DialogResult = fd.ShowDialog
                If Result = DialogResult.OK And fd.SelectedPath <> "" Then
                    Dim nd As New CSistema
                    nd.TipoDB = CDati.TipoDataBase.Access
                    nd.Etichetta = et
                    nd.NomeSistema = nomes
                    nd.Settaggi = NT.AccountMCP(NT.AccountAttuale)
                    nd.Cloud = False
                    nd.Amministratore = True
                    nd.IDUtente = 0
                    nd.TID = 0
                    nd.TIDServer = 0
                    ' CSincro.InformaCreazionedbCloud is called before the folder check, so it
                    ' runs even when an existing file then stops the creation.
                    Call New CSincro().InformaCreazionedbCloud(NT.AccountMCP(NT.AccountAttuale), nd)
                    If File.Exists(fd.SelectedPath & "\" & nd.NomeSistema & ".mdb") Then
                        FM.VisualizzaErrore(NT.TR("DBALREADYEXINDIR"))
                        Exit Sub
                    End If
                    ' The connection string points at <folder>\<NomeSistema>.mdb through the Jet
                    ' 4.0 OLE DB provider.
                    nd.StringaDataBase = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fd.SelectedPath & "\" & nd.NomeSistema & ".mdb;Persist Security Info=False;Jet OLEDB:Database Password=<db-password>"
                    If Not File.Exists(fd.SelectedPath & "\" & nd.NomeSistema & ".mdb") Then
                        ' The new file starts as a copy of DUMMY.mdb from the program's Data
                        ' folder. File.Copy would throw if the target existed, and the earlier
                        ' check exits in that case.
                        File.Copy(NT.PercorsoProgramma & "Data\DUMMY.mdb", fd.SelectedPath & "\" & nd.NomeSistema & ".mdb")
                    End If

                    If Not DB.CreaDataBaseBase(nd, nd.NomeUtente, nd.PassWordUtente, False, Errore, False) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                        Exit Sub
                    Else
                        ' The CSistema joins the account only after DB.CreaDataBaseBase succeeds;
                        ' then the store is saved and the grids are rebuilt.
                        NT.AccountMCP(NT.AccountAttuale).Sistemi.Add(nd)
                        'Salvataggio nella tabella
                        If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        Else
                            If Not CaricaDataBase(Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                        End If
                    End If
                End If
                '==================================================================================
                '======IMPORTA DATABASE STRUTTURA/STRUTTURA E DATI=================================
                '==================================================================================
            ElseIf n = "IMPORTASTRUTTURA" Or n = "IMPORTASTRUTTURAEDATI" Then
                ' Imports a package into the focused database. IMPORTASTRUTTURA keeps only the
                ' records of so_ tables and sends counters for cloud databases, while
                ' IMPORTASTRUTTURAEDATI installs the package's records as read. For a cloud
                ' database, the users entry is dropped in both modes.
                Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(RigaCorrente) Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                Dim SDB As CSistema = Nothing
                For Each sta As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                    If sta.NomeSistema = RigaCorrente("matricola") Then
                        SDB = sta
                        Exit For
                    End If
                Next
                If IsNothing(SDB) Then
                    FM.VisualizzaErrore(NT.TR("NOFINDDB"))
                    Exit Sub
                End If
                '3. Inserimento del percorso del pacchetto
                Dim OpenFileDialog1 As New OpenFileDialog()
                OpenFileDialog1.Filter = Replace(NT.TR("FILETYPE2"), "*n*", EstensionePacchetto)
                OpenFileDialog1.Title = NT.TR("NAMEFILEIMPORT")
                OpenFileDialog1.CheckPathExists = True
                Dim result As DialogResult = OpenFileDialog1.ShowDialog
                If OpenFileDialog1.FileName = "" Or Not result = DialogResult.OK Then Exit Sub
                Dim percorso As String = OpenFileDialog1.FileName
                ' The format follows the extension. Txt, and ec followed by NomeProgramma, both
                ' compared in lower case, are read as JSON text; NomeProgramma alone is read as a
                ' zip holding estrazione.txt. Any other extension leaves pstruttura empty when it
                ' reaches NT.ControllaSuperSeme.
                Dim f As CPocketSell.DatPercorsoFile = NT.SmontaPercorso(percorso)
                Dim pstruttura As New Dictionary(Of String, Object)
                If LCase(f.EstensioneFile) = "txt" Then
                    pstruttura = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(File.ReadAllText(percorso))
                ElseIf LCase(f.EstensioneFile) = LCase(NomeProgramma) Then
                    If File.Exists(NT.PercorsoTemp & "estrazione.txt") Then File.Delete(NT.PercorsoTemp & "estrazione.txt")
                    Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(percorso)
                        ' Before extraction, every entry's resolved path must lie inside the temp
                        ' folder, or an empty NT.PercorsoTemp falls back to the current folder.
                        ' The trailing separator stops a sibling such as C:\Temp2\x from passing a
                        ' check against C:\Temp. An entry whose .. climbs out throws IOException
                        ' before any file is written.
                        Dim cartellaBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(NT.PercorsoTemp), ".", NT.PercorsoTemp))
                        If Not cartellaBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then cartellaBase &= Path.DirectorySeparatorChar
                        For Each voce As ZipEntry In zip1
                            Dim destinazione As String = Path.GetFullPath(Path.Combine(cartellaBase, voce.FileName))
                            If Not destinazione.StartsWith(cartellaBase, StringComparison.OrdinalIgnoreCase) Then
                                Throw New IOException("Invalid entry path in package: " & voce.FileName)
                            End If
                        Next
                        ' All entries go to NT.PercorsoTemp, and the JSON is then read from
                        ' estrazione.txt there, the name PreparaModello writes.
                        zip1.ExtractAll(NT.PercorsoTemp)
                    End Using
                    Dim stri As String = File.ReadAllText(NT.PercorsoTemp & "estrazione.txt")
                    pstruttura = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(stri)
                ElseIf LCase(f.EstensioneFile) = "ec" & LCase(NomeProgramma) Then
                    pstruttura = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(File.ReadAllText(percorso))
                End If
                ' The package must pass NT.ControllaSuperSeme before the database or its
                ' connection is touched.
                If Not NT.ControllaSuperSeme(pstruttura, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                Dim Elenco As New List(Of JObject)
                ' A structure-only import rebuilds sync_box with only so_ records, compared
                ' without case, and collects the so_counters records in Elenco. For structure with
                ' data, Elenco stays empty, so no counters are sent.
                If n = "IMPORTASTRUTTURA" And pstruttura.ContainsKey("sync_box") Then
                    Dim pStrutturaSB As New JArray
                    For Each j As JObject In pstruttura("sync_box")
                        If Mid(LCase(j("tablename").ToString), 1, 3) = "so_" Then pStrutturaSB.Add(j)
                        If LCase(j("tablename").ToString) = "so_counters" Then Elenco.Add(j)
                    Next
                    pstruttura.Remove("sync_box")
                    pstruttura.Add("sync_box", pStrutturaSB)
                End If
                '4. Se non è aperto il database lo apro
                If IsNothing(SDB.CN) Then
                    SDB.CN = New OleDb.OleDbConnection
                    SDB.CN.ConnectionString = SDB.StringaDataBase
                End If
                Dim Chiudere As Boolean = False
                If SDB.CN.State = ConnectionState.Closed Then
                    SDB.CN.Open()
                    Chiudere = True
                End If
                Dim Sincro As New CSincro
                'PER I DATABASE CLOUD E I COUNTERS
                If SDB.Cloud Then
                    If pstruttura.ContainsKey("users") Then pstruttura.Remove("users")

                    Dim Elenco2 As New List(Of Object)
                    For Each obj As JObject In Elenco
                        Dim s As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(obj("cvalues").ToString)
                        Dim elenco3 As New List(Of String)(s.Keys)
                        Dim ss As New Dictionary(Of String, Object)
                        ss.Add("gguid", s("gguid"))
                        ss.Add("tid", s("tidserver"))
                        ss.Add("countervalue", s("countervalue"))
                        ss.Add("countermask", s("countermask"))
                        ss.Add("counterlabel", s("counterlabel"))
                        Elenco2.Add(ss)
                    Next
                    If Elenco2.Count > 0 Then
                        If Not Sincro.InviaContatori(NT.AccountMCP(NomeAccountAttuale), SDB, Elenco2, Errore) Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    End If
                End If

                ' The navigation pane is coloured dark orange before InstallaPacchetto, which also
                ' receives FM.NavButton2 and FM.TileNavPane1.
                FM.TileNavPane1.Appearance.BackColor = Color.DarkOrange
                If Not Sincro.InstallaPacchetto(NT.AccountMCP(NomeAccountAttuale), SDB, True, pstruttura, False, True, False, False, Errore, FM.NavButton2, FM.TileNavPane1, False) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    If Chiudere Then SDB.CN.Close()
                    Exit Sub
                End If
                ' After the install, the settings are saved with SalvaSettaggi and then with
                ' SalvaSettaggiSO, and a failure of either stops the import with its message.
                If Not SDB.SalvaSettaggi(Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    If Chiudere Then SDB.CN.Close()
                    Exit Sub
                End If
                If Not SDB.SalvaSettaggiSO(Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    If Chiudere Then SDB.CN.Close()
                    Exit Sub
                End If
                ' The seed column shows SDB.Seme as it is after the install, and the menu is
                ' rebuilt when SDB carries the NomeSistema of NT.Sistema.
                RigaCorrente("seme") = SDB.Seme
                CTabella5.VistaGriglia.RefreshRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If Chiudere Then SDB.CN.Close()
                If SDB.NomeSistema = NT.Sistema.NomeSistema Then
                    FM.GeneraMenu(True, Errore)
                End If
                FM.VisualizzaConferma(NT.TR("IMPORTENDED"))
                '==================================================================================
                '======CAMBIA SEME=================================================================
                '==================================================================================
            ElseIf n = "CAMBIASEME" Then
                ' Changes the seed of the focused database, which needs a non-empty
                ' StringaDataBase. The new seed is upper-cased, so entering shop over SHOP changes
                ' nothing. It is saved in the account store first and then in the database through
                ' SalvaSettaggiSO.
                Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(RigaCorrente) Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                Dim SDB As CSistema = Nothing
                For Each sta As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                    If sta.NomeSistema = RigaCorrente("matricola") Then
                        SDB = sta
                        Exit For
                    End If
                Next
                If IsNothing(SDB) Then
                    FM.VisualizzaErrore(NT.TR("NOFINDDB"))
                    Exit Sub
                End If
                If SDB.StringaDataBase = "" Then
                    FM.VisualizzaErrore(NT.TR("ALLERTMODSEED1"))
                    Exit Sub
                End If
                '3. CHIEDERE IL NUOVO SEME
                Dim ns As String = UCase(NT.CINPUT(NT.TR("INSERTSEEDDB"), SDB.Seme, False))
                If ns = UCase(SDB.Seme) Or ns = "" Then Exit Sub
                SDB.Seme = ns
                If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                Else
                    ' A missing connection is created with **VOLUME** in StringaDataBase replaced
                    ' by NT.VolumeProgramma, and then opened; an existing connection that is
                    ' closed is opened as well.
                    If IsNothing(SDB.CN) Then
                        SDB.CN = New OleDbConnection
                        SDB.CN.ConnectionString = Replace(SDB.StringaDataBase, "**VOLUME**", NT.VolumeProgramma)
                        SDB.CN.Open()
                    End If
                    If SDB.CN.State = ConnectionState.Closed Then SDB.CN.Open()

                    SDB.Seme = ns
                    If Not SDB.SalvaSettaggiSO(Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                        Exit Sub
                    End If
                    ' The connection is closed afterwards unless SDB carries the NomeSistema of
                    ' NT.Sistema, in which case it stays open.
                    If Not IsNothing(SDB.CN) And SDB.NomeSistema <> NT.Sistema.NomeSistema Then
                        If SDB.CN.State <> ConnectionState.Closed Then SDB.CN.Close()
                    End If
                    If Not CaricaDataBase(Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                        Exit Sub
                    End If
                End If
                '==================================================================================
                '======SALVA IN MYNIOS=================================================================
                '==================================================================================
            ElseIf n = "MYNIOS" Then
                ' Sends the focused database's structure, extracted without data, through
                ' InviaPacchettoMyIxrirex under its label; the account needs a non-zero IdAccount.
                Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(RigaCorrente) Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                If NT.AccountMCP(RigaCorrente("nomeaccount")).IdAccount = 0 Then
                    FM.VisualizzaErrore(NT.TR("FORSAVEDBNECESACN4"))
                    Exit Sub
                End If
                Dim SDB As CSistema = Nothing
                For Each sta As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                    If sta.NomeSistema = RigaCorrente("matricola") Then
                        SDB = sta
                        Exit For
                    End If
                Next
                If IsNothing(SDB) Then
                    FM.VisualizzaErrore(NT.TR("NOFINDDB"))
                    Exit Sub
                End If
                Dim SincroX As New CSincro
                Dim pstruttura = SincroX.EstraiDataBase(SDB, False, Errore)
                If IsNothing(pstruttura) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If
                If Not SincroX.InviaPacchettoMyIxrirex(NT.AccountMCP(RigaCorrente("nomeaccount")), SDB, SDB.Etichetta, pstruttura, 0, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                Else
                    FM.VisualizzaConferma(Replace(NT.TR("PAKMYNIOSUPCORRECT"), "*s*", SiglaProgramma))
                End If
                ' Whatever the result of the send, the first tab whose first control is a
                ' CMyIxrirex reloads its data.
                For Each tb As DevExpress.XtraTab.XtraTabPage In FM.ContenitoreTAB.TabPages
                    If tb.Controls.Count > 0 Then
                        If TypeOf (tb.Controls(0)) Is CMyIxrirex Then
                            CType(tb.Controls(0), CMyIxrirex).CaricaDati()
                            Exit For
                        End If
                    End If
                Next
            ElseIf n = "MODELLOSITO" Then
                ' On success MODELSAVED is confirmed; otherwise the message PreparaModello left in
                ' Errore is shown.
                If Not PreparaModello(Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                Else
                    FM.VisualizzaConferma(NT.TR("MODELSAVED"))
                End If
                '==================================================================================
                '======ESPORTA DATABASE STRUTTURA/STRUTTURA E DATI=================================
                '==================================================================================
            ElseIf n = "ESPORTASTRUTTURA" Or n = "ESPORTASTRUTTURAEDATI" Then
                ' Export needs the CSistema of the focused row, and the verb decides whether data
                ' is included.
                Dim RigaCorrente As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
                If IsNothing(RigaCorrente) Then
                    FM.VisualizzaErrore(NT.TR(""))
                    Exit Sub
                End If
                Dim SDB As CSistema = Nothing
                For Each sta As CSistema In NT.AccountMCP(RigaCorrente("nomeaccount")).Sistemi
                    If sta.NomeSistema = RigaCorrente("matricola") Then
                        SDB = sta
                        Exit For
                    End If
                Next
                If IsNothing(SDB) Then
                    FM.VisualizzaErrore(NT.TR("NOFINDDB"))
                    Exit Sub
                End If
                EsportaPacchetto(SDB, n = "ESPORTASTRUTTURAEDATI")
            End If
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>Exports SDB to a package file that the user picks: its structure, and its data with ConDati.</summary>
    Friend Shared Sub EsportaPacchetto(SDB As CSistema, ConDati As Boolean)
        '5. Ottengo file su cui salvare
        Dim SaveFileDialog1 As New SaveFileDialog()
        ' The dialog proposes NomeSistema as the file name and uses the same filter as the import
        ' dialog.
        SaveFileDialog1.Filter = Replace(NT.TR("FILETYPE2"), "*n*", EstensionePacchetto)
        SaveFileDialog1.Title = NT.TR("NAMEFILEEXPORT")
        SaveFileDialog1.CheckPathExists = True
        SaveFileDialog1.FileName = SDB.NomeSistema
        Dim result As DialogResult = SaveFileDialog1.ShowDialog
        If SaveFileDialog1.FileName = "" Or Not result = DialogResult.OK Then Exit Sub
        Dim percorso As String = SaveFileDialog1.FileName
        '6. Dissezioniamo il percorso
        NT.SmontaPercorso(percorso)
        '7. Salvataggio dati e sistema JSON
        Dim Sincro As New CSincro
        ' EstraiDataBase receives ConDati as its data flag; a Nothing result ends the export with
        ' the message in Errore.
        Dim pstruttura As Dictionary(Of String, Object)
        If ConDati Then
            pstruttura = Sincro.EstraiDataBase(SDB, True, Errore)
        Else
            pstruttura = Sincro.EstraiDataBase(SDB, False, Errore)
        End If
        If IsNothing(pstruttura) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If
        '8. Se esiste il file lo cancello
        If File.Exists(percorso) Then File.Delete(percorso)
        ' The field list from DB.ElencoCampiFileXEsportazione always includes *welcome*, and also
        ' * when data is exported. It is taken from NT.Sistema rather than from SDB and passed to
        ' NT.SalvaPacchetto together with the structure.
        Dim DTTabelle As Dictionary(Of String, List(Of Object())) = Nothing
        Dim lcampi As New List(Of String)
        If Not ConDati Then
            lcampi.Add("*welcome*")
        Else
            lcampi.Add("*welcome*")
            lcampi.Add("*")
        End If
        DTTabelle = DB.ElencoCampiFileXEsportazione(NT.Sistema, lcampi)
        If Not NT.SalvaPacchetto(percorso, pstruttura, Errore, DTTabelle) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        Else
            FM.VisualizzaConferma(NT.TR("EXPORTSUCCESS"))
        End If
    End Sub
    '************************************************************************
    'Funzione di cambiamento account
    '************************************************************************
    Private Sub CTabella4_CambioFocusRiga(Tabella As CTabella, Riga As DataRow) Handles CTabella4.CambioFocusRiga
        ' The right grid follows the focused account row; a Nothing row is ignored.
        If Not IsNothing(Riga) Then SelezionaAccount(Riga("nomeaccount"))
    End Sub
#Disable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    ''' <summary>
    ''' Carica la tabella DATABASE relativa all'account selezionato
    ''' </summary>
    ''' <param name="NomeAccount">Nome dell'account da selezionare</param>
#Enable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    ''' <summary>
    ''' Refills the right grid's existing table for the account instead of replacing it, between
    ''' BeginDataUpdate and EndDataUpdate so the view updates once. Nothing happens before
    ''' CaricaDataBase has assigned the table, and CSistema entries marked Eliminato are skipped.
    ''' </summary>
    Private Sub SelezionaAccount(NomeAccount As String)
        If Not IsNothing(CTabella5.TabellaDati) Then
            CTabella5.VistaGriglia.BeginDataUpdate()
            Dim TD As DataTable = CTabella5.TabellaDati
            ' AGGIUNGI, the counter send and the double click use NomeAccountAttuale as their key
            ' into NT.AccountMCP.
            NomeAccountAttuale = NomeAccount
            TD.Rows.Clear()
            ' AGGIORNA is shown only when the account's UtenteRegistrato is True.
            CTabella5.VisualizzaBottone("AGGIORNA") = NT.AccountMCP(NomeAccount).UtenteRegistrato
            For Each Sistema In NT.AccountMCP(NomeAccount).Sistemi
                If Not Sistema.Eliminato Then
                    Dim rr As DataRow = TD.NewRow
                    rr("nomeaccount") = NomeAccount
                    rr("gguid") = Guid.NewGuid.ToString
                    rr("database") = Sistema.Etichetta
                    rr("matricola") = Sistema.NomeSistema
                    rr("seme") = Sistema.Seme
                    ' For size, a PER_USER cloud shows U and its user quota, so a quota of 5 gives
                    ' U5. Other clouds show TaglioCloud, and local databases show a dash.
                    If Sistema.Cloud Then
                        If Sistema.TaglioCloud = "PER_USER" Then
                            rr("taglia") = "U" & Sistema.Quota_Utenti.ToString
                        Else
                            rr("taglia") = Sistema.TaglioCloud
                        End If
                    Else
                        rr("taglia") = "-"
                    End If
                    ' Backup fields are set only for local databases, and a missing folder shows
                    ' the IMPOST text in the link cell.
                    If Not Sistema.Cloud Then
                        rr("cartellabackup") = If(Sistema.CartellaBackup <> "", Sistema.CartellaBackup, NT.TR("IMPOST"))
                        rr("tipobackup") = Sistema.TipoBackup
                    End If
                    ' A zero ScadenzaTid shows a dash; otherwise the cell shows the date from
                    ' NT.NumToTid in short format.
                    If Sistema.ScadenzaTid <> 0 Then rr("scadenza") = NT.NumToTid(Sistema.ScadenzaTid).ToShortDateString Else rr("scadenza") = "-"
                    rr("stringadatabase") = Sistema.StringaDataBase
                    ' The type is chosen in order of precedence: CLOUD, then PRO, then STD, and
                    ' FREE when none of the flags is set.
                    If Sistema.Cloud Then
                        rr("tipo") = "CLOUD"
                    ElseIf Sistema.VersionePRO Then
                        rr("tipo") = "PRO"
                    ElseIf Sistema.VersioneStandard Then
                        rr("tipo") = "STD"
                    Else
                        rr("tipo") = "FREE"
                    End If
                    ' CC is 5 on the row whose connection string equals NT.Sistema.StringaDataBase
                    ' and 0 elsewhere, as in the account table.
                    If NT.Sistema.StringaDataBase = rr("stringadatabase") Then
                        rr("CC") = 5
                    Else
                        rr("CC") = 0
                    End If
                    ' Access rows show their file path, or a dash when it is empty. Other rows
                    ' show the server= and database= parts of the connection string, so
                    ' Server=host;Database=shop;User Id=u gives Server=host   Database=shop,
                    ' joined by three spaces.
                    If Sistema.TipoDB = CDati.TipoDataBase.Access Then
                        rr("percorso") = Sistema.PercorsoDataBase
                        If rr("percorso") = "" Then rr("percorso") = "-"
                    Else
                        'Estraggo Source DB Server
                        Dim [String]() As String = Split(Sistema.StringaDataBase, ";")
                        For Each n As String In [String]
                            If InStr(LCase(n), "server=") > 0 Then
                                rr("percorso") = n
                                Exit For
                            End If
                        Next
                        For Each n As String In [String]
                            If InStr(LCase(n), "database=") > 0 Then
                                rr("percorso") = rr("percorso") & "   " & n
                                Exit For
                            End If
                        Next
                    End If
                    TD.Rows.Add(rr)
                End If
            Next
            CTabella5.VistaGriglia.EndDataUpdate()
        End If
    End Sub

    ''' <summary>
    ''' A change of the backup on closing of the focused local database (FMain's closing zips it into
    ''' bk_<name>.zip of its folder): the folder the user chooses, or TipoBackup (1 on closing, else 0);
    ''' saved in its CSistema and the account store as a rename is.
    ''' </summary>
    Private Sub CambioBackup(sender As Object, e As EventArgs)
        Dim Riga As DataRow = CTabella5.VistaGriglia.GetDataRow(CTabella5.VistaGriglia.FocusedRowHandle)
        If IsNothing(Riga) Then Exit Sub
        ' The CSistema is found by matricola within the row's account; rows without one, and cloud
        ' databases, are ignored.
        Dim SDB As CSistema = NT.AccountMCP(Riga("nomeaccount")).Sistemi.Find(Function(S) S.NomeSistema = Riga("matricola"))
        If IsNothing(SDB) OrElse SDB.Cloud Then Exit Sub
        If TypeOf e Is DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs Then
            ' CellValueChanged fires for any column of the view, so only a change of the
            ' tipobackup check goes on.
            If CType(e, DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs).Column.FieldName <> "tipobackup" Then Exit Sub
            SDB.TipoBackup = If(Riga("tipobackup") = 1, 1, 0)
        Else
            ' The link editor is closed before the folder dialog opens, so the row is written
            ' without an open editor on it.
            CTabella5.VistaGriglia.CloseEditor()
            Dim fd As New FolderBrowserDialog
            If fd.ShowDialog <> DialogResult.OK OrElse fd.SelectedPath = "" Then Exit Sub
            SDB.CartellaBackup = fd.SelectedPath
            Riga("cartellabackup") = fd.SelectedPath
        End If
        ' Both kinds of change are stored with NT.SalvaSettaggiMCP.
        If Not NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    Private Sub CTabella5_StileRiga(Tabella As CTabella, e As RowCellStyleEventArgs) Handles CTabella5.StileRiga
    End Sub

    Private Sub CTabella5_DoppioClickRiga(Sender As CTabella, Riga As DataRow) Handles CTabella5.DoppioClickRiga
        ' A double click passes the row's matricola and NomeAccountAttuale to FM.ApriDatabase.
        FM.ApriDatabase(Riga("matricola"), NomeAccountAttuale, False)
    End Sub

    Private Sub CTabella5_PremutoGuida(sender As Object) Handles CTabella5.PremutoGuida
        ' The help button passes the database key to NT.LinkRedirect and shows the message in
        ' Errore if the call fails.
        If Not NT.LinkRedirect("database", Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
    End Sub

    ''' <summary>
    ''' Name of the account whose databases fill the right grid; it stays empty until
    ''' SelezionaAccount first runs.
    ''' </summary>
    Private NomeAccountAttuale As String = ""

    ''' <summary>
    ''' InitializeComponent creates the controls before the D-ONE buttons are added. Those buttons
    ''' are added only when NT.SuperU is set and NT.SuperW is not, and the tab headers are hidden.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If NT.SuperU And Not NT.SuperW Then
            CTabella4.AggiungiBottone(NT.TR("D-ONECOMMAND"), "D-ONE", Resources.done24)
            CTabella5.AggiungiBottone(NT.TR("D-ONECOMMAND"), "D-ONE", Resources.done24)
        End If

        Me.BackColor = NT.ColoreSfondo
        TableLayoutPanel2.BackColor = NT.ColoreSfondo
        CTabella4.Sfondo = NT.ColoreSfondo
        CTabella5.Sfondo = NT.ColoreSfondo
        XtraTabControl1.ShowTabHeader = DefaultBoolean.False
    End Sub
End Class
