Imports System.IO
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports DevExpress.XtraDiagram.Commands
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Views.Tile
Imports DevExpress.XtraMap.Native
Imports DevExpress.XtraVerticalGrid
Imports System.Windows.Forms
Imports NCalc
Imports Newtonsoft.Json
Imports Zenrerex.ServerDb

Partial Friend Class CDati

#Region "Click integrati"

    ''' <summary>
    ''' click sul file di un campo su griglia
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ClickFile(sender As Object, e As EventArgs)
        Dim V As MouseEventArgs = e
        ' The editor's parent is taken to be the GridControl. The row and column come from the
        ' view's focus, not from the event arguments.
        Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(CType(sender, DevExpress.XtraEditors.ButtonEdit).Parent, DevExpress.XtraGrid.GridControl).MainView
        ' GetDataRow gives Nothing when the focused handle has no DataRow behind it, for example a
        ' group row, and then no menu is built.
        Dim R As DataRow = VG.GetDataRow(VG.FocusedRowHandle)
        If Not IsNothing(R) Then
            ' The column's Tag carries the field description. The file name is in the companion
            ' column file_<NomeCampo>, so a field named Doc reads file_Doc.
            Dim CC As CCampoControllo = VG.FocusedColumn.Tag
            ' A DBNull file name becomes an empty string, so the comparisons with "" below work on
            ' a string. The row's NN column is set to True at the same time.
            If IsDBNull(R("file_" & CC.NomeCampo)) Then R("file_" & CC.NomeCampo) = "" : R("NN") = True
            ' ResettaPopMenu runs before any item is added. Each item below is wired to
            ' PremoBottonePOPDaGriglia, which receives the command string and the view in the
            ' item's array.
            FM.ResettaPopMenu()
            ' Loading and deleting are offered only when NPER accepts the field's Editabile value,
            ' and deleting also needs a stored file name. Opening needs only the name, so a
            ' read-only field with a file still gets OPENFILE.
            If NT.NPER(CC.Editabile) Then
                AddHandler (FM.AggiungiVocePopMenu(NT.TR("LOADFILE"), {"CARICAFILE", VG}, My.Resources.apri22nero, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
                If R("file_" & CC.NomeCampo) <> "" Then
                    AddHandler (FM.AggiungiVocePopMenu(NT.TR("DELETEFILE"), {"CANCELLAFILE", VG}, My.Resources.cestino22nero, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
                End If
            End If
            If R("file_" & CC.NomeCampo) <> "" Then
                AddHandler (FM.AggiungiVocePopMenu(NT.TR("OPENFILE"), {"EDITAFILE", VG}, My.Resources.edita22nero, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
            End If
            ' The popup opens at the cursor, in screen coordinates, only if at least one item was
            ' added. A read-only field with no file shows nothing.
            If FM.BottoniMenuPop.Count > 0 Then
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(Control.MousePosition)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Click sulla firma digitale
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ClickFirma(sender As Object, e As EventArgs)
        ' The pattern matches ClickFile, but the editor is a PictureEdit, and whether a signature
        ' exists is judged by the thumb_ companion column.
        Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(CType(sender, DevExpress.XtraEditors.PictureEdit).Parent, DevExpress.XtraGrid.GridControl).MainView
        Dim CC As CCampoControllo = VG.FocusedColumn.Tag
        Dim R As DataRow = VG.GetDataRow(VG.FocusedRowHandle)
        If Not IsNothing(R) Then
            FM.ResettaPopMenu()
            ' INSERTSIGNATURE is offered only while thumb_ is DBNull, with no editability check.
            ' Once a signature is stored, the menu is empty and no popup appears.
            If IsDBNull(R("thumb_" & CC.NomeCampo)) Then
                AddHandler (FM.AggiungiVocePopMenu(NT.TR("INSERTSIGNATURE"), {"INSERISCIFIRMA", VG}, My.Resources.edita22nero, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
            End If
            If FM.BottoniMenuPop.Count > 0 Then
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(Control.MousePosition)
            End If
        End If
    End Sub


    ''' <summary>
    ''' click sull'immagine di un campo su griglia
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ClickImmagine(sender As Object, e As EventArgs)
        Dim V As MouseEventArgs = e
        Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(CType(sender, DevExpress.XtraEditors.PictureEdit).Parent, DevExpress.XtraGrid.GridControl).MainView
        Dim CC As CCampoControllo = VG.FocusedColumn.Tag
        Dim R As DataRow = VG.GetDataRow(VG.FocusedRowHandle)
        If Not IsNothing(R) Then
            FM.ResettaPopMenu()
            ' Unlike ClickFile, a stored image is detected by a non-DBNull thumb_ column rather
            ' than a non-empty file_ name, and no DBNull value is rewritten.
            If NT.NPER(CC.Editabile) Then
                AddHandler (FM.AggiungiVocePopMenu(NT.TR("LOADIMAGE"), {"CARICAIM", VG}, My.Resources.apri22nero, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
                If Not IsDBNull(R("thumb_" & CC.NomeCampo)) Then
                    AddHandler (FM.AggiungiVocePopMenu(NT.TR("DELETEIMAGE"), {"CANCELLAIM", VG}, My.Resources.cestino22nero, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
                End If
            End If
            ' OPENIMAGE depends only on a stored thumbnail, so it is offered on read-only fields
            ' too.
            If Not IsDBNull(R("thumb_" & CC.NomeCampo)) Then
                AddHandler (FM.AggiungiVocePopMenu(NT.TR("OPENIMAGE"), {"EDITAIM", VG}, My.Resources.edita22nero, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
            End If
            If FM.BottoniMenuPop.Count > 0 Then
                FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                FM.PM.ShowPopup(Control.MousePosition)
            End If
        End If
    End Sub

    ''' <summary>
    ''' click sul pulsante per aprire una url su una griglia
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottoneURL(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        ' The editor shows the cell's value, in a grid as in a card's vertical grid.
        Dim URL As String = CType(sender, DevExpress.XtraEditors.ButtonEdit).Text
        Try
            ' An empty cell does nothing and shows no error.
            If URL = "" Then Exit Sub
            Dim Indirizzo As Uri = Nothing
            If Not Uri.TryCreate(URL, UriKind.Absolute, Indirizzo) Then
                Uri.TryCreate("http://" & URL, UriKind.Absolute, Indirizzo)
            End If
            ' A text that parses to a scheme other than http or https, such as a file: or mailto:
            ' URI, is refused through the same catch path as a parse failure, so the user sees one
            ' kind of error.
            If IsNothing(Indirizzo) OrElse (Indirizzo.Scheme <> Uri.UriSchemeHttp AndAlso Indirizzo.Scheme <> Uri.UriSchemeHttps) Then
                Throw New UriFormatException()
            End If
            ' Process.Start receives the normalized AbsoluteUri, not the raw cell text.
            Process.Start(Indirizzo.AbsoluteUri)
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' click sul pulsante per la posizione geografica su una griglia
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottonePosizioneGeografica(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(CType(sender, DevExpress.XtraEditors.ButtonEdit).Parent, DevExpress.XtraGrid.GridControl).MainView
        Dim R As DataRow = VG.GetDataRow(VG.FocusedRowHandle)
        FM.ResettaPopMenu()
        ' The menu depends on the field and its dat_ companion. If both are empty, only the
        ' REQUESTIGP text entry appears. A field value without dat_ offers RECOVERGPS. Once dat_
        ' holds a value, a PUNTOGPS entry and VISMAPPA are both offered.
        If R("dat_" & VG.FocusedColumn.FieldName) = "" Then
            If R(VG.FocusedColumn.FieldName) = "" Then
                ' AggiungiTestoPopMenu adds an entry with no click handler attached here, so it
                ' only shows the REQUESTIGP text.
                FM.AggiungiTestoPopMenu(NT.TR("REQUESTIGP"), My.Resources.close32, True)
            Else
                ' These items carry the column's Tag as a third array element, after the command
                ' and the view, for PremoBottonePOPDaGriglia.
                AddHandler (FM.AggiungiVocePopMenu(NT.TR("RECOVERGPS"), {"PUNTOGPS", VG, VG.FocusedColumn.Tag}, My.Resources.round32, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
            End If
        Else
            AddHandler (FM.AggiungiVocePopMenu(NT.TR(""), {"PUNTOGPS", VG, VG.FocusedColumn.Tag}, My.Resources.round32, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
            AddHandler (FM.AggiungiVocePopMenu(NT.TR("VIEWONMAP"), {"VISMAPPA", VG, VG.FocusedColumn.Tag}, My.Resources.world32, True)).ItemClick, AddressOf PremoBottonePOPDaGriglia
        End If
        If FM.BottoniMenuPop.Count > 0 Then
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
            FM.PM.ShowPopup(Control.MousePosition)
        End If
    End Sub

    ''' <summary>
    ''' click sul pulsante per inviare un numero di telefono
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottoneInvioTelefono(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(CType(sender, DevExpress.XtraEditors.ButtonEdit).Parent, DevExpress.XtraGrid.GridControl).MainView
        Dim Phone As String = VG.GetDataRow(VG.FocusedRowHandle).Item(VG.FocusedColumn.FieldName)
        ' Process.Start gets a tel: URI, which is left to whatever the system associates with that
        ' scheme. Any exception is dropped without a message, unlike BottoneURL, which shows its
        ' error.
        Try
            If Phone <> "" Then
                Process.Start("tel:" & Phone)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' click sul pulsante per inviare un messaggio da una griglia
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottoneInvioMail(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        ' In a card's vertical grid the address is a field of the card.
        Dim RigaCard As CRigaVerticale = TryCast(TryCast(CType(sender, DevExpress.XtraEditors.ButtonEdit).Parent, VGridControl)?.FocusedRow?.Tag, CRigaVerticale)
        ' RigaCard is Nothing when the parent is not a VGridControl, no row is focused, or the
        ' row's Tag is not a CRigaVerticale. In that case the grid path below is taken.
        If Not IsNothing(RigaCard) Then
            ' Errore is filled by the NT call when it returns False, and its message is then
            ' shown.
            If Not NT.InviaEmailBaseDaDettaglio(RigaCard.Dettaglio.NomeTabella, CType(sender, DevExpress.XtraEditors.ButtonEdit).Text, RigaCard.Dettaglio, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            ' The early exit keeps the card path from reaching the grid path below, which casts
            ' the parent to GridControl, and a VGridControl is not one.
            Exit Sub
        End If
        Dim GC As DevExpress.XtraGrid.GridControl = CType(CType(sender, DevExpress.XtraEditors.ButtonEdit).Parent, DevExpress.XtraGrid.GridControl)
        Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = GC.MainView
        Dim R As DataRow = VG.GetDataRow(VG.FocusedRowHandle)
        Dim Destinatario As String = R(VG.FocusedColumn.FieldName)
        ' The table name comes from the grid's DataSource, which must be a DataTable for this cast
        ' to succeed. The focused cell's value is the recipient.
        If Not NT.InviaEmailBaseDaRiga(CType(GC.DataSource, DataTable).TableName, Destinatario, R, Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
    End Sub


    ''' <summary>
    ''' Premuto il pulsante per le azioni di un campo pulsante
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottoneSceltaPulsante(ByVal sender As Object, ByVal e As EventArgs)
        ' Only a HyperLinkEdit inside a VGridControl is handled. In any other parent, the press
        ' does nothing.
        Dim V As Object = CType(sender, DevExpress.XtraEditors.HyperLinkEdit).Parent
        If TypeOf (V) Is VGridControl Then
            Dim R As CRigaVerticale = CType(CType(V, VGridControl).FocusedRow.Tag, CRigaVerticale)
            ' The focused row's Tag supplies both the detail record and the field for
            ' NT.PulsanteAzioniPulsante.
            NT.PulsanteAzioniPulsante(R.Dettaglio, R.Campo)
        End If
    End Sub


    ''' <summary>
    ''' click sul pulsante per aprire l'albero del campo risultato
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottoneSceltaAlbero(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        ' The editor's parent decides which of three independent branches runs: a card's
        ' VGridControl, a CAlbero control or a GridControl. Each branch looks up a tree box in
        ' BoxAlbero and does nothing when the key is missing.
        Dim V As Object = CType(sender, DevExpress.XtraEditors.ButtonEdit).Parent
        If TypeOf (V) Is VGridControl Then
            Dim R As CRigaVerticale = CType(CType(V, VGridControl).FocusedRow.Tag, CRigaVerticale)
            If BoxAlbero.ContainsKey(R.Chiave) Then
                ' ControlloPadre is set before the visibility test, so even a press that closes
                ' the box points it at this row.
                BoxAlbero.Item(R.Chiave).ControlloPadre = R
                ' A second press while the box is open closes it, which makes the button a toggle.
                If BoxAlbero.Item(R.Chiave).Contenitore.Visible Then
                    BoxAlbero.Item(R.Chiave).Contenitore.Close()
                Else
                    ' Before the box is shown, the tree selects the node whose GGUID is stored in
                    ' the gguid_<field> entry of the row's field list.
                    BoxAlbero.Item(R.Chiave).SelezionaGGUID(R.ElencoCampi.Item("gguid_" & R.Campo.NomeCampo).ValoreCampo)
                    Dim GC As VGridControl = CType(V, VGridControl)
                    ' The focused row's rectangle is searched among the rows currently laid out.
                    ' If it is not found, the first row's rectangle is used. The box opens under
                    ' the row's bottom-left corner, converted to screen coordinates.
                    Dim RR As DevExpress.XtraVerticalGrid.ViewInfo.RowViewInfoReadOnlyCollection = GC.ViewInfo.RowsViewInfo
                    Dim RR2 As Rectangle = RR.Item(0).RowRect
                    For Each hData As Object In RR
                        If hData.Row.Equals(GC.FocusedRow) Then RR2 = hData.RowRect : Exit For
                    Next
                    BoxAlbero.Item(R.Chiave).Contenitore.Show(GC.PointToScreen(New Point(RR2.Left, RR2.Bottom)))
                End If
            End If
        End If
        If TypeOf (V) Is CAlbero Then
            Dim R As CAlbero = CType(V, CAlbero)
            If BoxAlbero.ContainsKey(R.Chiave) Then
                BoxAlbero.Item(R.Chiave).ControlloPadre = R
                If BoxAlbero.Item(R.Chiave).Contenitore.Visible Then
                    BoxAlbero.Item(R.Chiave).Contenitore.Close()
                Else
                    BoxAlbero.Item(R.Chiave).SelezionaGGUID(R.ElencoCampi.Item("gguid_" & R.Campo.NomeCampo).ValoreCampo)
                    ' The panel takes the text editor's width only when that width is at least
                    ' 350. A 420-pixel editor gives a 420-pixel panel, while a 300-pixel one
                    ' leaves the panel as designed.
                    If R.TextEdit1.Width >= 350 Then BoxAlbero.Item(R.Chiave).TableLayoutPanel1.Width = R.TextEdit1.Width
                    BoxAlbero.Item(R.Chiave).Contenitore.Show(R.TextEdit1.PointToScreen(New Point(0, R.TextEdit1.Height)))
                End If
            End If
        End If
        ' In the grid, the box key is the column editor's Tag, and TabellaPadre is set to the
        ' view's Tag on every press. Unlike the other branches, a visible box is left open rather
        ' than closed.
        If TypeOf (V) Is DevExpress.XtraGrid.GridControl Then
            Dim GC As DevExpress.XtraGrid.GridControl = CType(V, DevExpress.XtraGrid.GridControl)
            Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(GC.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
            Dim C As RepositoryItemButtonEdit = VG.FocusedColumn.ColumnEdit
            Dim hi As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo = CType(VG.GetViewInfo, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo)
            If BoxAlbero.ContainsKey(C.Tag) Then
                BoxAlbero.Item(C.Tag).TabellaPadre = VG.Tag
                If Not BoxAlbero.Item(C.Tag).Contenitore.Visible Then
                    Dim R As DataRow = VG.GetDataRow(VG.FocusedRowHandle)
                    ' With no data row focused, the box still opens, but no node is selected and
                    ' RigaAttuale keeps its previous value.
                    If Not IsNothing(R) Then
                        BoxAlbero.Item(C.Tag).SelezionaGGUID(R.Item("gguid_" & VG.FocusedColumn.FieldName))
                        BoxAlbero.Item(C.Tag).RigaAttuale = R
                    End If
                    ' Cell bounds are in grid client coordinates, so PointToScreen places the box
                    ' just under the cell.
                    Dim r2 As Rectangle = hi.GetGridCellInfo(VG.FocusedRowHandle, VG.FocusedColumn).Bounds
                    BoxAlbero.Item(C.Tag).Contenitore.Show(GC.PointToScreen(New Point(r2.Left, r2.Bottom)))
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' click sul pulsante per aprire una data
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottoneSceltaData(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        ' The key scheme is the same as in BottoneSceltaAlbero, but with BoxData. The vertical
        ' grid uses the row's Chiave, and the grid uses the column editor's Tag.
        Dim V As DevExpress.XtraEditors.ButtonEdit = CType(sender, DevExpress.XtraEditors.ButtonEdit)
        If TypeOf (V.Parent) Is VGridControl Then
            Dim GC As VGridControl = CType(V.Parent, VGridControl)
            Dim R As CRigaVerticale = CType(GC.FocusedRow.Tag, CRigaVerticale)
            If BoxData.ContainsKey(R.Chiave) Then
                ' Here ControlloPadre is set only when the box opens. A press while the box is
                ' visible hides it by setting Visible to False instead of calling Close.
                If Not BoxData.Item(R.Chiave).Contenitore.Visible Then
                    BoxData.Item(R.Chiave).ControlloPadre = R
                    Dim RR As DevExpress.XtraVerticalGrid.ViewInfo.RowViewInfoReadOnlyCollection = GC.ViewInfo.RowsViewInfo
                    Dim RR2 As Rectangle = RR.Item(0).RowRect
                    For Each hData As Object In RR
                        If hData.Row.Equals(GC.FocusedRow) Then RR2 = hData.RowRect : Exit For
                    Next
                    BoxData.Item(R.Chiave).Contenitore.Show(GC.PointToScreen(New Point(RR2.Left, RR2.Bottom)))
                Else
                    BoxData.Item(R.Chiave).Contenitore.Visible = False
                End If
            End If
        End If
        If TypeOf (V.Parent) Is DevExpress.XtraGrid.GridControl Then
            Dim GC As DevExpress.XtraGrid.GridControl = CType(V.Parent, DevExpress.XtraGrid.GridControl)
            Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(GC.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
            Dim C As RepositoryItemButtonEdit = VG.FocusedColumn.ColumnEdit
            Dim hi As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo = CType(VG.GetViewInfo, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo)
            If BoxData.ContainsKey(C.Tag) Then
                If Not BoxData.Item(C.Tag).Contenitore.Visible Then
                    ' TabellaPadre and RigaAttuale are set only when the box opens. RigaAttuale
                    ' may be Nothing if the focused handle has no data row.
                    BoxData.Item(C.Tag).TabellaPadre = VG.Tag
                    BoxData.Item(C.Tag).RigaAttuale = VG.GetDataRow(VG.FocusedRowHandle)
                    Dim r As Rectangle = hi.GetGridCellInfo(VG.FocusedRowHandle, VG.FocusedColumn).Bounds
                    BoxData.Item(C.Tag).Contenitore.Show(GC.PointToScreen(New Point(r.Left, r.Bottom)))
                Else
                    BoxData.Item(C.Tag).Contenitore.Visible = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' click sul pulsante per le note di riga
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub BottoneRigaNote(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        Dim V As Object = CType(sender, DevExpress.XtraEditors.ButtonEdit).Parent
        ' Only grid cells are handled. A ButtonEdit in any other parent ignores the press.
        If TypeOf V Is DevExpress.XtraGrid.GridControl Then
            Dim GC As DevExpress.XtraGrid.GridControl = CType(V, DevExpress.XtraGrid.GridControl)
            Dim VG As DevExpress.XtraGrid.Views.Grid.GridView = CType(GC.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
            Dim C As RepositoryItemButtonEdit = VG.FocusedColumn.ColumnEdit
            Dim hi As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo = CType(VG.GetViewInfo, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo)
            ' The open editor is closed and its value posted first, so the row value read for the
            ' memo reflects the last edit.
            VG.CloseEditor()
            VG.PostEditor()
            ' A new note box and its drop-down host are built on every press, unlike the cached
            ' boxes in BoxAlbero and BoxData. The box is given the view as VistaGriglia.
            Dim BN As New CBoxNote
            Dim T As New ToolStripDropDown
            BN.Contenitore = T
            ' The panel matches the column's width, so a 180-pixel column gives a 180-pixel note
            ' panel.
            BN.TableLayoutPanel1.Width = VG.FocusedColumn.Width
            BN.VistaGriglia = VG
            Dim H As New ToolStripControlHost(BN)
            T.Items.Add(H)
            ' The text comes from the column named by the column Tag, read as a CCampo, rather
            ' than from FieldName.
            BN.MemoEdit1.Text = VG.GetDataRow(VG.FocusedRowHandle).Item(CType(VG.FocusedColumn.Tag, CCampo).NomeCampo)
            Dim r As Rectangle = hi.GetGridCellInfo(VG.FocusedRowHandle, VG.FocusedColumn).Bounds
            BN.Contenitore.Show(GC.PointToScreen(New Point(r.Left, r.Bottom)))
            ' Focus moves to the memo after Show, so typing goes straight into it.
            BN.MemoEdit1.Focus()
        End If
    End Sub

#End Region

End Class
