' Handles the buttons of a detail or table view, either by building a popup menu or by running a
' button's configured actions. Each menu method follows the same order: reset the popup state, add
' items and attach PremoBottonePOPDettaglio to their ItemClick, push FM.BottoniMenuPop into FM.PM,
' then show FM.PM at a screen point. Every menu item carries an object array of the detail, an
' action code string and, where needed, a payload and the table, so the one handler can tell the
' choices apart. PulsanteAzioniPulsante walks a JSON array of actions and dispatches on the
' numeric "type": open a URL, run LUA scripts by GGUID, or assign a field from a "NAME=value"
' parameter, optionally evaluated as arithmetic with NCalc.
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Tile
Imports System.Data.SqlClient
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraGrid
Imports DevExpress.XtraBars
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraPivotGrid
Imports NCalc

Partial Friend Class CPocketSell

    ''' <summary>
    ''' pulsante x di chiusura del dettaglio
    ''' </summary>
    ''' <param name="Dettaglio"></param>
    ''' <param name="Bottone"></param>
    ''' <remarks></remarks>
    Public Sub PulsanteChiudiDettaglio(Dettaglio As IDettaglio, Bottone As Control)

        ' Asks before closing when any modification flag is set: MODATT, MODATTTabelleAggiuntive,
        ' or MODATTUTA together with Editabile; VB Or evaluates every operand, so all flags are
        ' read each time.
        If (Dettaglio.MODATT = True Or (Dettaglio.MODATTTabelleAggiuntive = True) Or (Dettaglio.MODATTUTA = True And Dettaglio.Editabile = True)) Then
            FM.ResettaPopMenu()
            FM.AggiungiTestoPopMenu(TR("SAVE?"), My.Resources.Resources.diskette32, True)
            ' The codes "SALVAECHIUDI" and "CHIUDI" in the item array tell
            ' PremoBottonePOPDettaglio whether to save before closing.
            AddHandler FM.AggiungiVocePopMenu(TR("YES"), {Dettaglio, "SALVAECHIUDI"}, My.Resources.Resources.checkmark32, True).ItemClick, AddressOf PremoBottonePOPDettaglio
            AddHandler FM.AggiungiVocePopMenu(TR("NO"), {Dettaglio, "CHIUDI"}, My.Resources.Resources.close32, True).ItemClick, AddressOf PremoBottonePOPDettaglio
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)

            ' The popup is anchored 5 pixels below the button's bottom-left corner in screen
            ' coordinates; a 30 pixel high button gives client point (0, 35).
            Dim punto As Point = Bottone.PointToScreen(New Point(0, Bottone.Height + 5))
            FM.PM.ShowPopup(punto)

        Else
            ' With no pending changes the detail closes at once; on failure ChiudiDettaglio
            ' returns False and the message is read from Errore.
            If Not Dettaglio.ChiudiDettaglio(Errore) Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
            End If
        End If

    End Sub

    ''' <summary>
    ''' prepara il menu con i tools della tabella
    ''' </summary>
    ''' <param name="Tabella"></param>
    ''' <remarks></remarks>
    Public Sub PulsanteToolsTabella(Tabella As CTabella)
        'crea pop menu
        FM.ResettaPopMenu()
        Dim elencoopzioni As New List(Of Object())
        ' The keys are copied into a list first and each tool is then looked up by key.
        Dim ListaTools As New List(Of String)(NT.Sistema.ListaToolEsterni.Keys)
        For Each lista As String In ListaTools
            ' Only tools of type TableRow that are bound to this table's name are offered.
            If NT.Sistema.ListaToolEsterni(lista).Type = IToolE.ToolType.TableRow And NT.Sistema.ListaToolEsterni(lista).TableName = Tabella.NomeTabella Then
                elencoopzioni.Add({NT.Sistema.ListaToolEsterni(lista).ToolName, NT.Sistema.ListaToolEsterni(lista)})
            End If
        Next
        Dim New_barbutton As BarItem
        If elencoopzioni.Count > 0 Then
            Dim subbtn As New List(Of BarItem)
            For Each Script As Object() In elencoopzioni
                ' The whole {name, tool} pair travels in the item array under code "TOOLTABELLA"
                ' so the click handler gets the tool object itself.
                New_barbutton = FM.AggiungiVocePopMenu(CStr(Script(0)), {Tabella.Dettaglio, "TOOLTABELLA", Script, Tabella}, My.Resources.Resources.technical_wrench24, False)
                AddHandler New_barbutton.ItemClick, AddressOf PremoBottonePOPDettaglio
                subbtn.Add(New_barbutton)
            Next
            FM.AggiungiMenuPopMenu(TR("TOOLS"), My.Resources.Resources.technical_wrench24, subbtn, True)
        End If
        ' If no tool matched, nothing was added and no popup appears.
        If FM.BottoniMenuPop.Count > 0 Then
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
            FM.PM.ShowPopup(Control.MousePosition)
        End If
    End Sub

    Public Sub PulsanteScriptTabella(tabella As CTabella)
        FM.ResettaPopMenu()
        Dim elencoscript As New List(Of Object())
        ' Entries of ElencoScript are object arrays: index 0 is the table name, 1 the script type,
        ' 2 the label used for the menu item.
        For Each script As Object() In NT.Sistema.ElencoScript
            If script(0) = tabella.NomeTabella And script(1) = CEditorScript.TipoScript.AzioneRigaTabella Then
                elencoscript.Add(script)
            End If
        Next
        Dim elencoscriptLUA As New List(Of CLUA.CScriptLUA)
        ' LUA scripts are filtered by the same two criteria, table name and AzioneRigaTabella
        ' type.
        For Each script As CLUA.CScriptLUA In NT.Sistema.ElencoScriptLUA
            If script.NomeTabella = tabella.NomeTabella And script.TipoScript = CEditorScript.TipoScript.AzioneRigaTabella Then
                elencoscriptLUA.Add(script)
            End If
        Next
        If elencoscript.Count > 0 Or elencoscriptLUA.Count > 0 Then
            Dim NewItem As BarItem
            Dim subbtn As New List(Of BarItem)
            ' Classic scripts are listed before LUA ones in the same FUNCTIONS submenu; the codes
            ' "SCRIPTTABELLA" and "SCRIPTTABELLALUA" let the handler pick the right engine.
            For Each script As Object() In elencoscript
                NewItem = FM.AggiungiVocePopMenu(CStr(script(2)), {tabella.Dettaglio, "SCRIPTTABELLA", script, tabella}, My.Resources.Resources.script32, False)
                AddHandler NewItem.ItemClick, AddressOf PremoBottonePOPDettaglio
                subbtn.Add(NewItem)
            Next
            For Each script As CLUA.CScriptLUA In elencoscriptLUA
                NewItem = FM.AggiungiVocePopMenu(script.NomeScript, {tabella.Dettaglio, "SCRIPTTABELLALUA", script, tabella}, My.Resources.Resources.script32, False)
                AddHandler NewItem.ItemClick, AddressOf PremoBottonePOPDettaglio
                subbtn.Add(NewItem)
            Next
            FM.AggiungiMenuPopMenu(TR("FUNCTIONS"), My.Resources.Resources.wizard32, subbtn, True)
        End If
        If FM.BottoniMenuPop.Count > 0 Then
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
            FM.PM.ShowPopup(Control.MousePosition)
        End If
    End Sub

    Public Sub PulsanteCommentiTabella(tabella As CTabella)
        ' With no comments only an error message is shown and no menu is built.
        If tabella.Commenti.Count = 0 Then
            FM.VisualizzaErrore(TR("NOCOMMENTAVAIBLE"))
            Exit Sub
        End If
        ' A single comment skips the menu and opens FSceltaCommenti modally on it; the form is
        ' disposed once the dialog closes.
        If tabella.Commenti.Count = 1 Then
            With New FSceltaCommenti
                .Tabella = tabella
                .Commento = tabella.Commenti(0)
                .ShowDialog()
                .Dispose()
            End With
        Else
            FM.ResettaPopMenu()
            ' With several comments each becomes a menu item labelled by its "DESC" property and
            ' tagged "COMMENTI".
            For Each Commento As JObject In tabella.Commenti
                AddHandler FM.AggiungiVocePopMenu(Commento("DESC").ToString, {tabella.Dettaglio, "COMMENTI", Commento, tabella}, My.Resources.Resources.chat32, True).ItemClick, AddressOf PremoBottonePOPDettaglio
            Next

            If FM.BottoniMenuPop.Count > 0 Then
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(Control.MousePosition)
            End If
        End If
    End Sub

    Public Sub PulsanteModificatoriTabella(tabella As CTabella)
        FM.ResettaPopMenu()
        ' Each modifier gets its own submenu, titled by its "DESC", holding four actions whose
        ' codes start with "MOD_"; an empty list shows nothing.
        For Each Modificatori As JObject In tabella.ModificatoriValori
            ' The list is recreated on each pass so every submenu holds only its own four items.
            Dim subbtn As New List(Of BarItem)
            Dim New_barbutton As BarItem
            New_barbutton = FM.AggiungiVocePopMenu(TR("INCREASESPERCENTAGE"), {tabella.Dettaglio, "MOD_AUMENTAPER", Modificatori, tabella}, My.Resources.Resources.discount32b, False)
            AddHandler New_barbutton.ItemClick, AddressOf PremoBottonePOPDettaglio
            subbtn.Add(New_barbutton)
            New_barbutton = FM.AggiungiVocePopMenu(TR("DECREASESPERCENTAGE"), {tabella.Dettaglio, "MOD_DIMINUISCIPER", Modificatori, tabella}, My.Resources.Resources.discount32, False)
            AddHandler New_barbutton.ItemClick, AddressOf PremoBottonePOPDettaglio
            subbtn.Add(New_barbutton)
            New_barbutton = FM.AggiungiVocePopMenu(TR("RESETVALUE"), {tabella.Dettaglio, "MOD_AZZERA", Modificatori, tabella}, My.Resources.Resources.zero32, False)
            AddHandler New_barbutton.ItemClick, AddressOf PremoBottonePOPDettaglio
            subbtn.Add(New_barbutton)
            New_barbutton = FM.AggiungiVocePopMenu(TR("RESETMODIFIERS"), {tabella.Dettaglio, "MOD_RESET", Modificatori, tabella}, My.Resources.Resources.power_button32, False)
            AddHandler New_barbutton.ItemClick, AddressOf PremoBottonePOPDettaglio
            subbtn.Add(New_barbutton)
            FM.AggiungiMenuPopMenu(Modificatori("DESC").ToString, My.Resources.Resources.the_sum_of32, subbtn, True)
        Next
        If FM.BottoniMenuPop.Count > 0 Then
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
            FM.PM.ShowPopup(Control.MousePosition)
        End If
    End Sub

    ''' <summary>
    ''' Actions run in array order. Both a failing LUA script and a parameter without "=" end the
    ''' whole sub, so later actions are skipped; exceptions outside case 3 reach the outer Catch and
    ''' stop the loop the same way.
    ''' </summary>
    Public Sub PulsanteAzioniPulsante(Dettaglio As IDettaglio, Azioni As JArray)

        Try


            'Efesto azioni pulsante
            For Each Azione As JObject In Azioni
                ' The "type" field is converted with CInt; a type other than 1 to 4 matches no
                ' Case and is passed over.
                Select Case CInt(Azione("type"))
                    Case 1
                        'apri sito web
                        Dim UrlAddress As String = Azione("param").ToString
                        If Not IsNothing(Dettaglio) Then
                            ' When a detail is present, the URL text goes through
                            ' CE.InserisciValoriCampi with that detail before launch; its return
                            ' value is not checked.
                            CE.InserisciValoriCampi(Dettaglio, Nothing, Nothing, UrlAddress, CEspressioni.TipoFunzione.Nessuna, Errore, False, False)
                        End If

                        ' EscapeUriString percent-encodes characters such as spaces (a space
                        ' becomes %20) before the shell opens the address.
                        Process.Start(Uri.EscapeUriString(UrlAddress))
                    Case 2
                        'script LUA
                        Dim GGUID As String = Azione("param").ToString
                        ' Every script whose GGUID equals the parameter is run, because the loop
                        ' does not stop at the first match.
                        For Each CS As CLUA.CScriptLUA In NT.Sistema.ElencoScriptLUA
                            If CS.GGUID = GGUID Then
                                If Not IsNothing(Dettaglio) Then
                                    ' The script's "dataview" global is pointed at the current
                                    ' detail before it runs, so the script works on that detail.
                                    CType(CS.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                                    ' Errors go to the detail's own display when there is a detail
                                    ' and to FM otherwise.
                                    If Not LUA.Esegui(CS, Errore, False) Then
                                        Dettaglio.VisualizzaErrore(Errore.MessaggioErrore)
                                        Exit Sub
                                    End If
                                Else
                                    If Not LUA.Esegui(CS, Errore, False) Then
                                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Next
                    Case 3
                        'Imposta Valore Campo
                        Try
                            Dim SettaValore As String = Azione("param").ToString
                            'CODART=<ART);<"
                            If InStr(SettaValore, "=") Then
                                Dim Nomecampo As String()
                                ' Split cuts at every "=", and only elements 0 and 1 are used:
                                ' "CODART=ABC" gives name "CODART" (after NT.NPAR and Trim) and
                                ' value "ABC", while "A=B=C" keeps only "B".
                                Nomecampo = Split(SettaValore, "=")
                                Dim NomeCampoMod As String = Trim(NT.NPAR(Nomecampo(0)))

                                If Dettaglio.ElencoCampi.ContainsKey(NomeCampoMod) Then
                                    CE.InserisciValoriCampi(Dettaglio, Nothing, Nothing, Nomecampo(1), CEspressioni.TipoFunzione.Nessuna, Errore, False, False)
                                    Dettaglio.ElencoCampi(NomeCampoMod).ValoreCampo = Nomecampo(1)
                                    ' After the value is set, NT.CampoConfermato runs before the
                                    ' control is updated; with a control the value is written
                                    ' through its indexer with False, and CambioValoreCampo is
                                    ' called only when there is no control.
                                    NT.CampoConfermato(Dettaglio, Dettaglio.ElencoCampi(NomeCampoMod))
                                    If Not IsNothing(Dettaglio.ElencoCampi(NomeCampoMod).Controllo) Then
                                        Dettaglio.ElencoCampi(NomeCampoMod).Controllo(False) = Nomecampo(1)
                                    Else
                                        Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(NomeCampoMod))
                                    End If
                                End If
                            Else
                                ' A parameter without "=" leaves the sub, so any remaining actions
                                ' are skipped.
                                Exit Sub
                            End If
                        Catch ex As Exception
                            ' This inner Catch reports to the detail and lets the loop go on to
                            ' the next action, unlike case 4, whose errors reach the outer
                            ' handler.
                            Dettaglio.VisualizzaErrore(ex.Message)
                        End Try
                    Case 4
                        Dim SettaValore As String = Azione("param").ToString
                        'CODART = <ART> + 2- <ART> ;<"
                        If InStr(SettaValore, "=") Then
                            Dim Nomecampo As String()
                            Nomecampo = Split(SettaValore, "=")
                            Dim NomeCampoMod As String = Trim(NT.NPAR(Nomecampo(0)))

                            Dim Valorecampo As String = Nomecampo(1)
                            If Dettaglio.ElencoCampi.ContainsKey(NomeCampoMod) Then
                                ' Placeholders are resolved in two passes, RisolviEspressione and
                                ' then InserisciValoriCampi with its last argument True; each
                                ' failure is shown but does not stop the assignment.
                                If Not CE.RisolviEspressione(Dettaglio, Nothing, Nothing, Valorecampo, Errore) Then Dettaglio.VisualizzaErrore(Errore.MessaggioErrore)
                                If Not CE.InserisciValoriCampi(Dettaglio, Nothing, Nothing, Valorecampo, CEspressioni.TipoFunzione.Nessuna, Errore, False, True) Then Dettaglio.VisualizzaErrore(Errore.MessaggioErrore)
                                'Calcolo espressione
                                Dim evaluate As Object = Nothing
                                ' NCalc is used only when the text contains an operator character:
                                ' "10+2*3" evaluates to 16, and a leading minus such as "-5" also
                                ' goes through NCalc, giving -5.
                                If (Valorecampo.Contains("+") Or Valorecampo.Contains("-") Or Valorecampo.Contains("*") Or Valorecampo.Contains("/") Or Valorecampo.Contains("^")) Then
                                    Dim Expr As New Expression(Valorecampo)
                                    ' NoCache makes NCalc parse each expression afresh instead of
                                    ' reusing a cached parse.
                                    Expr.Options = EvaluateOptions.NoCache
                                    evaluate = Expr.Evaluate()
                                Else
                                    evaluate = Valorecampo
                                End If

                                If Dettaglio.ElencoCampi.ContainsKey(NomeCampoMod) Then
                                    Dettaglio.ElencoCampi(NomeCampoMod).ValoreCampo = evaluate
                                    If Not IsNothing(Dettaglio.ElencoCampi(NomeCampoMod).Controllo) Then
                                        ' For a field with a control, a numeric result has commas
                                        ' turned into dots and is passed to Val, which reads only
                                        ' a dot as the decimal mark: "3,5" becomes "3.5" and then
                                        ' 3.5.
                                        If IsNumeric(evaluate) Then
                                            evaluate = Val(Replace(evaluate, ",", "."))
                                        End If
                                        ' ValoreCampo is overwritten with the converted number so
                                        ' the field and its control hold the same value.
                                        Dettaglio.ElencoCampi(NomeCampoMod).ValoreCampo = evaluate
                                        Dettaglio.ElencoCampi(NomeCampoMod).Controllo(True) = evaluate
                                    End If
                                    ' Unlike case 3, CambioValoreCampo is called whether or not
                                    ' the field has a control.
                                    Dettaglio.CambioValoreCampo(Dettaglio.ElencoCampi(NomeCampoMod))
                                End If
                            End If
                        Else
                            Exit Sub
                        End If

                End Select
            Next
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    Public Sub PulsanteAzioniPulsante(Dettaglio As IDettaglio, Campo As CDati.CCampoControllo)
        Try
            ' A field without an "actions" parameter does nothing; otherwise that value is handed
            ' to the JArray overload.
            If Campo.Parametri.ContainsKey("actions") Then
                PulsanteAzioniPulsante(Dettaglio, Campo.Parametri("actions"))
            End If
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub
End Class
