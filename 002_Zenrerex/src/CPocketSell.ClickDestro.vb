' Builds right-click popup menus for table rows in a detail form, and deep-copies a detail record
' into a new one. Both menu builders reset the shared popup on MMain.FM and add items. Each item's
' tag is an array whose first four elements are the detail, an action keyword, the table and the
' row. Every item's ItemClick is wired to PremoBottonePOPDettaglio, and the menu is shown at the
' cursor only when BottoniMenuPop holds entries. DuplicaDettaglio creates a fresh detail and
' copies compatible field values and extra-table rows into it with new identifiers. It then reruns
' distributors and expressions, and on failure it fills the CErrore argument and returns Nothing.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraSplashScreen
Imports Ionic.Zip
Imports Zenrerex.Reportistica
Imports Zenrerex.Sicurezza
Imports Zenrerex.Planimetria
Imports System.Web
Imports NCalc
Imports TXTextControl.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGauges
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraMap
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraReports.UI
Imports System.Security.Cryptography
Imports DevExpress.XtraPrinting

Partial Class CPocketSell


    ''' <summary>
    ''' Generic-table variant: offers insert, copy, cut and paste, using the keywords ending in "2"
    ''' (COPIARIGHETABELLA2 and so on). This keeps its actions apart from the detail-row menu below.
    ''' </summary>
    Public Sub ClickDestroTabellaGenerica(Tabella As CTabella,
                           Riga As DataRow, e As MouseEventArgs)
        ' Both builders fill the same MMain.FM popup, so it is reset before any item is added.
        MMain.FM.ResettaPopMenu()


        AddHandler MMain.FM.AggiungiVocePopMenu(TR("INSERTROW"), {Tabella.Dettaglio, "INSERISCIRIGA", Tabella, Riga}, My.Resources.Resources.add_row32, True).ItemClick,
                    AddressOf PremoBottonePOPDettaglio

        AddHandler MMain.FM.AggiungiVocePopMenu(TR("COPY"), {Tabella.Dettaglio, "COPIARIGHETABELLA2", Tabella, Riga}, My.Resources.Resources.copy2, True).ItemClick,
                    AddressOf PremoBottonePOPDettaglio

        AddHandler MMain.FM.AggiungiVocePopMenu(TR("CUT"), {Tabella.Dettaglio, "TAGLIARIGHETABELLA2", Tabella, Riga}, My.Resources.Resources.scissors32, True).ItemClick,
                    AddressOf PremoBottonePOPDettaglio

        ' Paste appears only once RigheCopiate holds rows. This is a different list from
        ' RigheTabelleCopiate, which the detail-row menu checks.
        If RigheCopiate.Count > 0 Then
            AddHandler MMain.FM.AggiungiVocePopMenu(TR("PASTE"), {Tabella.Dettaglio, "INCOLLARIGHETABELLA2", Tabella, Riga}, My.Resources.Resources.paste32, True).ItemClick,
                    AddressOf PremoBottonePOPDettaglio
        End If


        ' Items are gathered in BottoniMenuPop and added to the PopupMenu in one batch; with an
        ' empty list no menu appears.
        If MMain.FM.BottoniMenuPop.Count > 0 Then
            CType(MMain.FM.PM, DevExpress.XtraBars.PopupMenu).AddItems(MMain.FM.BottoniMenuPop.ToArray)

            ' The popup opens at Control.MousePosition, the screen position of the cursor at call
            ' time, not at a location taken from e.
            MMain.FM.PM.ShowPopup(Control.MousePosition)
        End If


    End Sub

    ''' <summary>
    ''' Detail-row variant: adds a reminder submenu when the table allows the Promemoria button,
    ''' then insert, copy, cut, optional paste and delete.
    ''' </summary>
    Public Sub ClickDestroRigaDettaglioTabella(Tabella As CTabella,
                           Riga As DataRow, e As MouseEventArgs)
        MMain.FM.ResettaPopMenu()

        Dim btn As BarItem

        If Tabella.VisualizzaBottone(CTabella.TipoBottone.Promemoria) Then
            Dim Items As New List(Of BarItem)
            ' Without templates a single "new reminder" item is built. With templates it becomes a
            ' submenu holding a blank entry (fifth tag element Nothing) followed by one entry per
            ' template.
            If CType(Tabella.TemplatePromemoria, JContainer).Count = 0 Then
                btn = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("NEWREMINDER"), {Tabella.Dettaglio, "NUOVOPTABELLA", Tabella,
                                                          Riga, Nothing}, My.Resources.Resources.push_pin, False)
                Items.Add(btn)
                AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio
            Else
                Dim ItemsSub As New List(Of BarItem)
                btn = MMain.FM.AggiungiVocePopMenu(MMain.NT.TR("NEWREMINDER"), {Tabella.Dettaglio, "NUOVOPTABELLA", Tabella,
                                                      Riga, Nothing}, My.Resources.Resources.push_pin, False)
                ItemsSub.Add(btn)
                AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio


                ' Each template's DES is the caption, and the template object itself travels as
                ' the fifth tag element in place of Nothing.
                For Each tp As JObject In Tabella.TemplatePromemoria
                    btn = MMain.FM.AggiungiVocePopMenu(tp("DES").ToString, {Tabella.Dettaglio, "NUOVOPTABELLA", Tabella,
                              Riga, tp}, My.Resources.Resources.push_pin, False)
                    AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio
                    ItemsSub.Add(btn)
                Next
                Dim btn2 As BarItem = MMain.FM.AggiungiMenuPopMenu(MMain.NT.TR("NEWREMINDER"),
                                              My.Resources.Resources.push_pin2, ItemsSub, False)
                Items.Add(btn2)
            End If

            ' Loads the notifications of this table and row with eli = 0, newest noticedate first.
            ' Single quotes are doubled so each value stays inside its SQL literal, e.g. O'Brien
            ' becomes O''Brien.
            Dim t = MMain.NT.Sistema.Tabella("SELECT * FROM so_notifications WHERE tap='" & Replace(Tabella.NomeTabella, "'", "''") &
                                                                       "' AND gguidp='" & Replace(Riga("gguid").ToString(), "'", "''") & "' AND eli = 0 ORDER by noticedate DESC")
            For Each r As DataRow In t.Rows
                ' Each existing notification becomes a PROMEMORIATABELLA item carrying the
                ' notification row as its fifth tag element, after the new-reminder entry.
                btn = MMain.FM.AggiungiVocePopMenu(r("notificationtitle"), {Tabella.Dettaglio, "PROMEMORIATABELLA", Tabella, Riga, r}, My.Resources.Resources.bell32, False)
                Items.Add(btn)
                AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio
            Next
            MMain.FM.AggiungiMenuPopMenu(MMain.NT.TR("REMINDER"), My.Resources.Resources.bell32, Items, True)
        End If

        btn = MMain.FM.AggiungiVocePopMenu(TR("INSERTROW"), {Tabella.Dettaglio, "INSERISCIRIGA", Tabella, Riga}, My.Resources.Resources.add_row32, True)
        AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio

        btn = MMain.FM.AggiungiVocePopMenu(TR("COPY"), {Tabella.Dettaglio, "COPIARIGHETABELLA", Tabella, Riga}, My.Resources.Resources.copy2, True)
        AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio

        btn = MMain.FM.AggiungiVocePopMenu(TR("CUT"), {Tabella.Dettaglio, "TAGLIARIGHETABELLA", Tabella, Riga}, My.Resources.Resources.scissors32, True)
        AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio

        ' Paste here depends on RigheTabelleCopiate, filled through the COPIARIGHETABELLA and
        ' TAGLIARIGHETABELLA actions rather than their "2" counterparts.
        If RigheTabelleCopiate.Count > 0 Then
            btn = MMain.FM.AggiungiVocePopMenu(TR("PASTE"), {Tabella.Dettaglio, "INCOLLARIGHETABELLA", Tabella, Riga}, My.Resources.Resources.paste32, True)
            AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio
        End If
        btn = MMain.FM.AggiungiVocePopMenu(TR("DELETEROW"), {Tabella.Dettaglio, "ELIMINARIGHEDETTAGLIO", Tabella, Riga}, My.Resources.Resources.trash_can32, True)
        AddHandler btn.ItemClick, AddressOf PremoBottonePOPDettaglio

        If MMain.FM.BottoniMenuPop.Count > 0 Then
            CType(MMain.FM.PM, DevExpress.XtraBars.PopupMenu).AddItems(MMain.FM.BottoniMenuPop.ToArray)
            MMain.FM.PM.ShowPopup(Control.MousePosition)
        End If
    End Sub

    ''' <summary>
    ''' Returns the new detail, or Nothing with errore set. errore is reset first, so callers can
    ''' read it after either outcome.
    ''' </summary>
    Public Function DuplicaDettaglio(Dettaglio As IDettaglio, NomeTabella As String, GGUIDSchema As String, ByRef errore As CErrore) As IDettaglio
        errore.Reset()
        Try
            Dim D As IDettaglio = Nothing
            ' An empty GGUIDSchema yields a CDettaglioMobile. Otherwise a CDettaglio bound to the
            ' given schema is created.
            If GGUIDSchema = "" Then
                D = New CDettaglioMobile
                D.NomeTabella = NomeTabella
            Else
                D = New CDettaglio
                D.NomeTabella = NomeTabella
                CType(D, CDettaglio).GGUIDSchema = GGUIDSchema
            End If

            ' maxNN is 0 on every path and is written into every arc field of the copy, both
            ' header and rows.
            Dim maxNN As Integer = 0
            If LCase(Dettaglio.NomeTabella) <> LCase(NomeTabella) Then
                maxNN = 0
            End If
            D.IconaBianca = MMain.FM.TrovaIconaBianca(NomeTabella)
            ' The field names are taken into a list first, and the loop runs over that list.
            Dim l As New List(Of String)(Dettaglio.ElencoCampi.Keys)
            Dim Tipi As Dictionary(Of String, Object()) = MMain.DB.ElencoTipoCampi(True)
            Try
                For Each c As String In l
                    ' Signature fields (Firma) are never carried into the copy.
                    If Dettaglio.ElencoCampi(c).TipoCampo <> CDati.TipoCampo.Firma Then
                        Select Case c
                            ' Identity fields are not copied: gguid and gguidp are blanked, tid
                            ' gets a fresh NTID and arc gets maxNN.
                            Case "gguid"
                                D.ElencoCampi(c).ValoreCampo = ""
                            Case "gguidp"
                                D.ElencoCampi(c).ValoreCampo = ""
                            Case "tid"
                                D.ElencoCampi(c).ValoreCampo = NTID()
                            Case "arc"
                                D.ElencoCampi(c).ValoreCampo = maxNN
                            Case Else
                                If D.ElencoCampi.ContainsKey(c) Then
                                    ' A value is copied only when the target has the field, both
                                    ' types map to the same group in ElencoTipoCampi, and the
                                    ' target is not a ContatoreGlobale field. The counter
                                    ' therefore keeps its own value.
                                    If MMain.DB.GruppoCampo(D.ElencoCampi(c).TipoCampo, Tipi) = MMain.DB.GruppoCampo(Dettaglio.ElencoCampi(c).TipoCampo, Tipi) And D.ElencoCampi(c).TipoCampo <> CDati.TipoCampo.ContatoreGlobale Then
                                        D.ElencoCampi(c).ValoreCampo = Dettaglio.ElencoCampi(c).ValoreCampo
                                        If Not IsNothing(D.ElencoCampi(c).Controllo) Then
                                            ' The value is also pushed into the field's bound
                                            ' control, when one exists.
                                            D.ElencoCampi(c).Controllo(False) = Dettaglio.ElencoCampi(c).ValoreCampo
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                Next
            Catch ex As Exception
                ' E302 marks a failure while copying header fields; no extra tables are copied
                ' after it.
                errore.CodiceErrore = "E302"
                errore.MessaggioErrore = ex.Message
                Return Nothing
            End Try
            Try
                Dim NumTabella As Integer = 0
                Dim lT As New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
                For Each sT As String In lT

                    'copia diretta in tab
                    Dim NomeTabAgg As String = sT
                    ' A source table whose name ends with SuffissoRighe, compared
                    ' case-insensitively, maps to the target's row table NomeTabella &
                    ' SuffissoRighe. For example, A & SuffissoRighe copies into B & SuffissoRighe
                    ' when the copy's table is B. Other names are kept as is.
                    If LCase(Microsoft.VisualBasic.Right(sT, Len(SuffissoRighe))) = LCase(SuffissoRighe) Then
                        NomeTabAgg = D.NomeTabella & SuffissoRighe
                    End If

                    ' Extra tables the target lacks are skipped without error.
                    If D.TabelleAggiuntive.ContainsKey(NomeTabAgg) Then
                        Dim t As DataTable = D.TabelleAggiuntive(NomeTabAgg).TabellaDati
                        Dim sorgente As DataTable = Dettaglio.TabelleAggiuntive(sT).TabellaDati
                        ' The counter restarts at 1 for each table, so ind is renumbered 1, 2, 3
                        ' in source row order.
                        NumTabella = 1
                        For Each rr As DataRow In sorgente.Rows
                            Dim r As DataRow = t.NewRow
                            For Each c As DataColumn In sorgente.Columns
                                Dim CName = c.ColumnName
                                Select Case c.ColumnName
                                    Case "exp"
                                        ' This comparison is case-sensitive, unlike the LCase
                                        ' check at the top.
                                        If D.NomeTabella <> Dettaglio.NomeTabella Then
                                            r(c.ColumnName) = ""
                                        Else
                                            r(c.ColumnName) = rr(c.ColumnName)
                                        End If

                                    Case "ind"
                                        r(c.ColumnName) = NumTabella
                                        NumTabella = NumTabella + 1
                                    Case "tap"
                                        r(c.ColumnName) = D.NomeTabella
                                    ' Each copied row gets NN = True, a new short gguid, a fresh
                                    ' tid, blank dsp, dsc and gguidp, and zero dsq1, dsq2 and eli.
                                    Case "NN"
                                        r(c.ColumnName) = True
                                    Case "gguidp"
                                        r(c.ColumnName) = ""
                                    Case "gguid"
                                        r(c.ColumnName) = MMain.DB.GGUIDCORTO
                                    Case "tid"
                                        r(c.ColumnName) = NTID()
                                    Case "dsp"
                                        r(c.ColumnName) = ""
                                    Case "dsc"
                                        r(c.ColumnName) = ""
                                    Case "dsq1"
                                        r(c.ColumnName) = 0
                                    Case "dsq2"
                                        r(c.ColumnName) = 0
                                    Case "eli"
                                        r(c.ColumnName) = 0
                                    Case "arc"
                                        r(c.ColumnName) = maxNN
                                    Case Else
                                        ' Any other column is copied only when the target has a
                                        ' column of that name with the same DataType; otherwise
                                        ' the new row keeps its default.
                                        If t.Columns.Contains(c.ColumnName) AndAlso t.Columns(c.ColumnName).DataType = sorgente.Columns(c.ColumnName).DataType Then
                                            r(c.ColumnName) = rr(c.ColumnName)
                                        End If

                                End Select
                            Next
                            ' Rows are appended after whatever rows the target table already
                            ' holds.
                            t.Rows.Add(r)
                        Next

                    End If

                Next
            Catch ex As Exception
                errore.CodiceErrore = "E303"
                errore.MessaggioErrore = ex.Message
                Return Nothing
            End Try
            ' Each source distributor is replayed on the copy's field named by its first
            ' ListaCampi entry. A False result returns Nothing, leaving errore as that call set
            ' it.
            For Each r As CLRipartitore In Dettaglio.Ripartitori
                If Not r.ValoreCambiato(D.ElencoCampi(r.ListaCampi(0)), errore) Then Return Nothing
            Next
            ' Expressions are recalculated on the copy so derived fields match the copied values.
            If Not MMain.NT.ForzaRicalcoloEspressioni(D, errore, True) Then Return Nothing
            ' MODATT is set only after every copy and recalculation step has succeeded.
            D.MODATT = True
            Return D
        Catch ex As Exception
            ' E304 covers failures outside the two copy phases.
            errore.CodiceErrore = "E304"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
    End Function

End Class
