' Drives the lookup editors whose data comes from sub-tables: ButtonEdit controls hosted in a
' CSottoTabella, a vertical grid or a grid, each mapped to a CBOXSottoTabella in the shared
' SottoTabelle collection by a string key. The key and the current record are read from the host
' control: its Chiave, the focused vertical row's CRigaVerticale tag, or the Tag of the grid
' column's repository editor. Button clicks either toggle the sub-table popup under the field or
' open a FDettaglioA form on a linked or new record. After the form closes, the sub-table is
' reloaded and the returned row is re-selected. Typing into the editor opens the popup and hands
' the typed text to the popup's search box.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.ViewInfo

Partial Friend Class CDati

    ''' <summary>
    ''' Branches on which button of the editor was pressed: index 0 shows or hides the popup, 1
    ''' edits the linked record, 2 creates a record; any other index does nothing. Every exception
    ''' in the handler is caught and recorded in Errore as E403 rather than shown.
    ''' </summary>
    Public Sub BottoneRigaSottoTabella(ByVal sender As Object, ByVal e As ButtonPressedEventArgs)
        Dim bottone As ButtonEdit
        Dim tastoPremuto As Integer
        Dim gguidpadre As String
        Dim StabellaLovStd As CBOXSottoTabella
        Dim cLPadre As Object
        Try
            bottone = CType(sender, ButtonEdit)
            tastoPremuto = e.Button.Index
            Select Case tastoPremuto
                Case 1
                    'lente per Lovstandard
                    gguidpadre = ""
                    StabellaLovStd = Nothing
                    ' The host control decides how the sub-table key and the linked gguid are
                    ' found; if the host is none of the three types, StabellaLovStd stays Nothing
                    ' and the Exit Sub below is taken.
                    cLPadre = bottone.Parent
                    If TypeOf cLPadre Is CSottoTabella Then
                        Dim spadre As CSottoTabella = CType(cLPadre, CSottoTabella)
                        StabellaLovStd = SottoTabelle(spadre.Chiave)
                        StabellaLovStd.PreControllo()
                        ' The linked record's id sits in a companion field named "gguid_" plus the
                        ' field name, e.g. field Cliente reads gguid_Cliente.
                        gguidpadre = CStr(spadre.ElencoCampi.Item("gguid_" & spadre.Campo.NomeCampo).ValoreCampo)
                    End If

                    If TypeOf cLPadre Is VGridControl Then
                        ' In a vertical grid the editor belongs to the focused row, whose Tag
                        ' carries the CRigaVerticale with key, field and values.
                        Dim riga As CRigaVerticale = CType(CType(cLPadre, VGridControl).FocusedRow.Tag, CRigaVerticale)
                        StabellaLovStd = SottoTabelle(riga.Chiave)
                        StabellaLovStd.PreControllo()
                        gguidpadre = CStr(riga.ElencoCampi.Item("gguid_" & riga.Campo.NomeCampo).ValoreCampo)
                    End If

                    If TypeOf cLPadre Is GridControl Then
                        Dim view As GridView = CType(CType(cLPadre, GridControl).MainView, GridView)
                        Dim bottoneedit As RepositoryItemButtonEdit = CType(view.FocusedColumn.ColumnEdit, RepositoryItemButtonEdit)
                        Dim myInfo As GridViewInfo = CType(view.GetViewInfo, GridViewInfo)
                        ' In a grid the sub-table key is stored in the Tag of the focused column's
                        ' RepositoryItemButtonEdit, and the gguid is read from the focused
                        ' DataRow.
                        StabellaLovStd = SottoTabelle(CStr(bottoneedit.Tag))
                        StabellaLovStd.PreControllo()
                        Dim dro As DataRow = view.GetDataRow(view.FocusedRowHandle)
                        StabellaLovStd.RigaAttuale = dro
                        ' A missing row or a DBNull companion value leaves gguidpadre empty, so no
                        ' form is opened.
                        If Not IsNothing(dro) AndAlso Not IsDBNull(dro("gguid_" & view.FocusedColumn.FieldName)) Then
                            gguidpadre = CStr(dro("gguid_" & view.FocusedColumn.FieldName))
                        End If
                    End If

                    ' Editing needs both an existing linked record and a resolved sub-table;
                    ' otherwise the click is ignored.
                    If gguidpadre = "" Or IsNothing(StabellaLovStd) Then Exit Sub

                    ' The detail form works on a fresh CTabellaDB built for the sub-table's
                    ' underlying table name.
                    Dim Dano As CTabellaDB = CreaCTabellaDB(NT.Sistema, StabellaLovStd.NomeTabella)



                    ' The detail control fills the modal form and gets a back reference to it
                    ' through FORMD.
                    Dim Dettaglio As New CDettaglioMobile
                    Dim form As New FDettaglioA(Dano.NomeTabella)
                    form.Controls.Add(Dettaglio)
                    Dettaglio.Aggancio = DockStyle.Fill
                    Dettaglio.FORMD = form

                    Dettaglio.TabellaDB = Dano
                    ' Setting GGUID makes the detail open the existing record instead of a blank
                    ' one.
                    Dettaglio.GGUID = gguidpadre

                    form.ShowDialog()
                    ' GGUID is read back after the dialog closes, since that value is used to
                    ' locate the row after the reload.
                    Dim gguidDettaglio As String = Dettaglio.GGUID
                    form.Dispose()

                    ' Reloads the sub-table so that changes saved in the detail form appear in its
                    ' grid before the row is searched.
                    StabellaLovStd.AggiornaSottoTabella()
                    Dim row As DataRow()
                    ' DataTable.Select with a filter expression; a gguid of abc gives gguid='abc'.
                    row = CType(StabellaLovStd.Griglia.DataSource, DataTable).Select("gguid='" & gguidDettaglio & "'")
                    If row.Count > 0 Then
                        ' CampiFatti is emptied before re-selecting, then SelezionataRiga receives
                        ' the found row, the "ABBI" JArray from the field parameters and the
                        ' grid's table.
                        StabellaLovStd.CampiFatti.Clear()
                        StabellaLovStd.SelezionataRiga(row(0), CType(StabellaLovStd.Campo.Parametri("ABBI"), Newtonsoft.Json.Linq.JArray), CType(StabellaLovStd.Griglia.DataSource, DataTable), True, True)
                    End If
                    ' Redraws the focused row of both grid views so they show the values written
                    ' by the selection.
                    StabellaLovStd.VistaGriglia.RefreshRow(StabellaLovStd.VistaGriglia.FocusedRowHandle)
                    StabellaLovStd.VistaGriglia2.RefreshRow(StabellaLovStd.VistaGriglia2.FocusedRowHandle)

                ' Same host lookup as case 1, but no linked gguid is needed, because a new record
                ' is created.
                Case 2
                    Dim cLPadre2 = bottone.Parent

                    Dim cLStd As CBOXSottoTabella = Nothing
                    If TypeOf cLPadre2 Is CSottoTabella Then
                        Dim spadre As CSottoTabella = CType(cLPadre2, CSottoTabella)
                        cLStd = SottoTabelle(spadre.Chiave)
                        cLStd.PreControllo()
                    End If

                    If TypeOf cLPadre2 Is VGridControl Then
                        Dim riga As CRigaVerticale = CType(CType(cLPadre2, VGridControl).FocusedRow.Tag, CRigaVerticale)
                        cLStd = SottoTabelle(riga.Chiave)
                        cLStd.PreControllo()
                    End If

                    If TypeOf cLPadre2 Is GridControl Then
                        Dim view As GridView = CType(CType(cLPadre2, GridControl).MainView, GridView)
                        Dim bottoneedit As RepositoryItemButtonEdit = CType(view.FocusedColumn.ColumnEdit, RepositoryItemButtonEdit)
                        Dim myInfo As GridViewInfo = CType(view.GetViewInfo, GridViewInfo)
                        cLStd = SottoTabelle(CStr(bottoneedit.Tag))
                        cLStd.PreControllo()
                        Dim DR1 As DataRow = view.GetDataRow(view.FocusedRowHandle)
                        ' For a grid host the focused DataRow becomes the sub-table's current row
                        ' before the form opens.
                        cLStd.RigaAttuale = DR1
                    End If

                    ' If the host was not recognised, cLStd is still Nothing here; the resulting
                    ' exception is caught and recorded as E403.
                    Dim Dano As CTabellaDB = CreaCTabellaDB(NT.Sistema, cLStd.NomeTabella)


                    Dim Dettaglio As New CDettaglioMobile
                    Dim form2 As New FDettaglioA(Dano.NomeTabella)
                    form2.Controls.Add(Dettaglio)
                    Dettaglio.Aggancio = DockStyle.Fill
                    Dettaglio.FORMD = form2

                    Dettaglio.TabellaDB = Dano

                    ' With no GGUID set, the detail starts empty and is labelled with the table's
                    ' EtichettaNuovo text.
                    Dettaglio.Etichetta = Dano.EtichettaNuovo
                    form2.ShowDialog()
                    Dim gguidDettaglio As String = Dettaglio.GGUID
                    form2.Dispose()
                    ' An empty GGUID after closing means nothing was saved, so the sub-table is
                    ' neither reloaded nor re-selected.
                    If gguidDettaglio = "" Then Exit Sub
                    cLStd.AggiornaSottoTabella()
                    Dim row As DataRow()
                    ' Finds the newly created row by its gguid and selects it exactly as in case
                    ' 1.
                    row = CType(cLStd.Griglia.DataSource, DataTable).Select("gguid='" & gguidDettaglio & "'")
                    If row.Count > 0 Then
                        cLStd.CampiFatti.Clear()

                        cLStd.SelezionataRiga(row(0), CType(cLStd.Campo.Parametri("ABBI"), Newtonsoft.Json.Linq.JArray), CType(cLStd.Griglia.DataSource, DataTable), True, True)
                    End If
                    cLStd.VistaGriglia.RefreshRow(cLStd.VistaGriglia.FocusedRowHandle)
                    cLStd.VistaGriglia2.RefreshRow(cLStd.VistaGriglia2.FocusedRowHandle)

                ' Opens or closes the sub-table popup next to the field, depending on the host
                ' control.
                Case 0
                    Dim cLPadre3 = bottone.Parent
                    If TypeOf cLPadre3 Is VGridControl Then
                        Dim riga As CRigaVerticale = CType(CType(cLPadre3, VGridControl).FocusedRow.Tag, CRigaVerticale)
                        If SottoTabelle.ContainsKey(riga.Chiave) Then
                            SottoTabelle(riga.Chiave).PreControllo()
                            ' For vertical-grid and CSottoTabella hosts this button toggles: a
                            ' visible popup is closed, a hidden one is prepared and shown.
                            If SottoTabelle(riga.Chiave).Contenitore.Visible = True Then
                                SottoTabelle(riga.Chiave).Contenitore.Close()
                            Else
                                Dim vg As VGridControl = CType(cLPadre3, VGridControl)
                                ' The parent context is assigned first; TabellaPadre is cleared
                                ' because a vertical row has no owning grid table.
                                SottoTabelle(riga.Chiave).ControlloPadre = riga
                                SottoTabelle(riga.Chiave).Dettaglio = riga.Dettaglio
                                SottoTabelle(riga.Chiave).TabellaPadre = Nothing
                                ' Each opening starts on the first tab with the filter reset, then
                                ' reloads data using the row's field list.
                                SottoTabelle(riga.Chiave).XtraTabControl1.SelectedTabPage = SottoTabelle(riga.Chiave).XtraTabPage1
                                SottoTabelle(riga.Chiave).AzzeraFiltro(True)
                                SottoTabelle(riga.Chiave).AggiornaSottoTabella(riga.ElencoCampi)
                                ' Looks up the screen rectangle of the focused row, falling back
                                ' to the first visible row's rectangle if no match is found.
                                Dim myInfo As RowViewInfoReadOnlyCollection = vg.ViewInfo.RowsViewInfo
                                Dim posizione As Rectangle = myInfo.Item(0).RowRect
                                For Each item As Object In myInfo
                                    If item.Row.Equals(vg.FocusedRow) Then
                                        posizione = item.RowRect
                                        Exit For
                                    End If
                                Next
                                ' Places the popup just under the focused row, converting the
                                ' row's bottom-left corner to screen coordinates.
                                SottoTabelle(riga.Chiave).Contenitore.Show(vg.PointToScreen(New Point(posizione.Left, posizione.Bottom)))
                                SottoTabelle(riga.Chiave).TextEdit1.Focus()
                            End If
                        End If
                    End If
                    If TypeOf cLPadre3 Is CSottoTabella Then
                        Dim riga As CSottoTabella = CType(cLPadre3, CSottoTabella)
                        If SottoTabelle.ContainsKey(riga.Chiave) Then
                            SottoTabelle(riga.Chiave).PreControllo()
                            If SottoTabelle(riga.Chiave).Contenitore.Visible = True Then
                                SottoTabelle(riga.Chiave).Contenitore.Close()
                            Else
                                SottoTabelle(riga.Chiave).ControlloPadre = riga
                                SottoTabelle(riga.Chiave).XtraTabControl1.SelectedTabPage = SottoTabelle(riga.Chiave).XtraTabPage1
                                SottoTabelle(riga.Chiave).AzzeraFiltro(True)
                                SottoTabelle(riga.Chiave).AggiornaSottoTabella(riga.ElencoCampi)
                                ' In a CSottoTabella host the popup is anchored below the
                                ' control's own text box.
                                SottoTabelle(riga.Chiave).Contenitore.Show(riga.TextEdit1.PointToScreen(New Point(0, riga.TextEdit1.Height)))
                                SottoTabelle(riga.Chiave).TextEdit1.Focus()
                            End If
                        End If
                    End If

                    ' For a grid host the popup is only opened: when it is already visible, the
                    ' click leaves it as it is.
                    If TypeOf cLPadre3 Is GridControl Then
                        Dim griglia As GridControl = CType(cLPadre3, GridControl)
                        Dim vista As GridView = CType(griglia.MainView, GridView)
                        Dim bottoneedit As RepositoryItemButtonEdit = CType(vista.FocusedColumn.ColumnEdit, RepositoryItemButtonEdit)
                        Dim myInfo As GridViewInfo = CType(vista.GetViewInfo, GridViewInfo)
                        If SottoTabelle.ContainsKey(CStr(bottoneedit.Tag)) Then
                            SottoTabelle(CStr(bottoneedit.Tag)).PreControllo()
                            ' The grid view's Tag supplies the CTabella that owns the sub-table,
                            ' and the focused DataRow becomes the current row used for the reload.
                            SottoTabelle(CStr(bottoneedit.Tag)).TabellaPadre = CType(vista.Tag, CTabella)
                            If SottoTabelle(CStr(bottoneedit.Tag)).Contenitore.Visible = False Then
                                SottoTabelle(CStr(bottoneedit.Tag)).XtraTabControl1.SelectedTabPage = SottoTabelle(CStr(bottoneedit.Tag)).XtraTabPage1
                                SottoTabelle(CStr(bottoneedit.Tag)).RigaAttuale = vista.GetDataRow(vista.FocusedRowHandle)
                                SottoTabelle(CStr(bottoneedit.Tag)).AzzeraFiltro(True)
                                SottoTabelle(CStr(bottoneedit.Tag)).AggiornaSottoTabella(SottoTabelle(CStr(bottoneedit.Tag)).RigaAttuale)
                                ' The popup is anchored at the bottom-left of the focused cell's
                                ' bounds.
                                Dim posizione As Rectangle = myInfo.GetGridCellInfo(vista.FocusedRowHandle, vista.FocusedColumn).Bounds
                                SottoTabelle(CStr(bottoneedit.Tag)).Contenitore.Show(griglia.PointToScreen(New Point(posizione.Left, posizione.Bottom)))
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Errors are only stored in Errore, so callers must inspect it to learn that the click
            ' failed.
            Errore.CodiceErrore = "E403"
            Errore.MessaggioErrore = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the editor's text is about to change and opens the popup with the typed text
    ''' already in its search box. Only CSottoTabella and grid hosts are handled, and only while the
    ''' popup is hidden. This handler does not set e.Cancel and has no error trap of its own.
    ''' </summary>
    Public Sub CambiamentoRigaSottoTabella(ByVal sender As Object, ByVal e As ChangingEventArgs)

        Dim cLPadre As Object = CType(sender, ButtonEdit).Parent
        If TypeOf cLPadre Is CSottoTabella Then
            Dim riga As CSottoTabella = CType(cLPadre, CSottoTabella)
            ' A locked CSottoTabella ignores typing.
            If riga.Bloccato Then Exit Sub
            If SottoTabelle.ContainsKey(riga.Chiave) Then
                If SottoTabelle(riga.Chiave).Contenitore.Visible = False Then
                    SottoTabelle(riga.Chiave).ControlloPadre = riga
                    SottoTabelle(riga.Chiave).XtraTabControl1.SelectedTabPage = SottoTabelle(riga.Chiave).XtraTabPage1
                    ' Here the data is reloaded before the filter is reset, the reverse of the
                    ' order used when opening by button.
                    SottoTabelle(riga.Chiave).AggiornaSottoTabella(riga.ElencoCampi)
                    SottoTabelle(riga.Chiave).AzzeraFiltro(True)
                    ' The popup's tab control is made as wide as the text box it drops from.
                    SottoTabelle(riga.Chiave).XtraTabControl1.Width = riga.TextEdit1.Width
                    SottoTabelle(riga.Chiave).Contenitore.Show(riga.TextEdit1.PointToScreen(New Point(0, riga.TextEdit1.Height)))
                    SottoTabelle(riga.Chiave).TextEdit1.Focus()
                    ' The pending new value is copied into the popup's search box, then the caret
                    ' is moved to the end so further keystrokes append.
                    CType(SottoTabelle(riga.Chiave).TextEdit1, TextEdit).Text = CStr(e.NewValue)
                    SottoTabelle(riga.Chiave).TextEdit1.Focus()
                    CType(SottoTabelle(riga.Chiave).TextEdit1, TextEdit).SelectionLength = 0
                    CType(SottoTabelle(riga.Chiave).TextEdit1, TextEdit).SelectionStart = Len(CType(SottoTabelle(riga.Chiave).TextEdit1, TextEdit).Text)
                End If

            End If
        End If


        ' The grid path mirrors case 0 of the button handler but without resetting the filter,
        ' then transfers the typed text the same way.
        If TypeOf cLPadre Is GridControl Then
            Dim griglia As GridControl = CType(cLPadre, GridControl)
            Dim vista As GridView = CType(griglia.MainView, GridView)
            Dim bottoneedit As RepositoryItemButtonEdit = CType(vista.FocusedColumn.ColumnEdit, RepositoryItemButtonEdit)
            Dim myInfo As GridViewInfo = CType(vista.GetViewInfo, GridViewInfo)
            If SottoTabelle.ContainsKey(CStr(bottoneedit.Tag)) Then
                If SottoTabelle(CStr(bottoneedit.Tag)).Contenitore.Visible = False Then
                    SottoTabelle(CStr(bottoneedit.Tag)).TabellaPadre = CType(vista.Tag, CTabella)
                    Dim posizione As Rectangle = myInfo.GetGridCellInfo(vista.FocusedRowHandle, vista.FocusedColumn).Bounds
                    SottoTabelle(CStr(bottoneedit.Tag)).XtraTabControl1.SelectedTabPage = SottoTabelle(CStr(bottoneedit.Tag)).XtraTabPage1
                    SottoTabelle(CStr(bottoneedit.Tag)).RigaAttuale = vista.GetDataRow(vista.FocusedRowHandle)

                    SottoTabelle(CStr(bottoneedit.Tag)).AggiornaSottoTabella(SottoTabelle(CStr(bottoneedit.Tag)).RigaAttuale)


                    SottoTabelle(CStr(bottoneedit.Tag)).Contenitore.Show(griglia.PointToScreen(New Point(posizione.Left, posizione.Bottom)))
                    ' The text is set after Show, so the search box already belongs to a visible
                    ' popup when it receives focus.
                    CType(SottoTabelle(CStr(bottoneedit.Tag)).TextEdit1, TextEdit).Text = CStr(e.NewValue)
                    SottoTabelle(CStr(bottoneedit.Tag)).TextEdit1.Focus()
                    CType(SottoTabelle(CStr(bottoneedit.Tag)).TextEdit1, TextEdit).SelectionLength = 0
                    CType(SottoTabelle(CStr(bottoneedit.Tag)).TextEdit1, TextEdit).SelectionStart = Len(CType(SottoTabelle(CStr(bottoneedit.Tag)).TextEdit1, TextEdit).Text)

                End If
            End If
        End If
    End Sub


End Class
