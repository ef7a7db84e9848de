' Shows the Lua scripts stored in so_scriptslua in an editable grid and writes the user's changes
' back to the database and to the in-memory script caches. CaricaScript builds the grid columns
' and loads the rows once, adding text columns that show the numeric type, user-category and
' client values in readable form. Adding a row, editing a cell or opening the script editor
' changes the bound DataRow, and the NN column flags rows that still need writing. Salva sends
' each row through SalvaRiga, which converts the display text back to numbers, runs the SQL and
' rebuilds the compiled script in MMain.NT.Sistema.ElencoScriptLUA and IndiceScriptLUA. Salva then
' deletes the gguids queued in RigheEliminate. ListaTipiScript is shared by every method that
' turns a script type into a label or back, and it is read by position as well as searched.
Imports System.IO
Imports DevExpress.Spreadsheet.Commands
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Views
Imports Newtonsoft.Json

Partial Class CEditorScriptLUA
    Inherits System.Windows.Forms.UserControl
    Implements IOpzioni


    ''' <summary>
    ''' Hands the grid to COpzioni.AggiornaCategorie together with the display column tabilitato and
    ''' the stored column scriptenable, and returns its result unchanged.
    ''' </summary>
    Public Function AggiornaCategorieUtenti(ByRef errore As CPocketSell.CErrore) As Boolean
        Return COpzioni.AggiornaCategorie(CTabella1, {"tabilitato"}, {"scriptenable"}, errore)
    End Function

    ' QUESTE VARIABILI DEVONO ESSERE IN OGNI ESTENSIONE DELL'EDITOR
    Public ListaTipiScript As New List(Of Object())

    ''' <summary>
    ''' Sets up the grid look and fills ListaTipiScript, whose entries are two-element arrays:
    ''' element 0 is the TipoScript value and element 1 its translated label, and other methods read
    ''' them in exactly that order.
    ''' </summary>
    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a  InitializeComponent().
        CTabella1.VisualizzaBottoniSettaggi = False
        ' Column moving, resizing, filtering and sorting are turned off, so the grid keeps the row
        ' order of the bound table, which CaricaScript loads ordered by ind.
        CTabella1.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
        CTabella1.VistaGriglia.OptionsCustomization.AllowColumnResizing = False
        CTabella1.VistaGriglia.OptionsCustomization.AllowFilter = False
        CTabella1.VistaGriglia.OptionsCustomization.AllowSort = False

        ' The control and the grid take the same background colour from MMain.NT.
        Me.BackColor = MMain.NT.ColoreSfondo
        CTabella1.Sfondo = MMain.NT.ColoreSfondo


        ' Entries are added after this point in a fixed sequence, and the list's positions are
        ' only meaningful when it starts empty.
        ListaTipiScript.Clear()

        ' CaricaScript and AggiungiNuovaRigaTabella index this list with the type value itself
        ' (ListaTipiScript(Tipo)), so the entry at position N has to be the type whose value is N.
        ' Inserting, removing or reordering an entry changes which label every stored scripttype
        ' shows, and an index past the end throws.
        ListaTipiScript.Add({CEditorScript.TipoScript.Nessuno, MMain.NT.TR("NOTHINGA")})
        ListaTipiScript.Add({CEditorScript.TipoScript.NuovaScheda, MMain.NT.TR("NEWCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.ApriScheda, MMain.NT.TR("OPENCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PreSalvataggioScheda, MMain.NT.TR("PRESAVECARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostSalvataggioScheda, MMain.NT.TR("POSTSAVECARD")})

        ListaTipiScript.Add({CEditorScript.TipoScript.PreCestinoScheda, MMain.NT.TR("PREGARBCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostCestinoScheda, MMain.NT.TR("POSTGARBCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.RipristinoScheda, MMain.NT.TR("RESTORECARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PreEliminazioneScheda, MMain.NT.TR("PREDELCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostEliminazioneScheda, MMain.NT.TR("POSTDELCARD")})

        ListaTipiScript.Add({CEditorScript.TipoScript.PreStampaScheda, MMain.NT.TR("PREPRINTCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostStampaScheda, MMain.NT.TR("POSTPRINTCARD")})

        ' Action scripts get a user-typed name instead of this label when they are created through
        ' the popup menu.
        ListaTipiScript.Add({CEditorScript.TipoScript.AzioneScheda, MMain.NT.TR("ACTIONONCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.ChiudiScheda, MMain.NT.TR("CLOSECAR")})

        ListaTipiScript.Add({CEditorScript.TipoScript.ValoreInModificaScheda, MMain.NT.TR("VALINMODCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.ValoreCambiatoScheda, MMain.NT.TR("VALMODCARD")})

        ListaTipiScript.Add({CEditorScript.TipoScript.AggiuntaRigaTabella, MMain.NT.TR("ADDROWONTABLE")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PreSalvataggioRigaTabella, MMain.NT.TR("PRESAVEROWTABLE")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostSalvataggioRigaTabella, MMain.NT.TR("POSTSAVEROWTABLE")})

        ListaTipiScript.Add({CEditorScript.TipoScript.PreCestinoRitaTabella, MMain.NT.TR("PREGARROWTABLE")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostCestinoRigaTabella, MMain.NT.TR("POSTGARROWTABLE")})
        ListaTipiScript.Add({CEditorScript.TipoScript.RipristinoRigaTabella, MMain.NT.TR("RESTOREROWTABLE")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PreEliminazioneRigaTabella, MMain.NT.TR("PREDELROWTABLE")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostEliminazioneRigaTabella, MMain.NT.TR("POSTDELROWTABLE")})

        ListaTipiScript.Add({CEditorScript.TipoScript.AzioneRigaTabella, MMain.NT.TR("ACTIONONROWTABLE")})
        ListaTipiScript.Add({CEditorScript.TipoScript.ValoreCambiatoRigaTabella, MMain.NT.TR("VALUECHANGEONROWTABLE")})

        ' Program-level types are saved with a table name made of "**" plus the program name, not
        ' a real table.
        ListaTipiScript.Add({CEditorScript.TipoScript.AperturaDataBase, MMain.NT.TR("SCRIPTOPENDB")})
        ListaTipiScript.Add({CEditorScript.TipoScript.AperturaProgramma, MMain.NT.TR("SCRIPTOPENPROG")})
        ListaTipiScript.Add({CEditorScript.TipoScript.ChiusuraProgramma, MMain.NT.TR("SCRIPTCLOSEPROG")})
        ListaTipiScript.Add({CEditorScript.TipoScript.AzioneProgramma, MMain.NT.TR("SCRIPTACTIONPROG")})

        ListaTipiScript.Add({CEditorScript.TipoScript.PreArchiviazioneScheda, MMain.NT.TR("PREARCCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostArchiviazioneScheda, MMain.NT.TR("POSTARCCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PreArchiviazioneRiga, MMain.NT.TR("PREARCROW")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostArchiviazioneRiga, MMain.NT.TR("POSTARCROW")})

        ' These synchronisation types are offered only under the program submenu of the add popup.
        ListaTipiScript.Add({CEditorScript.TipoScript.RicezioneNuoviDatiSync, MMain.NT.TR("RECEIVNEWDATASYNC")})
        ListaTipiScript.Add({CEditorScript.TipoScript.RicezioneAggiornamentiDatiSync, MMain.NT.TR("RECEIVUPDATASYNC")})
        ListaTipiScript.Add({CEditorScript.TipoScript.InizioSincronizzazione, MMain.NT.TR("SCSTARTSYNC")})
        ListaTipiScript.Add({CEditorScript.TipoScript.FineSincronizzazione, MMain.NT.TR("SCENDSYNC")})
        ListaTipiScript.Add({CEditorScript.TipoScript.RicezioneEliminazioneDatiSync, MMain.NT.TR("DELETEDATASYNC")})
        ListaTipiScript.Add({CEditorScript.TipoScript.AcquisizioneContatoreScheda, MMain.NT.TR("RECEIVCOUNTERCARD")})
        ListaTipiScript.Add({CEditorScript.TipoScript.AcquisizioneContatoreRiga, MMain.NT.TR("RECEIVCOUNTERTROW")})

        ' The print action type, like the action and button types, is kept out of IndiceScriptLUA
        ' by SalvaRiga.
        ListaTipiScript.Add({CEditorScript.TipoScript.AzioneStampaScheda, MMain.NT.TR("PRINTER")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PreStampaRiga, MMain.NT.TR("PREPRINTROW")})
        ListaTipiScript.Add({CEditorScript.TipoScript.PostStampaRiga, MMain.NT.TR("POSTPRINTROW")})

        '**** PULSANTI IN PROGRAMMA E SCHEDA
        ListaTipiScript.Add({CEditorScript.TipoScript.PulsanteScheda, MMain.NT.TR("BUTTONFORM")})
        ' The two button types are the last entries, so their labels sit at the highest positions
        ' of the list.
        ListaTipiScript.Add({CEditorScript.TipoScript.PulsanteProgramma, MMain.NT.TR("BUTTONPROGRAM")})
    End Sub
    ''' <summary>
    ''' Holds the gguids of rows taken out of the grid by the delete button until Salva removes them
    ''' from the database and the caches. It is emptied only after a whole Salva succeeds.
    ''' </summary>
    Dim RigheEliminate As New List(Of String)
    ''' <summary>
    ''' LA TABELLA E' STATA MODIFICATA?
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MODATT As Boolean Implements IOpzioni.MODATT
        Get
            ' A row counts as changed when its NN flag is True. Rows in the Deleted state are
            ' skipped because reading their fields throws.
            For Each Riga As DataRow In CTabella1.TabellaDati.Rows
                If Riga.RowState <> DataRowState.Deleted Then
                    If Riga("NN") = True Then Return True
                End If
            Next
            ' Rows removed with the delete button are no longer in Rows at all, so that change is
            ' seen only through the grid's own MODATT flag, which the delete handler sets.
            If CTabella1.MODATT = True Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' SALVA LO STATO DELLE RIGHE DELLA TABELLA NEL DB
    ''' </summary>
    ''' <param name="errore">RITORNA CODICI ERRORE</param>
    ''' <returns>
    ''' TRUE ESITO OK
    ''' FALSE ERRORE
    ''' </returns>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IOpzioni.Salva
        ' Resetting first keeps an error code from an earlier call from reaching the caller on
        ' success.
        errore.Reset()
        Try

            ' Pushes the value of a cell that is still being edited into its DataRow; without this
            ' the last typed change would be missed by the loop below.
            CTabella1.VistaGriglia.CloseEditor()
            CTabella1.VistaGriglia.PostEditor()
            '*****
            '*** SALVO LE RIGHE MODIFICATE
            Dim Tabella As DataTable = CTabella1.TabellaDati
            ' Every live row goes through SalvaRiga, which writes only rows that are flagged NN or
            ' have no usable gguid. The first failure ends Salva with False, before the deletions,
            ' so RigheEliminate and MODATT stay as they were and a later Salva tries the same work
            ' again.
            For Each Riga As DataRow In Tabella.Rows

                If Riga.RowState <> DataRowState.Deleted Then
                    If SalvaRiga(Riga, errore) = False Then Return False
                End If
            Next

            ' Deletions run after the row updates. A gguid is dropped from the caches even when it
            ' never reached the database.
            For Each gguid As String In RigheEliminate
                '*** ELIMINA IL VALORE
                If Not gguid = "" And Not Len(gguid) = 6 Then

                    ' A gguid that is empty or six characters long is the same case SalvaRiga
                    ' treats as "not inserted yet", so no database row exists and only the caches
                    ' are cleaned.
                    If MMain.DB.EliminaDefinitivamenteLight(MMain.NT.Sistema, "so_scriptslua", gguid, errore) = False Then Return False
                End If

                ' Only the first script with this gguid is removed. Leaving the loop right after
                ' Remove is required, because changing a List while a For Each walks it throws on
                ' the next step.
                For Each s In MMain.NT.Sistema.ElencoScriptLUA
                    If s.GGUID = gguid Then
                        MMain.NT.Sistema.ElencoScriptLUA.Remove(s)
                        Exit For
                    End If
                Next

                ' The keys are copied into a separate list so the outer loop walks a fixed
                ' snapshot. In each bucket at most one matching script is removed, and the inner
                ' loop is left at once for the same enumeration reason as above.
                Dim listatmp1 As List(Of String) = New List(Of String)(MMain.NT.Sistema.IndiceScriptLUA.Keys)
                For Each key In listatmp1
                    For Each s In MMain.NT.Sistema.IndiceScriptLUA(key)
                        If s.GGUID = gguid Then
                            MMain.NT.Sistema.IndiceScriptLUA(key).Remove(s)
                            Exit For
                        End If
                    Next
                Next

            Next

            ' Reached only after every update and deletion succeeded, so the queue and the
            ' modified flag are cleared together.
            RigheEliminate.Clear()
            CTabella1.MODATT = False
        Catch ex As Exception
            ' Any exception inside the save is returned as E401 with the exception message and
            ' makes Salva return False.
            errore.CodiceErrore = "E401"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes one grid row to so_scriptslua and refreshes its compiled copy in the caches. A row
    ''' without a usable gguid is first inserted as a stub. A row flagged NN is then converted from
    ''' its display columns, updated, removed from ElencoScriptLUA and IndiceScriptLUA, and added
    ''' back when it is enabled for the current user category and client. Rows that are neither new
    ''' nor flagged return True without any SQL.
    ''' </summary>
    Public Function SalvaRiga(Riga As DataRow, errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            '*** SE ID COLLEGA E' VUOTA ALLORA GENERO UN GUID
            If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                ' Setting NN makes the full UPDATE below run for the stub just inserted. For
                ' example, a row with gguid "" gets a new GUID, an INSERT with its ind, the user
                ' name and NTID, and then the UPDATE that fills every other column.
                Riga("NN") = True
                Dim nuovoGuid As String = Guid.NewGuid().ToString()
                ' The INSERT stores only gguid, ind, utc and tidc; the remaining columns are
                ' written by the UPDATE that follows. "307" is the code passed to EseguiSQL for
                ' this statement.
                If MMain.NT.Sistema.EseguiSQL("INSERT INTO so_scriptslua(gguid,ind,utc,tidc) VALUES ('" & nuovoGuid & "'," & Riga("ind") & ",'" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "'," & MMain.NT.NTID() & ")", errore, "307") = False Then Return False
                ' The new gguid is put into the row only after the INSERT succeeded, so a failed
                ' INSERT leaves the row still looking new for the next attempt.
                Riga("gguid") = nuovoGuid
            End If

            If Riga("NN") = True Then


                ' The grid edits the text columns, so the stored numbers are recomputed from them
                ' before writing: tabilitato is turned into the scriptenable mask through
                ' MascheraCategorieUtenti, and ttipo_client into the bitwise scriptclient value.
                Riga("scriptenable") = MMain.DB.MascheraCategorieUtenti(MMain.NT.Sistema, Riga("tabilitato").ToString, Riga("scriptenable"))
                ' The label is turned back into its type number. A label that matches no entry
                ' gives 0, the value of the first entry of ListaTipiScript.
                Riga("scripttype") = ListaTipiScriptTONumero(Riga("tscripttype"))
                Riga("scriptclient") = MMain.DB.GeneraBitWiseCategorieClientSO(Riga("ttipo_client"))

                ' The UPDATE is built by string concatenation. Text columns are put in quotes
                ' after passing through MMain.NT.CONVAP, and numeric columns are written as their
                ' ToString. tid gets a fresh NTID and ut gets the current user name.
                Dim sql As String = "UPDATE so_scriptslua SET tid=" & MMain.NT.NTID() & ","
                sql &= "eli=" & Riga("eli").ToString() & ","
                sql &= "arc=" & Riga("arc").ToString() & ","
                sql &= "ind=" & Riga("ind").ToString() & ","
                sql &= "ut='" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                sql &= "uta='" & MMain.NT.CONVAP(Riga("uta").ToString()) & "',"
                sql &= "gguidp='" & MMain.NT.CONVAP(Riga("gguidp").ToString()) & "',"
                sql &= "tap='" & MMain.NT.CONVAP(Riga("tap").ToString()) & "',"
                sql &= "dsp='" & MMain.NT.CONVAP(Riga("dsp").ToString()) & "',"
                sql &= "dsc='" & MMain.NT.CONVAP(Riga("dsc").ToString()) & "',"
                sql &= "dsq1=" & Riga("dsq1").ToString() & ","
                sql &= "dsq2=" & Riga("dsq2").ToString() & ","
                sql &= "exp='" & MMain.NT.CONVAP(Riga("exp").ToString()) & "',"
                ' tablename, scriptname, scripttype, scriptclient and scriptenable are the values
                ' later copied onto the compiled script and used to build its index key.
                sql &= "tablename='" & MMain.NT.CONVAP(Riga("tablename")) & "',"
                sql &= "scriptname='" & MMain.NT.CONVAP(Riga("scriptname")) & "',"
                sql &= "scripttype=" & Riga("scripttype") & ","
                sql &= "scriptclient=" & Riga("scriptclient") & ","
                sql &= "scriptenable=" & Riga("scriptenable") & ","
                ' The row is found by its gguid, which was set by the INSERT above for a new row
                ' or loaded from the database for an existing one.
                sql &= "scriptbody='" & MMain.NT.CONVAP(Riga("scriptbody")) & "' WHERE GGUID='" & MMain.NT.CONVAP(Riga("gguid").ToString()) & "'"
                ' "308" is the code passed to EseguiSQL for the UPDATE. On failure NN stays True,
                ' so MODATT still reports the row as changed.
                If MMain.NT.Sistema.EseguiSQL(sql, errore, "308") = False Then Return False
                ' Cleared only once the database holds the new values.
                Riga("NN") = False

                ' The old compiled copy is removed before a new one is built, so a script whose
                ' body, table or type changed is not left in the caches twice or under its old
                ' key.
                For Each s In MMain.NT.Sistema.ElencoScriptLUA
                    If s.GGUID = Riga("gguid") Then
                        MMain.NT.Sistema.ElencoScriptLUA.Remove(s)
                        Exit For
                    End If
                Next

                ' Same bucket cleanup as in Salva: the keys are copied, and each bucket is left
                ' after its first removal because its enumerator becomes invalid.
                Dim listatmp1 As List(Of String) = New List(Of String)(MMain.NT.Sistema.IndiceScriptLUA.Keys)
                For Each key In listatmp1
                    For Each s In MMain.NT.Sistema.IndiceScriptLUA(key)
                        If s.GGUID = Riga("gguid") Then
                            MMain.NT.Sistema.IndiceScriptLUA(key).Remove(s)
                            Exit For
                        End If
                    Next
                Next

                '*** AGG. PARSER
                If Riga("scriptenable") And MMain.NT.Sistema.CategoriaUtente Then
                    ' Both tests use VB's bitwise And on the numeric values. The script is rebuilt
                    ' only when scriptenable shares a bit with the current user category and bit 0
                    ' of scriptclient is set. For example, scriptclient 15 gives 15 And 1 = 1 and
                    ' passes, while 14 gives 0, so the script stays out of the caches after the
                    ' save.
                    If Riga("scriptclient") And 1 Then

                        ' Compiles the script from its gguid, body and type. When the result is
                        ' Nothing nothing is cached, and SalvaRiga still goes on to return True.
                        Dim s As CLUA.CScriptLUA = MMain.LUA.GeneraScript(
                            Riga("gguid"),
                            Riga("scriptbody"),
                            Riga("scripttype"),
                            errore
                            )

                        If Not IsNothing(s) Then
                            ' The row's metadata is copied onto the script object so it can be
                            ' matched by gguid, table and name in the caches.
                            s.GGUID = Riga("gguid")
                            s.Abilitati = Riga("scriptenable")
                            s.NomeTabella = Riga("tablename")
                            s.NomeScript = Riga("scriptname")
                            s.TipoScript = Riga("scripttype")

                            ' Every compiled script goes into ElencoScriptLUA, whatever its type.
                            MMain.NT.Sistema.ElencoScriptLUA.Add(s)

                            ' Action, print-action and button scripts are left out of
                            ' IndiceScriptLUA; every other type is filed under the key tablename &
                            ' "-" & scripttype. For tablename ordini and scripttype 3, for
                            ' example, the key is "ordini-3".
                            Dim agg As Boolean = True
                            If Riga("scripttype") = CEditorScript.TipoScript.AzioneScheda Then agg = False
                            If Riga("scripttype") = CEditorScript.TipoScript.AzioneRigaTabella Then agg = False
                            If Riga("scripttype") = CEditorScript.TipoScript.AzioneProgramma Then agg = False
                            If Riga("scripttype") = CEditorScript.TipoScript.AzioneStampaScheda Then agg = False
                            If Riga("scripttype") = CEditorScript.TipoScript.PulsanteProgramma Then agg = False
                            If Riga("scripttype") = CEditorScript.TipoScript.PulsanteScheda Then agg = False
                            If agg = True Then
                                ' The first script for a key creates that key's list, and later
                                ' scripts for the same key are appended to it.
                                If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(Riga("tablename") & "-" & Riga("scripttype")) Then
                                    MMain.NT.Sistema.IndiceScriptLUA(Riga("tablename") & "-" & Riga("scripttype")).Add(s)
                                Else
                                    Dim newlistascript As List(Of CLUA.CScriptLUA) = New List(Of CLUA.CScriptLUA)
                                    newlistascript.Add(s)
                                    MMain.NT.Sistema.IndiceScriptLUA.Add(Riga("tablename") & "-" & Riga("scripttype"), newlistascript)
                                End If
                            End If
                        End If

                    End If
                End If


                ' The main form may not exist, so its script buttons are refreshed only when
                ' MMain.FM is set.
                If Not IsNothing(MMain.FM) Then MMain.FM.VisualizzaPulsanteScript()

            End If
        Catch ex As Exception
            ' Exceptions inside the row save come back as E404 with the exception message.
            errore.CodiceErrore = "E404"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds the label by a linear search and returns its type number from element 0. When two
    ''' types share the same translated text, the first one in the list is used. When no label
    ''' matches, 0 is returned.
    ''' </summary>
    Public Function ListaTipiScriptTONumero(Valore As String) As Integer
        For Each v In ListaTipiScript
            If v(1) = Valore Then Return v(0)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Makes CaricaScript do its work only once for each instance of the control.
    ''' </summary>
    Public PrimoCaricamento As Boolean = True

    Public Function CaricaScript(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()

        ' The flag is cleared before the load starts, so later calls return True without reloading
        ' even if the first load failed.
        If PrimoCaricamento = True Then PrimoCaricamento = False Else Return True

        Try

            '***** PREPARO LA GRIGLIA
            If CTabella1.VistaGriglia.Columns.Count = 0 Or IsNothing(CTabella1.TabellaDati) Then

                ' Multiple selection lets the export take several scripts, and the up and down
                ' buttons let the user reorder them.
                CTabella1.VistaGriglia.Columns.Clear()
                CTabella1.SelezioneMultipla = True
                CTabella1.Bottoni(CTabella.TipoBottone.Aggiungi) = True
                CTabella1.Bottoni(CTabella.TipoBottone.Elimina) = True
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = True
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = True
                CTabella1.VisualizzaBottoniSettaggi = True
                CTabella1.VisualizzaBottoneTabella = False
                CTabella1.VisualizzaBottoneGuida = True

                ' Adds the export button with the verb ESPORTASCRIPT, which
                ' CTabella1_EventoBottonePremuto handles.
                CTabella1.AggiungiBottone(MMain.NT.TR(""), "ESPORTASCRIPT", My.Resources.Resources.esporta16)

                Dim col As DevExpress.XtraGrid.Columns.GridColumn
                ' Only tablename, scriptname and the display columns are added to the grid; the
                ' numeric columns scripttype, scriptenable and scriptclient stay in the DataTable
                ' without a grid column.
                col = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, CTabella1.VistaGriglia, CTabella1,
                                                      New CDati.CCampo(CDati.TipoCampo.Testo, "tablename", MMain.NT.TR("TABLENAME"), 50, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreSfondoColonna), False, errore, False)
                ' A Nothing column ends the load with False, leaving the error filled by
                ' AggiungiColonnaGriglia.
                If IsNothing(col) Then Return False

                col = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, CTabella1.VistaGriglia, CTabella1,
                                                       New CDati.CCampo(CDati.TipoCampo.Testo, "scriptname", MMain.NT.TR("SCRIPTNAME"), 100, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreSfondoColonna), False, errore, False)
                If IsNothing(col) Then Return False

                ' tscripttype holds the label text that SalvaRiga turns back into scripttype
                ' through ListaTipiScriptTONumero.
                col = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, CTabella1.VistaGriglia, CTabella1,
                                                       New CDati.CCampo(CDati.TipoCampo.Testo, "tscripttype", MMain.NT.TR("SCRIPTTYPE"), 100, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreSfondoColonna), False, errore, False)
                If IsNothing(col) Then Return False

                ' The user-category column edits tabilitato, which SalvaRiga converts back into
                ' the scriptenable mask.
                col = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, CTabella1.VistaGriglia, CTabella1,
                                                       New CDati.CCampo(CDati.TipoCampo.CategorieUtenti, "tabilitato", MMain.NT.TR("ENABLE"), 100, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreSfondoColonna), True, errore, False)
                col.OptionsColumn.FixedWidth = True
                If IsNothing(col) Then Return False

                ' The client column edits ttipo_client, which SalvaRiga turns into the bitwise
                ' scriptclient value.
                col = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, CTabella1.VistaGriglia, CTabella1,
                                                       New CDati.CCampo(CDati.TipoCampo.CategorieClientOS, "ttipo_client", MMain.NT.TR("CLIENTTYPE"), 150, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreSfondoColonna), True, errore, False)
                col.OptionsColumn.FixedWidth = True
                If IsNothing(col) Then Return False

                ' tedita carries only a fixed link text per row, and clicking it opens the script
                ' editor.
                col = MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, CTabella1.VistaGriglia, CTabella1,
                       New CDati.CCampo(CDati.TipoCampo.Testo, "tedita", MMain.NT.TR("SCRIPTBODY"), 100, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreSfondoColonna), True, errore, False)
                col.OptionsColumn.FixedWidth = True
                If IsNothing(col) Then Return False
                ' The hyperlink editor's click goes to PremutoEditazione, which works on the
                ' focused row, that is, the row whose link was clicked.
                Dim p As RepositoryItemHyperLinkEdit = New RepositoryItemHyperLinkEdit()

                AddHandler p.Click, AddressOf PremutoEditazione
                ' The repository item is registered with the grid control before it is assigned to
                ' the column as its editor.
                CTabella1.VistaGriglia.GridControl.RepositoryItems.Add(p)

                col.ColumnEdit = p

            End If

            ' Only rows with eli=0 are loaded, ordered by ind.
            Dim tabella As DataTable = MMain.NT.Sistema.Tabella("SELECT * FROM so_scriptslua WHERE eli=0 ORDER BY ind")
            Dim newColumn As DataColumn

            '*** TIPO, ABILITATO, TIPO EDITA  
            newColumn = New DataColumn
            ' The added string columns exist only in the DataTable and are never named in
            ' SalvaRiga's UPDATE.
            newColumn.ColumnName = "trepotscript"
            newColumn.DataType = System.Type.GetType("System.String")
            tabella.Columns.Add(newColumn)

            newColumn = New DataColumn
            newColumn.ColumnName = "tscripttype"
            newColumn.DataType = System.Type.GetType("System.String")
            tabella.Columns.Add(newColumn)

            newColumn = New DataColumn
            newColumn.ColumnName = "tedita"
            newColumn.DataType = System.Type.GetType("System.String")
            tabella.Columns.Add(newColumn)

            newColumn = New DataColumn
            newColumn.ColumnName = "ttipo_client"
            newColumn.DataType = System.Type.GetType("System.String")
            tabella.Columns.Add(newColumn)

            newColumn = New DataColumn
            newColumn.ColumnName = "tabilitato"
            newColumn.DataType = System.Type.GetType("System.String")
            tabella.Columns.Add(newColumn)

            ' Fills the display columns from the stored ones. tscripttype is taken by position
            ' from ListaTipiScript, so a scripttype outside 0 to Count-1 throws and the whole load
            ' fails as E402. tabilitato and ttipo_client are rendered from the two bit masks.
            For Each riga As DataRow In tabella.Rows
                If riga.RowState <> DataRowState.Deleted Then
                    riga("tscripttype") = ListaTipiScript(riga("scripttype"))(1)
                    riga("tedita") = MMain.NT.TR("EDIT1")
                    riga("tabilitato") = MMain.DB.GeneraStringaCategorieUtenti(MMain.NT.Sistema, riga("scriptenable"))
                    riga("ttipo_client") = MMain.DB.GeneraStringaCategorieClientSO(riga("scriptclient"))
                End If
            Next

            '*** ASSEGNO LA TABELLE
            CTabella1.TabellaDati = tabella
        Catch ex As Exception
            ' Any failure while reading or preparing the table is reported as E402.
            errore.CodiceErrore = "E402"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens the script editor form for the focused row. The body is decrypted and read as a JSON
    ''' dictionary of strings. A user who is not SuperU is refused when its D-ONE entry equals 1. A
    ''' missing key or an unreadable body throws and ends up in the message box.
    ''' </summary>
    Private Sub PremutoEditazione(sender As Object, e As EventArgs)
        Try
            Dim riga As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)


            ' New rows store their body as encrypted JSON with the keys D-ONE and BODY, as
            ' AggiungiNuovaRigaTabella builds it.
            Dim dic As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(MMain.NT.DECRIPTA(riga("scriptbody")))

            If MMain.NT.SuperU = False Then

                ' The string value is compared with the number 1 through VB's implicit conversion.
                ' New scripts carry 0, so every user can open them.
                If dic("D-ONE") = 1 Then
                    MMain.FM.VisualizzaErrore(MMain.NT.TR("NOPERVIS"))
                    Exit Sub
                End If

            End If

            '*** CHIUDE EDITOR SE APERTO
            CTabella1.VistaGriglia.PostEditor()
            ' Any pending cell edit is committed before the row is handed to the editor form.
            CTabella1.VistaGriglia.CloseEditor()

            ' The form gets this control and the DataRow itself, so what it changes lands in the
            ' grid's table. SimpleButton3 is disabled and hidden. Show is modeless, so this
            ' handler returns while the form stays open, and aggiorna runs after the form is
            ' shown.
            Dim sched As New FEditorScriptLUA
            sched.CEditor = Me
            sched.SimpleButton3.Enabled = False
            sched.SimpleButton3.Appearance.BackColor = Color.Gray
            sched.SimpleButton3.Visible = False
            sched.Riga = riga
            sched.Show()
            sched.aggiorna()

        Catch ex As Exception
            ' Any exception while decrypting, parsing or opening the form is shown as an error
            ' instead of being passed on.
            MMain.FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the grid's buttons by verb: ESPORTASCRIPT writes the selected scripts to a package
    ''' file, AGGIUNGI opens the popup of script types, and ELIMINA removes the focused row.
    ''' </summary>
    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, ByVal Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "ESPORTASCRIPT"

                ' Pending edits are committed first so the export reads current values. The
                ' focused row is required even when several rows are selected, because it supplies
                ' the file name.
                CTabella1.VistaGriglia.CloseEditForm()
                CTabella1.VistaGriglia.PostEditor()

                Dim Riga As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
                If IsNothing(Riga) Then
                    MMain.FM.VisualizzaErrore(MMain.NT.TR(""))
                    Exit Sub
                End If

                Dim fil As New SaveFileDialog()
                ' The dialog filter is the translated FILETYPE2 text with "*n*" replaced by the
                ' package extension.
                fil.Filter = Replace(MMain.NT.TR("FILETYPE2"), "*n*", MMain.EstensionePacchetto)
                fil.Title = MMain.NT.TR("NAMEFILEEXPORT")
                fil.CheckPathExists = True

                ' With exactly one selected row the file is named after its script. Otherwise the
                ' name is built from "scriptlua_" and the system name. Both go through
                ' RimpiazzaCaratteriVietati.
                If CTabella1.RigheSelezionate().Count = 1 Then
                    fil.FileName = MMain.NT.RimpiazzaCaratteriVietati(Riga("scriptname"))
                Else
                    fil.FileName = MMain.NT.RimpiazzaCaratteriVietati("scriptlua_" & MMain.NT.Sistema.NomeSistema)
                End If

                If fil.ShowDialog() = DialogResult.OK And fil.FileName <> "" Then

                    Dim path As String = fil.FileName

                    ' The package is a dictionary: "sync_box" holds one record per exported row
                    ' and "data" holds the seed information.
                    Dim datitabella As New Dictionary(Of String, Object)
                    datitabella.Add("sync_box", New List(Of Object))
                    ' ltc maps the declared column names of so_scriptslua to their field types and
                    ' decides how each value is written.
                    Dim ltc As Dictionary(Of String, CDati.TipoCampo) = MMain.NT.Sistema.ElencoTipoCampi("so_scriptslua")

                    '*** COMPILO IL PACCHETTO CON I DATI SELEZIONATI
                    For Each RigaSel As DataRow In CTabella1.RigheSelezionate
                        ' Each selected live row becomes an insert record for so_scriptslua with
                        ' its gguid, tid, arc, ut and uta copied into the header.
                        If RigaSel.RowState <> DataRowState.Deleted Then

                            Dim datiriga As New Dictionary(Of String, Object)()

                            datiriga.Add("gguid", RigaSel("gguid"))
                            datiriga.Add("tid", RigaSel("tid"))
                            datiriga.Add("arc", RigaSel("arc"))
                            datiriga.Add("ut", RigaSel("ut"))
                            datiriga.Add("uta", RigaSel("uta"))

                            datiriga.Add("client", 0)
                            datiriga.Add("tablename", "so_scriptslua")
                            datiriga.Add("command", "insert")

                            Dim cvaluesrow As New Dictionary(Of String, Object)()

                            ' Every column of the grid table is exported. Declared global counters
                            ' go through ControllaNull, dates through TidToNum with 0 for DBNull,
                            ' and other declared types through ControllaNullSYNC. Undeclared
                            ' columns are copied as they are, except byte-array columns, which are
                            ' left out.
                            For Each Colonna As DataColumn In CTabella1.TabellaDati.Columns
                                If ltc.ContainsKey(Colonna.ColumnName) Then
                                    '*** SE E' STATO DICHIARATO PRENDO IL TIPO
                                    Select Case ltc(Colonna.ColumnName)
                                        Case CDati.TipoCampo.ContatoreGlobale
                                            '*** TUTTO CIO' CHE E' NON AUTOINCREMENT VA'
                                            cvaluesrow.Add(Colonna.ColumnName, MMain.DB.ControllaNull(Colonna, RigaSel(Colonna.ColumnName)))
                                        Case CDati.TipoCampo.Data
                                            If Not IsDBNull(RigaSel(Colonna.ColumnName)) Then
                                                cvaluesrow.Add(Colonna.ColumnName, MMain.NT.TidToNum(RigaSel(Colonna.ColumnName)))
                                            Else
                                                cvaluesrow.Add(Colonna.ColumnName, 0)
                                            End If
                                        Case Else
                                            cvaluesrow.Add(Colonna.ColumnName, MMain.DB.ControllaNullSYNC(Colonna, RigaSel(Colonna.ColumnName)))
                                    End Select
                                Else
                                    '*** LA COLONNA E' SCONOSCIUTA, DEDUCO TIPO
                                    If Not Colonna.DataType.ToString() = "System.Byte[]" Then
                                        cvaluesrow.Add(Colonna.ColumnName, RigaSel(Colonna.ColumnName))
                                    End If
                                End If
                            Next

                            ' The column values are serialized on their own, so each record
                            ' carries cvalues as a JSON string inside the outer package.
                            datiriga.Add("cvalues", JsonConvert.SerializeObject(cvaluesrow))

                            ' sync_box is stored as Object, so this Add is resolved late-bound on
                            ' the List created above.
                            datitabella("sync_box").add(datiriga)
                        End If
                    Next

                    '*** INFO PER VERIFICARE IL CORRETTO SEME DEL PACCHETTO
                    Dim datiinfo As New Dictionary(Of String, Object)
                    ' SSEED comes from MMain.SuperSEME, SEED from the current system's seed, and
                    ' TEMPLATE is written as 0.
                    datiinfo.Add("SSEED", MMain.SuperSEME)
                    datiinfo.Add("TEMPLATE", 0)
                    datiinfo.Add("SEED", MMain.NT.Sistema.Seme)
                    datitabella.Add("data", datiinfo)

                    ' When the package cannot be written, the error from MMain.Errore is shown and
                    ' the success message is skipped.
                    If Not MMain.NT.SalvaPacchetto(path, datitabella, MMain.Errore) Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                        Exit Sub
                    End If

                    '*** VISUALIZZA MESSAGGIO DI CAMPI IMPORTATI
                    MMain.FM.VisualizzaConferma(MMain.NT.TR("EXPORTSUCCESS"))
                End If

            ' Builds the add popup from scratch after ResettaPopMenu. Each item's tag is {verb,
            ' type}: PremoBottonePOP picks its flow from Tag(0) and uses Tag(1) as the new row's
            ' type. The items are grouped into card, table and program submenus.
            Case "AGGIUNGI"
                MMain.FM.ResettaPopMenu()

                Dim listavoci As New List(Of DevExpress.XtraBars.BarItem)

                Dim voce As DevExpress.XtraBars.BarItem
                ' SCRIPTSCHEDA items ask only for a card table; the ACTION, BUTTONFORM and PRINTER
                ' items below use their own verbs because they also ask for a name.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONNEW"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.NuovaScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONOPENING"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.ApriScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONCLOSING"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.ChiudiScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPRESAVE"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PreSalvataggioScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONRECEIVCOUNTERCARD"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.AcquisizioneContatoreScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTSAVE"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PostSalvataggioScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPREGARB"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PreCestinoScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTGARB"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PostCestinoScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONRESTOREGARB"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.RipristinoScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPREDEL"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PreEliminazioneScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTDEL"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PostEliminazioneScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPREARCCARD"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PreArchiviazioneScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTARCCARD"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PostArchiviazioneScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPREPRINT"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PreStampaScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTPRINT"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.PostStampaScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                ' The card action uses SCRIPTSCHEDA2, which asks for a table and an action name.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ACTION"), {"SCRIPTSCHEDA2", CEditorScript.TipoScript.AzioneScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                ' The card button uses SCRIPTSCHEDA3, which asks only for a button name.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("BUTTONFORM"), {"SCRIPTSCHEDA3", CEditorScript.TipoScript.PulsanteScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                ' The print action uses AZIONESTAMPASCHEDA, which asks for a table and a name like
                ' the card action.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("PRINTER"), {"AZIONESTAMPASCHEDA", CEditorScript.TipoScript.AzioneStampaScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONVALUETOMOD"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.ValoreInModificaScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONVALUECHANGE"), {"SCRIPTSCHEDA", CEditorScript.TipoScript.ValoreCambiatoScheda}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci.Add(voce)

                ' The card items are grouped into one submenu.
                MMain.FM.AggiungiMenuPopMenu(MMain.NT.TR("CARD"), My.Resources.Resources.cms32, listavoci, True)


                Dim listavoci2 As New List(Of DevExpress.XtraBars.BarItem)

                ' Table-row scripts use SCRIPTTABELLA and are created for a table chosen from the
                ' table list.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONNEWROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.AggiuntaRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPRESAVEROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PreSalvataggioRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONRECEIVCOUNTERTROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.AcquisizioneContatoreRiga}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTSAVEROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PostSalvataggioRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPREGARBROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PreCestinoRitaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTGARBROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PostCestinoRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONRESTOREROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.RipristinoRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPREDELROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PreEliminazioneRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTDELROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PostEliminazioneRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPREARCROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PreArchiviazioneRiga}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONPOSTARCROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PostArchiviazioneRiga}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("PREPRINTROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PreStampaRiga}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("POSTPRINTROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.PostStampaRiga}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                ' The row action uses SCRIPTTABELLA2, which asks for a table and an action name.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ACTION"), {"SCRIPTTABELLA2", CEditorScript.TipoScript.AzioneRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONVALUECHANGEROW"), {"SCRIPTTABELLA", CEditorScript.TipoScript.ValoreCambiatoRigaTabella}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci2.Add(voce)

                MMain.FM.AggiungiMenuPopMenu(MMain.NT.TR("TABLE"), My.Resources.Resources.table32, listavoci2, True)

                Dim listavoci3 As New List(Of DevExpress.XtraBars.BarItem)

                ' Program scripts use SCRIPTPROGRAMMA and are stored under "**" plus the program
                ' name instead of a chosen table.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONOPENDB"), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.AperturaDataBase}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONOPENPROG"), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.AperturaProgramma}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONCLOSEPROG"), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.ChiusuraProgramma}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                ' The program action uses SCRIPTPROGRAMMA2, which asks for an action name.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONACTIONPROF"), {"SCRIPTPROGRAMMA2", CEditorScript.TipoScript.AzioneProgramma}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                ' The program button uses SCRIPTPROGRAMMA3 and is stored under "&&" plus the
                ' program name.
                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("BUTTONPROGRAM"), {"SCRIPTPROGRAMMA3", CEditorScript.TipoScript.PulsanteProgramma}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONRECEIVNEWDATASYNC"), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.RicezioneNuoviDatiSync}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONRECEIVUPDATASYNC"), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.RicezioneAggiornamentiDatiSync}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONDELETEDATASYNC"), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.RicezioneEliminazioneDatiSync}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR(""), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.InizioSincronizzazione}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                voce = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("ONSCENDSYNC"), {"SCRIPTPROGRAMMA", CEditorScript.TipoScript.FineSincronizzazione}, My.Resources.Resources.script32, False)
                AddHandler voce.ItemClick, AddressOf PremoBottonePOP
                listavoci3.Add(voce)

                ' The program submenu is the last group; the items are then added to the popup and
                ' shown.
                MMain.FM.AggiungiMenuPopMenu(MMain.NT.TR("PROGRAM"), My.Resources.razzo32, listavoci3, True)

                ' AGGIUNGI VOCI DI MENU AD UN POPMENU
                MMain.FM.PM.AddItems(MMain.FM.BottoniMenuPop.ToArray)

                ' CALCOLA LA POSIZIONE DEL MOUSE SULLO SCHERMO
                Dim pos As Point
                ' Control.MousePosition is in screen coordinates, which is what ShowPopup takes,
                ' so the popup opens under the cursor.
                pos = MousePosition

                ' MOSTRA IL POPMENU
                MMain.FM.PM.ShowPopup(pos)
            ' Deletes only the focused row, not the whole selection. The row is taken out with
            ' Rows.Remove instead of Delete, so it disappears from Rows and MODATT can no longer
            ' see it; that is why the grid flag is set here. The database row is deleted only when
            ' Salva runs.
            Case "ELIMINA"
                Dim tabella As DataTable = CTabella1.TabellaDati
                Dim Riga As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
                If Not IsNothing(Riga) Then

                    ' The removal is wrapped in BeginDataUpdate and EndDataUpdate so the grid
                    ' redraws once. The gguid is queued before the row is removed, while its value
                    ' can still be read.
                    CTabella1.VistaGriglia.BeginDataUpdate()
                    RigheEliminate.Add(Riga("gguid"))
                    tabella.Rows.Remove(Riga)
                    CTabella1.VistaGriglia.EndDataUpdate()
                    CTabella1.MODATT = True

                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs the flow chosen from the popup item's Tag(0). Each flow collects a table name and, when
    ''' needed, a script name, rejects names already in use, and then calls AggiungiNuovaRigaTabella
    ''' with the type from Tag(1). An empty answer from the table chooser or the input box cancels
    ''' without adding anything. Exceptions are shown as a message.
    ''' </summary>
    Public Sub PremoBottonePOP(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Try
            Select Case e.Item.Tag(0)
                Case "SCRIPTPROGRAMMA"

                    If IsEsisteScriptTabella("**" & MMain.NomeProgramma, e.Item.Tag(1)) Then
                        MMain.FM.VisualizzaErrore(MMain.NT.TR("SCRIPTALREADYEXISTPROG"))
                        Exit Sub
                    End If

                    ' Program scripts share the table name "**" plus the program name.
                    AggiungiNuovaRigaTabella("**" & MMain.NomeProgramma, e.Item.Tag(1))
                Case "SCRIPTPROGRAMMA2"
                    ' The action name becomes the script name, and it must not already exist under
                    ' the same table name.
                    Dim action As String = MMain.NT.CINPUT(MMain.NT.TR("NAMEACTION"), MMain.NT.TR("ACTION"))
                    If action = "" Then Exit Sub

                    If IsEsisteScriptTabellaAzione("**" & MMain.NomeProgramma, action) Then
                        MMain.FM.VisualizzaErrore(MMain.NT.TR("SCRIPTACTALREADYEXISTPROG"))
                        Exit Sub
                    End If

                    AggiungiNuovaRigaTabella("**" & MMain.NomeProgramma, e.Item.Tag(1), action)
                Case "SCRIPTPROGRAMMA3"
                    Dim action As String = MMain.NT.CINPUT(MMain.NT.TR("BUTTONPROGRAM"), MMain.NT.TR("BUTTON"))
                    If action = "" Then Exit Sub

                    ' Program buttons are stored under "&&" plus the program name, with the typed
                    ' text as the script name.
                    AggiungiNuovaRigaTabella("&&" & MMain.NomeProgramma, e.Item.Tag(1), action)

                Case "SCRIPTSCHEDA"
                    ' Card scripts get the table picked in SceltaTabella as their table name.
                    Dim tab As String = SceltaTabella(MMain.NT.TR("SELECTCARD"))
                    If tab = "" Then Exit Sub
                    If IsEsisteScriptTabella(tab, e.Item.Tag(1)) Then
                        MMain.FM.VisualizzaErrore(MMain.NT.TR("SCRIPTALREADYEXISTCARD"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(tab, e.Item.Tag(1))
                Case "SCRIPTSCHEDA2"
                    Dim tab As String = SceltaTabella(MMain.NT.TR("SELECTCARD"))
                    If tab = "" Then Exit Sub
                    Dim action As String = MMain.NT.CINPUT(MMain.NT.TR("NAMEACTION"), MMain.NT.TR("ACTION"))
                    If action = "" Then Exit Sub
                    If IsEsisteScriptTabellaAzione(tab, action) Then
                        MMain.FM.VisualizzaErrore(MMain.NT.TR("SCRIPTACTALREADYEXISTCARD"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(tab, e.Item.Tag(1), action)
                Case "SCRIPTSCHEDA3"
                    Dim action As String = MMain.NT.CINPUT(MMain.NT.TR("BUTTONFORM"), MMain.NT.TR("BUTTON"))
                    If action = "" Then Exit Sub
                    ' Card buttons are not tied to a chosen table; they are stored under "&&B-"
                    ' plus the program name.
                    AggiungiNuovaRigaTabella("&&B-" & MMain.NomeProgramma, e.Item.Tag(1), action)
                Case "AZIONESTAMPASCHEDA"
                    Dim tab As String = SceltaTabella(MMain.NT.TR("SELECTCARD"))
                    If tab = "" Then Exit Sub
                    ' The print action asks for its name with the PRINTER label and is checked
                    ' against existing names on the same table.
                    Dim action As String = MMain.NT.CINPUT(MMain.NT.TR("NAMEACTION"), MMain.NT.TR("PRINTER"))
                    If action = "" Then Exit Sub
                    If IsEsisteScriptTabellaAzione(tab, action) Then
                        MMain.FM.VisualizzaErrore(MMain.NT.TR("SCRIPTACTALREADYEXISTCARD"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(tab, e.Item.Tag(1), action)
                Case "SCRIPTTABELLA"
                    ' Table scripts use the same chooser with the SELECTTABLE title.
                    Dim tab As String = SceltaTabella(MMain.NT.TR("SELECTTABLE"))
                    If tab = "" Then Exit Sub
                    If IsEsisteScriptTabella(tab, e.Item.Tag(1)) Then
                        MMain.FM.VisualizzaErrore(MMain.NT.TR("SCRIPTALREADYEXISTTAB"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(tab, e.Item.Tag(1))
                Case "SCRIPTTABELLA2"
                    Dim tab As String = SceltaTabella(MMain.NT.TR("SELECTTABLE"))
                    If tab = "" Then Exit Sub
                    Dim action As String = MMain.NT.CINPUT(MMain.NT.TR("NAMEACTION"), MMain.NT.TR("ACTION"))
                    If action = "" Then Exit Sub
                    ' Action names must not repeat on the same table.
                    If IsEsisteScriptTabellaAzione(tab, action) Then
                        MMain.FM.VisualizzaErrore(MMain.NT.TR("SCRIPTACTALREADYEXISTTAB"))
                        Exit Sub
                    End If
                    AggiungiNuovaRigaTabella(tab, e.Item.Tag(1), action)
            End Select
        Catch ex As Exception
            MMain.FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a modal chooser listing the known tables and returns the chosen name, or "" when the
    ''' window is closed with X. Users who are not SuperU do not see names whose first three
    ''' characters are so_ or lo_ in any letter case.
    ''' </summary>
    Public Function SceltaTabella(Titolo As String) As String
        Dim sceta As New FSceltaSuTabella()
        sceta.Text = Titolo
        sceta.Width = 300
        sceta.CTabella1.VisualizzaBottoni = False
        sceta.SelezioneSingola = True

        Dim tabclass As New DataTable()
        Dim newColumn As New DataColumn
        newColumn.ColumnName = "tablename"
        newColumn.DataType = System.Type.GetType("System.String")
        tabclass.Columns.Add(newColumn)
        ' CreaColonneBase adds the base columns; the NN and CC values set below depend on them.
        MMain.DB.CreaColonneBase(tabclass)

        ' A single read-only tablename column is shown in the chooser grid.
        MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, sceta.CTabella1.VistaGriglia, sceta.CTabella1,
                                        New CDati.CCampo(CDati.TipoCampo.Testo, "tablename", MMain.NT.TR("TABLE"), 150, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreDisattivatoCampo), False, MMain.Errore, False)

        MMain.NT.Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0 ORDER BY tablename")

        ' The names come from the keys of ElencoTabelle, and their numeric values are not used.
        Dim lista As Dictionary(Of String, Double) = MMain.NT.Sistema.ElencoTabelle()
        Dim listat As New List(Of String)(lista.Keys)
        For Each t In listat
            If Not MMain.NT.SuperU Then
                ' The prefix test lowercases the first three characters. For example, "SO_users"
                ' gives "so_" and is hidden, while "ordini" is listed.
                If Not LCase(Mid(t, 1, 3)) = "so_" And Not LCase(Mid(t, 1, 3)) = "lo_" Then
                    Dim riga As DataRow = tabclass.NewRow()
                    riga("tablename") = t
                    riga("NN") = False
                    riga("CC") = 0
                    tabclass.Rows.Add(riga)
                End If
            Else
                Dim riga As DataRow = tabclass.NewRow()
                riga("tablename") = t
                riga("NN") = False
                riga("CC") = 0
                tabclass.Rows.Add(riga)
            End If
        Next
        sceta.CTabella1.TabellaDati = tabclass

        ' ShowDialog blocks until the chooser closes, so the selection can be read right after it.
        sceta.ShowDialog()

        If sceta.ChiusoConX = True Then Return ""
        ' The name is read from the row selected in the chooser.
        Return sceta.RigaSelezionata("tablename")
    End Function

    ''' <summary>
    ''' Returns True when a live row of the grid table already has the same table name and script
    ''' name. Rows that are not saved yet count too, because the check reads the grid table and not
    ''' the database.
    ''' </summary>
    Public Function IsEsisteScriptTabellaAzione(NomeTabella As String, NomeAzione As String) As Boolean
        Dim Tabella As DataTable = CTabella1.TabellaDati
        For Each Riga As DataRow In Tabella.Rows

            If Riga.RowState <> DataRowState.Deleted Then
                If Riga("tablename") = NomeTabella And Riga("scriptname") = NomeAzione Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function IsEsisteScriptTabella(NomeTabella As String, TipoScript As CEditorScript.TipoScript) As Boolean


        Return False
    End Function

    ''' <summary>
    ''' Fills the row returned by AggiungiRigaVuota with the defaults for a new script and flags it
    ''' NN so the next Salva inserts and updates it. When no name is given, the type's label becomes
    ''' the script name. When AggiungiRigaVuota returns Nothing, the error is shown and nothing else
    ''' changes.
    ''' </summary>
    Public Sub AggiungiNuovaRigaTabella(NomeTabella As String, Tipo As CEditorScript.TipoScript, Optional NomeScript As String = "")
        Dim tabella As DataTable = CTabella1.TabellaDati
        Dim RigaMacro As DataRow = MMain.DB.AggiungiRigaVuota(MMain.NT.Sistema, tabella, MMain.Errore)
        If IsNothing(RigaMacro) Then
            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
            Exit Sub
        End If

        ' The field assignments are wrapped in BeginDataUpdate and EndDataUpdate so the grid
        ' refreshes once at the end.
        CTabella1.VistaGriglia.BeginDataUpdate()

        RigaMacro("tablename") = NomeTabella

        If NomeScript = "" Then
            ' The label is taken by position in ListaTipiScript, as in CaricaScript.
            RigaMacro("scriptname") = ListaTipiScript(Tipo)(1)
        Else
            RigaMacro("scriptname") = NomeScript
        End If

        RigaMacro("scripttype") = Tipo
        RigaMacro("tscripttype") = ListaTipiScript(Tipo)(1)
        ' NN marks the row as pending, so MODATT reports a change and SalvaRiga writes the full
        ' row.
        RigaMacro("NN") = True
        RigaMacro("tedita") = MMain.NT.TR("EDIT1")

        Dim dic As New Dictionary(Of String, String)
        ' The dictionary holds strings, so 0 is stored as "0". PremutoEditazione blocks non-SuperU
        ' users only when this entry equals 1, so a new script is open to everyone, and its body
        ' starts empty.
        dic.Add("D-ONE", 0)
        dic.Add("BODY", "")
        ' The body is stored encrypted from the start, the same form PremutoEditazione decrypts.
        RigaMacro("scriptbody") = MMain.NT.CRIPTA(JsonConvert.SerializeObject(dic))
        ' scriptenable starts at 1 and scriptclient at 15, and each display column is built from
        ' its mask. 15 has bit 0 set, so a new script passes the scriptclient And 1 test in
        ' SalvaRiga.
        RigaMacro("scriptenable") = 1
        RigaMacro("tabilitato") = MMain.DB.GeneraStringaCategorieUtenti(MMain.NT.Sistema, RigaMacro("scriptenable"))
        RigaMacro("scriptclient") = 15
        RigaMacro("ttipo_client") = MMain.DB.GeneraStringaCategorieClientSO(RigaMacro("scriptclient"))

        ' The new row is placed after the highest ind among the live rows. For rows with ind 1, 2
        ' and 5, for example, it gets 6.
        Dim maxind As Integer = 0
        For Each r As DataRow In tabella.Rows
            If r.RowState <> DataRowState.Deleted Then
                If r("ind") > maxind Then maxind = r("ind")
            End If
        Next
        RigaMacro("ind") = maxind + 1

        CTabella1.VistaGriglia.EndDataUpdate()
    End Sub

    ''' <summary>
    ''' The help button opens the "script" target through LinkRedirect and shows the error when that
    ''' fails.
    ''' </summary>
    Private Sub CTabella1_PremutoGuida(sender As Object) Handles CTabella1.PremutoGuida
        If Not MMain.NT.LinkRedirect("script", MMain.Errore) Then MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
    End Sub
End Class
