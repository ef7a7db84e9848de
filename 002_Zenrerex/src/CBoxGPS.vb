' Shows a drop-down list of geocoded addresses and copies the one the user clicks into whatever
' opened it. Elenco turns a JArray of results into a table of address, JSON position, latitude and
' longitude for the grid. Mouse handlers keep HotTrackRow current so RowCellStyle can highlight
' the row under the pointer. A left click writes the chosen row either into the fields of
' ControlloPadre or into the focused row of VistaGrigliaPadre when TabellaPadre is set, or both,
' then closes Contenitore, so the caller must set Contenitore and at least one target before the
' list is clicked.
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports Newtonsoft.Json.Linq

Friend Class CBoxGPS
    ''' <summary>
    ''' Drop-down hosting this control; MouseDown closes it after a successful pick, so it must be
    ''' assigned before any row is clicked.
    ''' </summary>
    Public Contenitore As ToolStripDropDown = Nothing
    ''' <summary>
    ''' Integer.MinValue is the "no hot row" marker; HotTrackRow shows the hand cursor only for
    ''' handles of zero or more.
    ''' </summary>
    Private HotTrackRowValue As Integer = Integer.MinValue
    ''' <summary>
    ''' When set, a click copies the selection into this control's field and its dat_, lat_ and lng_
    ''' companion fields.
    ''' </summary>
    Private _ControlloPadre As CPosizioneGeografica = Nothing
    Public Property ControlloPadre As CPosizioneGeografica
        Get
            Return _ControlloPadre
        End Get
        Set(value As CPosizioneGeografica)
            _ControlloPadre = value
        End Set
    End Property
    ''' <summary>
    ''' Read only when TabellaPadre is set: its focused column and focused row receive the
    ''' selection, so the two must be assigned together.
    ''' </summary>
    Private _VistaGrigliaPadre As GridView
    Public Property VistaGrigliaPadre() As GridView
        Get
            Return _VistaGrigliaPadre
        End Get
        Set(value As GridView)
            _VistaGrigliaPadre = value
        End Set
    End Property
    Private _Dettaglio As IDettaglio = Nothing
    Public Property Dettaglio As IDettaglio
        Get
            Return _Dettaglio
        End Get
        Set(value As IDettaglio)
            _Dettaglio = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        'La chiamata è richiesta da Progettazione Windows Form.
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        TableLayoutPanel1.Left = 0
        TableLayoutPanel1.Top = 0
        Width = TableLayoutPanel1.Width
        Height = TableLayoutPanel1.Height
        Griglia.LookAndFeel.SkinName = MMain.SkinTabella
        BackColor = MMain.NT.ColoreSfondoFinestre
        TableLayoutPanel1.BackColor = MMain.NT.ColoreSfondoFinestre

        GridColumn1.Caption = NT.TR("SELECTADDRESS")

    End Sub

    Private _TabellaPadre As CTabella = Nothing
    Public Property TabellaPadre As CTabella
        Get
            Return _TabellaPadre
        End Get
        Set(value As CTabella)
            _TabellaPadre = value
        End Set
    End Property

    ''' <summary>
    ''' Each element must be an object with "formatted" and "location.lat/lng"; for
    ''' {"formatted":"Via Roma 1","location":{"lat":45.1,"lng":9.2}} the row gets indirizzo "Via
    ''' Roma 1", posizione {"lat":45.1,"lng":9.2}, lat 45.1 and lng 9.2. An empty array gives an
    ''' empty grid.
    ''' </summary>
    Public WriteOnly Property Elenco As JArray
        Set(value As JArray)
            Dim dt As New DataTable
            Dim dc As DataColumn
            dc = New DataColumn
            dc.ColumnName = "indirizzo"
            dc.DataType = Type.GetType("System.String")
            dt.Columns.Add(dc)
            dc = New DataColumn
            dc.ColumnName = "posizione"
            dc.DataType = Type.GetType("System.String")
            dt.Columns.Add(dc)
            dc = New DataColumn
            dc.ColumnName = "lat"
            dc.DataType = Type.GetType("System.Double")
            dt.Columns.Add(dc)
            dc = New DataColumn
            dc.ColumnName = "lng"
            dc.DataType = Type.GetType("System.Double")
            dt.Columns.Add(dc)
            Dim o As JObject
            ' Each element is cast to JObject, so an element that is not an object throws here.
            For Each o In value
                Dim dr As DataRow = dt.NewRow
                dr("indirizzo") = o.Item("formatted").ToString
                ' posizione keeps the coordinates as JSON text for the dat_ field, while lat and
                ' lng keep numeric copies for their own fields.
                Dim p As New Dictionary(Of String, Object)
                p.Add("lat", o.Item("location")("lat"))
                p.Add("lng", o.Item("location")("lng"))
                dr("posizione") = Newtonsoft.Json.JsonConvert.SerializeObject(p)
                dr("lat") = o.Item("location")("lat").ToObject(Of Double)
                dr("lng") = o.Item("location")("lng").ToObject(Of Double)
                dt.Rows.Add(dr)
            Next
            ' Assigning a new table replaces any list shown before.
            Griglia.DataSource = dt
        End Set
    End Property

    ''' <summary>
    ''' Leaving the grid clears the highlight and restores the default cursor.
    ''' </summary>
    Private Sub VistaGriglia_MouseLeave(sender As Object, e As EventArgs) Handles VistaGriglia.MouseLeave
        HotTrackRow = Integer.MinValue
    End Sub

    ''' <summary>
    ''' Only data cells count as hot; headers, empty space and other areas clear the highlight.
    ''' </summary>
    Private Sub VistaGriglia_MouseMove(sender As Object, e As MouseEventArgs) Handles VistaGriglia.MouseMove
        Dim hi As GridHitInfo = DirectCast(sender, GridView).CalcHitInfo(New Point(e.X, e.Y))
        If hi.InRowCell Then
            HotTrackRow = hi.RowHandle
        Else
            HotTrackRow = Integer.MinValue
        End If
        hi = Nothing
    End Sub
    ''' <summary>
    ''' The filter row gets its own colour and exits first, so it is never shown as hot.
    ''' </summary>
    Private Sub VistaGriglia_RowCellStyle(sender As Object, e As RowCellStyleEventArgs) Handles VistaGriglia.RowCellStyle
        If VistaGriglia.IsFilterRow(e.RowHandle) Then
            e.Appearance.BackColor = MMain.NT.ColoreFiltro
            Exit Sub
        End If
        If e.RowHandle = HotTrackRow Then
            e.Appearance.BackColor = MMain.NT.ColoreFocusSfondoRiga
        End If
    End Sub
    ''' <summary>
    ''' The setter acts only on a change, so moving within one row repaints nothing; it refreshes
    ''' the old row to drop its highlight and the new row to gain it, and any error while setting
    ''' the cursor is ignored.
    ''' </summary>
    Private Property HotTrackRow() As Integer
        Get
            Return HotTrackRowValue
        End Get
        Set(value As Integer)
            If HotTrackRowValue <> value Then
                Dim rigaPrecedente As Integer = HotTrackRowValue
                HotTrackRowValue = value
                VistaGriglia.RefreshRow(rigaPrecedente)
                VistaGriglia.RefreshRow(HotTrackRowValue)
                Try
                    If HotTrackRowValue >= 0 Then
                        Griglia.Cursor = Cursors.Hand
                    Else
                        Griglia.Cursor = Cursors.Default
                    End If
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only a left click on a data cell selects; the filter row and rows with no DataRow are
    ''' ignored.
    ''' </summary>
    Private Sub VistaGriglia_MouseDown(sender As Object, e As MouseEventArgs) Handles VistaGriglia.MouseDown
        Dim hi As GridHitInfo = DirectCast(sender, GridView).CalcHitInfo(New Point(e.X, e.Y))
        If hi.InRowCell Then
            If VistaGriglia.IsFilterRow(hi.RowHandle) Then
                Exit Sub
            End If
            If e.Button = MouseButtons.Left Then
                Dim dr As System.Data.DataRow = VistaGriglia.GetDataRow(hi.RowHandle)
                If IsNothing(dr) Then
                    Exit Sub
                End If
                Dim campo As CDati.CCampoControllo
                ' Companion fields are named by prefixing the field name, e.g. field "sede" uses
                ' dat_sede, lat_sede and lng_sede.
                If Not IsNothing(_ControlloPadre) Then
                    _ControlloPadre.ValoreCampo(False) = dr("indirizzo")
                    _ControlloPadre.ElencoCampi(_ControlloPadre.Campo.NomeCampo).ValoreCampo = dr("indirizzo")
                    campo = _ControlloPadre.ElencoCampi("dat_" & _ControlloPadre.Campo.NomeCampo)
                    campo.ValoreCampo = dr("posizione")
                    campo = _ControlloPadre.ElencoCampi("lat_" & _ControlloPadre.Campo.NomeCampo)
                    campo.ValoreCampo = dr("lat")
                    campo = _ControlloPadre.ElencoCampi("lng_" & _ControlloPadre.Campo.NomeCampo)
                    campo.ValoreCampo = dr("lng")
                    ' A record with a non-empty gguid is written to the database at once;
                    ' otherwise the values stay only in the fields.
                    If _ControlloPadre.ElencoCampi("gguid").ValoreCampo <> "" Then
                        ' The UPDATE sets tid, ut, the address, lat_, lng_ and dat_ for the row
                        ' matching gguid; if it fails the error is shown and the method returns
                        ' before the confirmation, leaving the drop-down open.
                        Dim cSQL As String = "UPDATE " & _ControlloPadre.Campo.NomeTabella & " SET tid=" & NT.NTID & ","
                        cSQL &= "ut='" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                        cSQL &= _ControlloPadre.Campo.NomeCampo & "='" & MMain.NT.CONVAP(_ControlloPadre.ElencoCampi(_ControlloPadre.Campo.NomeCampo).ValoreCampo) & "',"
                        cSQL &= "lat_" & _ControlloPadre.Campo.NomeCampo & "=" & NT.CONVI(_ControlloPadre.ElencoCampi("lat_" & _ControlloPadre.Campo.NomeCampo).ValoreCampo) & ","
                        cSQL &= "lng_" & _ControlloPadre.Campo.NomeCampo & "=" & NT.CONVI(_ControlloPadre.ElencoCampi("lng_" & _ControlloPadre.Campo.NomeCampo).ValoreCampo) & ","
                        cSQL &= "dat_" & _ControlloPadre.Campo.NomeCampo & "='" & MMain.NT.CONVAP(_ControlloPadre.ElencoCampi("dat_" & _ControlloPadre.Campo.NomeCampo).ValoreCampo) & "' WHERE gguid='" & MMain.NT.CONVAP(_ControlloPadre.ElencoCampi("gguid").ValoreCampo.ToString) & "'"
                        If Not NT.Sistema.EseguiSQL(cSQL, MMain.Errore, "243") Then
                            FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    End If
                End If
                If Not IsNothing(_TabellaPadre) Then
                    ' The focused column's editor must be a RepositoryItemButtonEdit, or this cast
                    ' throws.
                    Dim tipotesto As DevExpress.XtraEditors.Controls.TextEditStyles = CType(CType(_VistaGrigliaPadre.FocusedColumn.ColumnEdit, RepositoryItemButtonEdit).TextEditStyle, TextEditStyles)
                    Dim campopadre As CDati.CCampo = _VistaGrigliaPadre.FocusedColumn.Tag
                    Dim drp As DataRow = _VistaGrigliaPadre.GetDataRow(_VistaGrigliaPadre.FocusedRowHandle)
                    drp(campopadre.NomeCampo) = dr("indirizzo")
                    drp("lat_" & campopadre.NomeCampo) = dr("lat")
                    drp("lng_" & campopadre.NomeCampo) = dr("lng")
                    drp("dat_" & campopadre.NomeCampo) = dr("posizione")
                    ' With the text editor hidden the row is saved straight to the database by its
                    ' gguid; otherwise the row is only flagged in NN and saving is left to the
                    ' table.
                    If tipotesto = (DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor) Then
                        Dim cSQL As String = "UPDATE " & campopadre.NomeTabella & " SET tid=" & NT.NTID & ","
                        cSQL &= "ut='" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                        cSQL &= campopadre.NomeCampo & "='" & MMain.NT.CONVAP(drp(campopadre.NomeCampo)) & "',"
                        cSQL &= "lat_" & campopadre.NomeCampo & "=" & NT.CONVI(drp("lat_" & campopadre.NomeCampo)) & ","
                        cSQL &= "lng_" & campopadre.NomeCampo & "=" & NT.CONVI(drp("lng_" & campopadre.NomeCampo)) & ","
                        cSQL &= "dat_" & campopadre.NomeCampo & "='" & MMain.NT.CONVAP(drp("dat_" & campopadre.NomeCampo)) & "' WHERE gguid='" & MMain.NT.CONVAP(drp("gguid").ToString) & "'"
                        If Not NT.Sistema.EseguiSQL(cSQL, MMain.Errore, "244") Then
                            FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                            Exit Sub
                        End If
                    Else
                        drp("NN") = True
                    End If
                    ' Repaints the parent row so the new address and coordinates show at once.
                    VistaGrigliaPadre.RefreshRow(_VistaGrigliaPadre.FocusedRowHandle)
                End If

                ' Reached only when no database write failed; the confirmation is shown and then
                ' the drop-down closes.
                MMain.FM.VisualizzaConferma("Punto GPS acquisito")
                Contenitore.Close()
            End If
        End If
        hi = Nothing

    End Sub
End Class
