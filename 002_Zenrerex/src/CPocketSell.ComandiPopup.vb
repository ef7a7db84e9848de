' Runs the commands picked from the right-click popup menus of details and of table grids. Each
' menu item carries an object array in its Tag: slot 0 is the detail the menu was opened on, slot
' 1 is the command string, and later slots hold whatever that command needs, such as a table, a
' row, a JSON object, a script or a tool. One handler dispatches on the command string to grid-row
' edits, row copy and paste, reminders, tools, mail, scripts, duplication, printing, archiving,
' trash, final deletion and closing. Most failures are written into the shared MMain.Errore and
' shown through MMain.FM.VisualizzaErrore, and they stop the command at that point. An exception
' anywhere is caught, stored with code E137 and shown in the same way.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.Marshal
Imports BCrypt.Net

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraBars
Imports DevExpress.XtraReports.UI
Imports TXTextControl
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraPrinting


Imports Zenrerex.LUA

Partial Class CPocketSell

    ''' <summary>
    ''' Single ItemClick handler for every popup item, so the Tag layout set up for an item must
    ''' match the slots its branch reads here. A wrong slot or type surfaces as an exception caught
    ''' at the bottom.
    ''' </summary>
    Public Sub PremoBottonePOPDettaglio(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)

        Try
            Dim D As IDettaglio 'Dettaglio che si è premuto il tasto destro
            Dim Oggetto As Object
            Dim Tabella As CTabella

            ' Slots 0 and 1 are read for every command. Only the branches that work on the detail
            ' use D, and the table-only branches never check it.
            D = e.Item.Tag(0)
            Oggetto = e.Item.Tag(1) 'Cosa ho cliccato

            If Oggetto = "MOD_AUMENTAPER" Then

                Dim P As String
                Tabella = e.Item.Tag(3)
                Dim JM As Newtonsoft.Json.Linq.JObject
                JM = e.Item.Tag(2)
                Dim C As String

                ' An empty answer ends the command, and so does a non-numeric one such as "abc",
                ' so no row is changed and no recalculation runs.
                P = CINPUT(MMain.NT.TR("MODPPER"),, False)
                If P = "" Then Exit Sub
                ' A comma is turned into a dot before the check, so "2,5" becomes "2.5", and that
                ' text is what gets appended.
                P = Replace(P, ",", ".")
                If Not IsNumeric(P) Then Exit Sub

                ' The name of the grid column to edit comes from the CPMOD key of the JSON in
                ' Tag(2), after it passes through NPAR.
                C = NPAR(JM("CPMOD").ToString)

                Dim SR() As Integer
                ' When nothing is selected the array is empty and UBound gives -1, so the loop
                ' does not run, but the recalculation below still does.
                SR = Tabella.VistaGriglia.GetSelectedRows

                For A As Integer = 0 To UBound(SR)

                    Dim DR As System.Data.DataRow

                    DR = Tabella.VistaGriglia.GetDataRow(SR(A))
                    ' Handles that have no DataRow behind them are skipped.
                    If IsNothing(DR) Then Continue For
                    ' Deleted rows are skipped because reading a column of a deleted DataRow
                    ' throws in ADO.NET.
                    If DR.RowState = DataRowState.Deleted Then Continue For

                    ' Appends a token instead of replacing the value. With an input of 10, an
                    ' empty cell becomes "PP10" because Trim drops the leading space, and a cell
                    ' holding "PM5" becomes "PM5 PP10".
                    DR(C) = Trim(DR(C) & " PP" & P)

                    ' Each edited row also gets True in its NN column.
                    DR("NN") = True

                Next

                ' Expressions are recalculated once for the whole table after all selected rows
                ' have been edited, not once per row.
                If Not Tabella.ForzaRicalcoloEspressioni(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "MOD_DIMINUISCIPER" Then

                Dim P As String
                Tabella = e.Item.Tag(3)
                Dim JM As Newtonsoft.Json.Linq.JObject
                JM = e.Item.Tag(2)
                Dim C As String

                ' Same flow as the increase branch, except that the token appended to the column
                ' is "PM" followed by the number.
                P = CINPUT(MMain.NT.TR("MODMPER"),, False)
                If P = "" Then Exit Sub
                P = Replace(P, ",", ".")
                If Not IsNumeric(P) Then Exit Sub

                C = NPAR(JM("CPMOD").ToString)

                Dim SR() As Integer
                SR = Tabella.VistaGriglia.GetSelectedRows

                For A As Integer = 0 To UBound(SR)

                    Dim DR As System.Data.DataRow

                    DR = Tabella.VistaGriglia.GetDataRow(SR(A))
                    If IsNothing(DR) Then Continue For
                    If DR.RowState = DataRowState.Deleted Then Continue For

                    ' With an input of 3, a cell holding "PP10" becomes "PP10 PM3".
                    DR(C) = Trim(DR(C) & " PM" & P)

                    DR("NN") = True

                Next

                If Not Tabella.ForzaRicalcoloEspressioni(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "MOD_AZZERA" Then

                ' The command stops only on an explicit No. Any other result of the message box
                ' goes on to edit the rows.
                If CBOX(MMain.NT.TR("MODZERO"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Exit Sub

                Tabella = e.Item.Tag(3)
                Dim JM As Newtonsoft.Json.Linq.JObject
                JM = e.Item.Tag(2)
                Dim C As String

                C = NPAR(JM("CPMOD").ToString)

                Dim SR() As Integer
                SR = Tabella.VistaGriglia.GetSelectedRows

                For A As Integer = 0 To UBound(SR)

                    Dim DR As System.Data.DataRow

                    DR = Tabella.VistaGriglia.GetDataRow(SR(A))
                    If IsNothing(DR) Then Continue For
                    If DR.RowState = DataRowState.Deleted Then Continue For

                    ' Appends the fixed token "VV0" to what the cell already holds, so "PP10"
                    ' becomes "PP10 VV0".
                    DR(C) = Trim(DR(C) & " VV0")
                    DR("NN") = True

                Next

                If Not Tabella.ForzaRicalcoloEspressioni(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "MOD_RESET" Then

                ' Asks for confirmation first, because this branch wipes the cell instead of
                ' appending to it.
                If CBOX(MMain.NT.TR("MODRESET"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Exit Sub

                Tabella = e.Item.Tag(3)
                Dim JM As Newtonsoft.Json.Linq.JObject
                JM = e.Item.Tag(2)
                Dim C As String

                C = NPAR(JM("CPMOD").ToString)

                Dim SR() As Integer
                SR = Tabella.VistaGriglia.GetSelectedRows

                For A As Integer = 0 To UBound(SR)

                    Dim DR As System.Data.DataRow

                    DR = Tabella.VistaGriglia.GetDataRow(SR(A))
                    If IsNothing(DR) Then Continue For
                    If DR.RowState = DataRowState.Deleted Then Continue For

                    ' Clears the cell to an empty string, which removes every token the other
                    ' modifier commands have appended.
                    DR(C) = ""
                    DR("NN") = True

                Next

                If Not Tabella.ForzaRicalcoloEspressioni(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "PASSSAABASIC" Then

                ' Needs no further Tag slots; the main form does all the work.
                MMain.FM.UpgradeVersione()

            ElseIf Oggetto = "INSERISCIRIGA" Then

                ' For the row commands the target table sits in Tag(2), not Tag(3) as in the
                ' modifier commands.
                Tabella = e.Item.Tag(2)

                If Not Me.InserisciRiga(Tabella, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "COPIARIGHETABELLA2" Then

                Tabella = e.Item.Tag(2)

                ' Copy and cut share one method, and the Boolean picks the mode: False copies,
                ' True cuts.
                If Not Me.CopiaRigheTabellaGenerica(Tabella, False, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "TAGLIARIGHETABELLA2" Then

                Tabella = e.Item.Tag(2)

                If Not Me.CopiaRigheTabellaGenerica(Tabella, True, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "INCOLLARIGHETABELLA2" Then

                Tabella = e.Item.Tag(2)

                ' Pastes what the generic copy or cut above collected. The generic pair and the
                ' plain pair below use different methods, so each paste should be used with its
                ' own copy.
                If Not Me.IncollaRigheTabellaGenerica(Tabella, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "COPIARIGHETABELLA" Then

                Tabella = e.Item.Tag(2)

                ' Same copy and cut split as the generic pair, through CopiaRigheTabella.
                If Not Me.CopiaRigheTabella(Tabella, False, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "TAGLIARIGHETABELLA" Then

                Tabella = e.Item.Tag(2)

                If Not Me.CopiaRigheTabella(Tabella, True, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "INCOLLARIGHETABELLA" Then

                Tabella = e.Item.Tag(2)

                ' Counterpart of the plain copy and cut above.
                If Not Me.IncollaRigheTabella(Tabella, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "PROMEMORIATABELLA" Then

                Dim TB As CTabella
                Dim DR As System.Data.DataRow
                Dim DR_ANAGRAFICA As System.Data.DataRow
                Dim F As FPromemoria
                Dim N As CDati.CNotifica

                ' Slots for this command: Tag(2) is the table, Tag(3) the row it was opened on and
                ' Tag(4) the registry row the notification is created from.
                TB = e.Item.Tag(2)
                DR = e.Item.Tag(3)
                DR_ANAGRAFICA = e.Item.Tag(4)

                F = New FPromemoria

                F.Tabella = TB

                ' The notification is built from the registry row before the form opens. Nothing
                ' means it failed, and the error is shown before any dialog appears.
                N = MMain.DB.CreaCNotifica(DR_ANAGRAFICA, MMain.Errore)
                If IsNothing(N) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                F.Notifica = N

                ' Modal, so the lines below run only after the user closes the reminder form.
                F.ShowDialog()

                ' A form closed without a valid reminder ends the command with nothing saved.
                If Not F.PromemoriaCorretto Then Exit Sub

                ' Title and description are rebuilt from the notification's templates and the
                ' table row only when a detail is present. Otherwise the text from the form is
                ' kept as is.
                If Not IsNothing(D) Then
                    F.Notifica.Titolo = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, TB, DR, F.Notifica.TemplateTitolo)
                    F.Notifica.Descrizione = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, TB, DR, F.Notifica.TemplateDescrizione)
                End If

                ' The notification list on the main form is refreshed only after the save has
                ' succeeded.
                If Not MMain.DB.SalvaNotifica(MMain.NT.Sistema, F.Notifica, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                If Not IsNothing(MMain.FM) Then
                    If Not MMain.FM.CNotifiche1.Aggiorna(MMain.Errore) Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    End If
                End If

            ElseIf Oggetto = "NUOVOPTABELLA" Then

                Dim TB As CTabella
                Dim DR As System.Data.DataRow
                Dim F As FPromemoria
                Dim JO As Newtonsoft.Json.Linq.JObject

                TB = e.Item.Tag(2)
                DR = e.Item.Tag(3)

                F = New FPromemoria

                ' The form gets the table and its name but no detail, so the reminder is tied to
                ' the table rather than to an open card.
                F.TabellaPadre = TB.NomeTabella
                F.Dettaglio = Nothing
                F.Tabella = TB

                ' Tag(4) is optional. When present, it is a JSON object whose CDATA, CTITLE and
                ' CDESC values are passed into the form before it opens.
                If Not IsNothing(e.Item.Tag(4)) Then
                    JO = e.Item.Tag(4)
                    F.CapoData = JO("CDATA").ToString
                    F.Titolo = JO("CTITLE").ToString
                    F.Descrizione = JO("CDESC").ToString
                End If

                F.ShowDialog()

                ' As in the branch above, the save below runs only when the form reports a valid
                ' reminder.
                If Not F.PromemoriaCorretto Then Exit Sub

                If Not IsNothing(D) Then
                    F.Notifica.Titolo = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, TB, DR, F.Notifica.TemplateTitolo)
                    F.Notifica.Descrizione = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, TB, DR, F.Notifica.TemplateDescrizione)
                End If

                ' After a successful save the notification list on the main form is refreshed, as
                ' in the branch above.
                If Not MMain.DB.SalvaNotifica(Sistema, F.Notifica, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                If Not IsNothing(MMain.FM) Then
                    If Not MMain.FM.CNotifiche1.Aggiorna(MMain.Errore) Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    End If
                End If

            ElseIf Oggetto = "ELIMINARIGHEDETTAGLIO" Then

                Dim TB As CTabella
                Dim DR As System.Data.DataRow

                TB = e.Item.Tag(2)
                DR = e.Item.Tag(3)

                ' The table removes the rows itself. No return value is checked, so this branch
                ' reports nothing.
                TB.EliminaRighe()

            ElseIf Oggetto = "TOOLTABELLA" Then

                Dim TL As IToolE
                Dim ER As CZenrerex.CError
                Dim TV As CZenrerex.CTableView
                Dim OK As Boolean

                ' Tag(2) is itself indexable, and its element 1 holds the tool to run.
                TL = e.Item.Tag(2)(1)

                ER = New CZenrerex.CError
                TV = New CZenrerex.CTableView
                TV.Tabella = e.Item.Tag(3)

                ' The tool reports through its own CError, so the message shown comes from ER, not
                ' from MMain.Errore.
                OK = TL.ExecuteTableRow(TV, Nothing, ER)

                If Not OK Then 'Nessuna Azione Eseguita
                    MMain.FM.VisualizzaErrore(ER.Message)
                    Exit Sub
                End If

            ElseIf Oggetto = "TOOL" Then

                Dim TL As IToolE
                Dim ER As CZenrerex.CError
                Dim OK As Boolean
                Dim DET As CZenrerex.CDetail

                TL = e.Item.Tag(2)(1)

                ER = New CZenrerex.CError
                ' The current detail is wrapped in a CDetail so it can be handed to the tool.
                DET = New CZenrerex.CDetail
                DET.Dettaglio = D

                OK = TL.ExecuteDetail(DET, ER)

                If Not OK Then 'Nessuna Azione Eseguita
                    MMain.FM.VisualizzaErrore(ER.Message)
                    Exit Sub
                End If

            ElseIf Oggetto = "INVIAMAILTEMPLATERIGA" Then

                Dim A() As Object
                A = e.Item.Tag

                ' With no template in A(3), a mail window opens addressed to A(2) with the two
                ' text arguments left empty.
                If IsNothing(A(3)) Then

                    Dim M As New CInviaMail

                    M.AddRecipientTo(A(2))
                    Call M.SendMailPopup("", "")

                Else

                    Dim IM As New CInviaMail

                    IM.AddRecipientTo(A(2))
                    Dim GTM As Object()

                    ' The template is filled in by MMain.NT from the data in A(4). The first two
                    ' elements of the result go where the plain case passes empty strings.
                    GTM = MMain.NT.GeneraTemplateMail(A(4), A(3), MMain.Errore)

                    IM.SendMailPopup(GTM(0), GTM(1))

                End If

            ElseIf Oggetto = "INVIAMAILTEMPLATE" Then

                Dim A() As Object
                A = e.Item.Tag

                If IsNothing(A(3)) Then

                    Dim M As New CInviaMail

                    M.AddRecipientTo(A(2))
                    Call M.SendMailPopup("", "")

                Else

                    Dim IM As New CInviaMail

                    IM.AddRecipientTo(A(2))
                    Dim GTM As Object()

                    ' Unlike the row variant, the template here is filled in from the current
                    ' detail D through this class's own GeneraTemplateMail.
                    GTM = GeneraTemplateMail(D, A(3), MMain.Errore)

                    IM.SendMailPopup(GTM(0), GTM(1))

                End If

            ElseIf Oggetto = "INVIAMAIL" Then

                Dim M As New CInviaMail

                ' Opens a mail window addressed to the value in Tag(2), with both text arguments
                ' empty.
                M.AddRecipientTo(e.Item.Tag(2))
                Call M.SendMailPopup("", "")

            ElseIf Oggetto = "SCRIPTTABELLALUA" Then

                Dim S As CLUA.CScriptLUA
                Dim DR As System.Data.DataRow

                S = e.Item.Tag(2)
                Tabella = e.Item.Tag(3)
                ' The script works on the focused grid row, not on the selection.
                DR = Tabella.VistaGriglia.GetDataRow(Tabella.VistaGriglia.FocusedRowHandle)

                ' The row and the table are placed in the script's datarow and tableview globals
                ' before it runs, so the script sees the current state.
                CType(S.Script.Globals("datarow"), CLUA.DataRow).Riga = DR
                CType(S.Script.Globals("tableview"), CLUA.TableView).Tabella = Tabella

                ' A failure is shown in the table's own detail when it has one, otherwise on the
                ' main form.
                If Not MMain.LUA.Esegui(S, MMain.Errore) Then
                    If Not IsNothing(Tabella.Dettaglio) Then
                        Tabella.Dettaglio.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Else
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    End If
                End If

            ElseIf Oggetto = "SCRIPTTABELLA" Then

                Dim JA() As Object
                Dim DR As System.Data.DataRow

                JA = e.Item.Tag(2)
                Tabella = e.Item.Tag(3)

                DR = Tabella.VistaGriglia.GetDataRow(Tabella.VistaGriglia.FocusedRowHandle)

                Dim BO As Object
                ' Late-bound call: whatever object sits in slot 3 of the array is given the main
                ' form, NT, DB, the table, the focused row and the shared error.
                BO = JA(3).Execute(MMain.FM, MMain.NT, MMain.DB, Tabella, DR, MMain.Errore)

                ' The result is an Object, so only a value equal to False counts as a failure.
                If BO = False Then

                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub

                End If

            ElseIf Oggetto = "SCRIPTLUA" Then

                Dim S As CLUA.CScriptLUA

                S = e.Item.Tag(2)
                ' The detail is placed in the script's dataview global before it runs. A failure
                ' is then shown on that detail, not on the main form.
                CType(S.Script.Globals("dataview"), CLUA.DataView).Dettaglio = D

                If Not MMain.LUA.Esegui(S, MMain.Errore) Then
                    D.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If


            ElseIf Oggetto = "SCRIPT" Then

                Dim STAMPA As Object
                ' The script object sits in slot 3 of the array stored in Tag(2), and its Execute
                ' gets the detail instead of a table and row.
                STAMPA = CType(e.Item.Tag(2), Object())(3)

                Dim BO As Object
                BO = STAMPA.Execute(MMain.FM, MMain.NT, MMain.DB, D, MMain.Errore)

                If BO = False Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

            ElseIf Oggetto = "COMMENTI" Then

                Dim FSC As FSceltaCommenti

                FSC = New FSceltaCommenti

                ' The form gets the table from Tag(3) and the comment from Tag(2).
                FSC.Tabella = e.Item.Tag(3)
                FSC.Commento = e.Item.Tag(2)

                FSC.ShowDialog()
                ' Forms shown with ShowDialog are not disposed when they close, so the dialog is
                ' disposed here.
                FSC.Dispose()

            ElseIf Oggetto = "AGGIORNAESPRESSIONI" Then

                MsgBox("Da Fare")

            ElseIf Oggetto = "DUPLICA" Then


                Dim Pulsante As String

                ' The button name sits in slot 1 of the array in Tag(2) and is passed with Tag(3)
                ' to DuplicaDettaglio.
                Pulsante = CType(e.Item.Tag(2), Object())(1)
                Dim SI As IDettaglio
                ' Nothing means the copy failed. Otherwise SI is the new detail, and its
                ' expressions are recalculated before it is shown.
                SI = DuplicaDettaglio(D, Pulsante, e.Item.Tag(3), MMain.Errore)
                If IsNothing(SI) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                If Not MMain.NT.ForzaRicalcoloEspressioni(SI, MMain.Errore, True) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' The copy is added to the main form according to its runtime type: a mobile
                ' detail on its own, or a schema detail inside the tab page now selected.
                If TypeOf SI Is CDettaglioMobile Then

                    Dim DM As CDettaglioMobile

                    DM = SI
                    MMain.FM.AggiungiDettaglioMobile(DM, MMain.Errore)

                    ' Aggiorno l'Etichetta
                    DM.Etichetta = DM.TabellaDB.EtichettaNuovo

                End If

                If TypeOf SI Is CDettaglio Then

                    Dim DS As CDettaglio

                    DS = SI
                    ' After it is added, the label is set to the table's label for new records, as
                    ' in the mobile case.
                    MMain.FM.AggiungiDettaglioSchema(DS, MMain.FM.ContenitoreTAB.SelectedTabPage, MMain.Errore)

                    ' Aggiorno l'Etichetta
                    DS.Etichetta = DS.TabellaDB.EtichettaNuovo

                    ' The previous-tab link is copied only when the source is also a CDettaglio.
                    If TypeOf D Is CDettaglio Then
                        ' Lo devo copiare dal vecchio dettaglio 
                        DS.TABPrecedente = D.TABPrecedente
                    End If

                End If

            ElseIf Oggetto = "PROMEMORIA" Then

                ' The detail shows its own reminders, and no Tag slots beyond the first two are
                ' read.
                D.VisualizzaPromemoria()

            ElseIf Oggetto = "STAMPA" Then

                ' Order matters here. Both kinds of Stampa scripts for the table run first, and
                ' any failure stops before a document is produced.
                Dim S As CStampa
                Dim R As Object
                Dim Stampato As Collections.Generic.Dictionary(Of String, Object)
                Dim TXTEXT As TXTextControl.TextControl

                'E1 - Forzo gli aggiornamenti della tabella
                If MMain.NT.Sistema.IndiceScript.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PreStampaScheda) Then
                    Dim STAMPA As Object
                    ' The key joins the table name, a hyphen and the script type. A table with no
                    ' pre-print script skips this step.
                    STAMPA = MMain.NT.Sistema.IndiceScript(D.NomeTabella & "-" & CEditorScript.TipoScript.PreStampaScheda)
                    R = STAMPA.Execute(MMain.FM, MMain.NT, MMain.DB, D, MMain.Errore)
                    If R = False Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                        Exit Sub
                    End If
                End If

                ' All LUA scripts under the same key run in list order, each with the detail in
                ' its dataview global, and the first failure stops the print.
                If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PreStampaScheda) Then
                    For Each SLUA In MMain.NT.Sistema.IndiceScriptLUA(D.NomeTabella & "-" & CEditorScript.TipoScript.PreStampaScheda)
                        CType(SLUA.Script.Globals("dataview"), CLUA.DataView).Dettaglio = D
                        If Not MMain.LUA.Esegui(SLUA, MMain.Errore, True) Then
                            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    Next
                End If

                ' A new, empty dictionary is passed to every print call.
                Stampato = New Collections.Generic.Dictionary(Of String, Object)

                S = New CStampa

                ' The layout to print comes from Tag(2). Nothing back means printing failed, and
                ' the error is shown.
                TXTEXT = S.Stampa(MMain.NT.Sistema, e.Item.Tag(2), D, Stampato, False, MMain.Errore, True)

                If IsNothing(TXTEXT) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                Dim ELENCOMAILUTILI As New List(Of String)
                Dim ELENCO As New List(Of String)(D.ElencoCampi.Keys)

                ' Collects the names of the fields whose type is Email. Their values are gathered
                ' next to fill the preview's mail list.
                For Each ELE In ELENCO
                    If D.ElencoCampi(ELE).TipoCampo = CDati.TipoCampo.Email Then
                        ELENCOMAILUTILI.Add(ELE)
                    End If
                Next

                Dim ELENCOMAIL As New List(Of String)

                For Each EL In ELENCOMAILUTILI
                    ' Empty addresses are left out, so a detail with no filled email field gives
                    ' an empty list.
                    If D.ElencoCampi(EL).ValoreCampo <> "" Then
                        ELENCOMAIL.Add(D.ElencoCampi(EL).ValoreCampo)
                    End If
                Next

                'E1 - Forzo gli aggiornamenti della tabella
                If MMain.NT.Sistema.IndiceScript.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PostStampaScheda) Then
                    Dim STAMPA As Object
                    ' The post-print scripts run after the document is built but before the
                    ' preview opens, so a failure here means no preview is shown.
                    STAMPA = MMain.NT.Sistema.IndiceScript(D.NomeTabella & "-" & CEditorScript.TipoScript.PostStampaScheda)
                    R = STAMPA.Execute(MMain.FM, MMain.NT, MMain.DB, D, MMain.Errore)
                    If R = False Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                        Exit Sub
                    End If
                End If

                If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PostStampaScheda) Then
                    ' Same LUA loop as in the pre-print step, under the post-print key.
                    For Each SLUA In MMain.NT.Sistema.IndiceScriptLUA(D.NomeTabella & "-" & CEditorScript.TipoScript.PostStampaScheda)
                        CType(SLUA.Script.Globals("dataview"), CLUA.DataView).Dettaglio = D
                        If Not MMain.LUA.Esegui(SLUA, MMain.Errore, True) Then
                            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    Next
                End If

                ' The preview gets the detail, its table name and label, and the collected
                ' addresses, and it opens as read-only.
                Dim FrmA As New FAnteprimaStampa
                FrmA.ElencoMail = ELENCOMAIL
                FrmA.Dettaglio = D
                FrmA.NomeTabella = D.NomeTabella
                FrmA.LabelControl1.Text = D.Etichetta
                FrmA.Edita = False

                ' The preview is shown modeless, and the text is assigned after Show, so this
                ' handler finishes while the preview stays open.
                FrmA.Show()
                FrmA.Testo = TXTEXT

            ElseIf Oggetto = "ARCHIVIO" Then 'Inserisce nell'archivio

                ' Val turns a non-numeric Tag(2) into 0. A failure is reported and leaves the
                ' branch, so the flag and the notice below follow only a success.
                If Not MMain.DB.InserisciInArchivio(MMain.NT.Sistema, D, Val(e.Item.Tag(2)), MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' MODATT is set to True on the detail after a successful archive insert.
                D.MODATT = True
                MMain.FM.VisualizzaWarning(TR("CARDARCHIVED"))


            ElseIf Oggetto = "NUOVOARCHIVIO" Then 'Inserisce nell'archivio

                Dim TBA As String
                Dim Archivio As Integer

                ' TBA starts empty and is passed to CreaArchivio with the table name.
                TBA = ""

                Archivio = MMain.DB.CreaArchivio(MMain.NT.Sistema, D.NomeTabella, TBA, MMain.Errore)
                ' Success is judged by the error code, not by a return flag. Any code other than
                ' E000 is shown and ends the command.
                If MMain.Errore.CodiceErrore <> "E000" Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' A result of -1 with no error ends the command without touching the detail.
                If Archivio = -1 Then Exit Sub 'operazione interrrotta

                ' The new archive number is written into the detail's arc field, and the detail
                ' gets the MODATT flag.
                D.ElencoCampi("arc").ValoreCampo = Archivio
                D.MODATT = True

                ' The menu is rebuilt so it shows the new archive, and then focus goes back to the
                ' detail's form if it has one.
                MMain.FM.GeneraMenu(False, MMain.Errore)

                If Not IsNothing(D.FORMD) Then
                    D.FORMD.Focus()
                End If

            ElseIf Oggetto = "RIPRISTINA" Then

                ' Only a successful restore leads to the notice below.
                If Not MMain.DB.RipristinaDaCestino(D, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                MMain.FM.VisualizzaWarning(TR("RESTOREDCARD"))

            ElseIf Oggetto = "METTIINCESTINO" Then

                ' The card is moved to the trash first. The registry lists are updated only if
                ' that worked.
                If Not MMain.DB.EliminaPerCestino(MMain.NT.Sistema, D, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                If Not MMain.FM.AggiornaAnagrafiche(D, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                'Metto in chiusura un dettaglio senza salvare perchè è stato già cestinato.
                If Not D.ChiudiDettaglio(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "ELIMINADEFINITIVAMENTE" Then  'Elimina definitivamente la Scheda

                Dim R As Object


                'E1 - Forzo gli aggiornamenti della tabella
                If MMain.NT.Sistema.IndiceScript.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PreEliminazioneScheda) Then
                    Dim STAMPA As Object
                    ' Pre-delete scripts run first, so a failing script stops everything before
                    ' any panel or record is deleted.
                    STAMPA = MMain.NT.Sistema.IndiceScript(D.NomeTabella & "-" & CEditorScript.TipoScript.PreEliminazioneScheda)
                    R = STAMPA.Execute(MMain.FM, MMain.NT, MMain.DB, D, MMain.Errore)
                    If R = False Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                        Exit Sub
                    End If
                End If

                If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PreEliminazioneScheda) Then
                    For Each SLUA In MMain.NT.Sistema.IndiceScriptLUA(D.NomeTabella & "-" & CEditorScript.TipoScript.PreEliminazioneScheda)
                        CType(SLUA.Script.Globals("dataview"), CLUA.DataView).Dettaglio = D
                        ' These pre-delete scripts are run with False as the third argument, where
                        ' the print and post-delete runs pass True.
                        If Not MMain.LUA.Esegui(SLUA, MMain.Errore, False) Then
                            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    Next
                End If

                ' Codice elimina allegati

                MMain.DB.DocumentiInSospesoDaControllare.Clear() 'Forzo la pulizia dei Documenti da Controllare

                ' Each panel of the detail deletes its own data before the record does, and the
                ' first failure stops the command with the record still in place.
                For Each PNL As IPanelE In D.ListaPannelli
                    Dim ERROR1 As New CZenrerex.CError
                    If Not PNL.Delete(ERROR1) Then
                        MMain.FM.VisualizzaErrore(ERROR1.Message)
                        Exit Sub
                    End If
                Next

                ' A failed delete stops here. After it, failures are only reported, so the
                ' remaining cleanup steps still run.
                If Not MMain.DB.EliminaDefinitivamente(MMain.NT.Sistema, D.NomeTabella, D.ElencoCampi("gguid").ValoreCampo, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' Checks the pending documents after the record is gone. The list was cleared
                ' above, so this check starts from an empty list.
                If Not MMain.DB.ControllaDocumentiInSospeso(Sistema, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

                ' The detail is removed from the registry lists on the main form. A failure here
                ' is shown but does not stop the steps that follow.
                If Not MMain.FM.EliminaDaAnagrafiche(D, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

                'E1 - Forzo gli aggiornamenti della tabella
                If MMain.NT.Sistema.IndiceScript.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PostEliminazioneScheda) Then
                    Dim STAMPA As Object
                    ' Post-delete scripts run after the record is gone, so a failure here stops
                    ' only the close at the end.
                    STAMPA = MMain.NT.Sistema.IndiceScript(D.NomeTabella & "-" & CEditorScript.TipoScript.PostEliminazioneScheda)
                    R = STAMPA.Execute(MMain.FM, MMain.NT, MMain.DB, D, MMain.Errore)
                    If R = False Then
                        MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                        Exit Sub
                    End If
                End If

                If MMain.NT.Sistema.IndiceScriptLUA.ContainsKey(D.NomeTabella & "-" & CEditorScript.TipoScript.PostEliminazioneScheda) Then
                    ' Same LUA loop as before the delete, under the post-delete key.
                    For Each SLUA In MMain.NT.Sistema.IndiceScriptLUA(D.NomeTabella & "-" & CEditorScript.TipoScript.PostEliminazioneScheda)
                        CType(SLUA.Script.Globals("dataview"), CLUA.DataView).Dettaglio = D
                        If Not MMain.LUA.Esegui(SLUA, MMain.Errore, True) Then
                            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    Next
                End If

                'Metto in chiusura un dettaglio senza salvare perchè è stato eliminato.
                If Not D.ChiudiDettaglio(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            ElseIf Oggetto = "SALVAECHIUDI" Then

                If Not IsNothing(MMain.FM) Then
                    ' The wait cursor is put back to Default on both the failed-save path and the
                    ' normal path.
                    MMain.FM.Cursor = Cursors.WaitCursor
                End If

                ' The detail closes only after a successful save. On failure it stays open with
                ' its changes.
                If Not MMain.DB.SalvaDettaglio(MMain.NT.Sistema, D, MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    If Not IsNothing(MMain.FM) Then
                        MMain.FM.Cursor = Cursors.Default
                    End If
                    Exit Sub
                End If

                ' A failed close is shown, but the cursor is still reset below.
                If Not D.ChiudiDettaglio(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

                If Not IsNothing(MMain.FM) Then
                    MMain.FM.Cursor = Cursors.Default
                End If

            ElseIf Oggetto = "CHIUDI" Then

                ' Closes the detail with no save step first.
                If Not D.ChiudiDettaglio(MMain.Errore) Then
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                End If

            End If

        Catch EX As Exception
            ' Any exception from a branch is stored in the shared error with code E137 and shown,
            ' so the handler itself never throws.
            MMain.Errore.CodiceErrore = "E137"
            MMain.Errore.MessaggioErrore = EX.Message
            MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)

        End Try

        Exit Sub

    End Sub

End Class
