''' <summary>
''' Pairs a grid of root trees with a tree view that shows the tree of whichever grid row has focus.
''' CaricaAlberi sets up the grid and fills it with so_trees rows where eli=0 and root=1, ordered by
''' ind. Each focus change goes through FocusRiga, which loads the focused tree by its gguid or
''' clears the view. The grid's Add button inserts a new root row and reloads the grid. The Delete
''' button checks that no fieldtype 22 field uses the tree, then deletes the tree's whole subtree,
''' gathered by GGUIDAlbero. Renaming a root node in the tree view copies the new name back to its
''' grid row.
''' </summary>
Friend Class CEditorAlberi
    Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        Me.BackColor = NT.ColoreSfondo
        TableLayoutPanel1.BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo

    End Sub

    Public Sub FocusRiga(ByVal Riga As Data.DataRow)

        ' Nothing arrives when the grid has no focused row, for example after the last tree is
        ' deleted, so the view is emptied instead of keeping a stale tree.
        If IsNothing(Riga) Then

            CsAlbero1.Albero.Nodes.Clear()

            Exit Sub

        End If

        If Not CsAlbero1.CaricaAlbero(Riga("gguid"), Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If

    End Sub

    Private Sub CTabella1_CambioFocusRiga(Sender As CTabella, Riga As DataRow) Handles CTabella1.CambioFocusRiga

        FocusRiga(Riga)

    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto

        Select Case Verbo

            Case "AGGIUNGI"

                ' A blank answer stops here, so no row with an empty name is inserted.
                Dim pippo As String = NT.CINPUT(NT.TR("INSERTNEWNAMETREE"), "", False)

                If pippo = "" Then Exit Sub

                ' The name check ignores case, so "Pine" clashes with "PINE". Rows in the Deleted
                ' state are skipped because reading their fields throws.
                For Each doutv In CTabella1.TabellaDati.Rows
                    Dim riga As DataRow = doutv
                    If riga.RowState <> Data.DataRowState.Deleted Then
                        If UCase(riga("nodename")) = UCase(pippo) Then
                            FM.VisualizzaErrore(NT.TR("ALREADYEXISTTREE"))
                            Exit Sub
                        End If
                    End If

                Next

                Dim SQL_INSERT As String

                ' Each column is appended with a trailing comma, and Mid then drops the last
                ' character, so "...dsq2," becomes "...dsq2)". The VALUES list is closed the same
                ' way, turning its final "0," into "0)".
                SQL_INSERT = "INSERT INTO so_trees ("
                SQL_INSERT &= "gguid,"
                SQL_INSERT &= "tid,"
                SQL_INSERT &= "eli,"
                SQL_INSERT &= "arc,"
                SQL_INSERT &= "ut,"
                SQL_INSERT &= "uta,"
                SQL_INSERT &= "exp,"
                SQL_INSERT &= "gguidp,"
                SQL_INSERT &= "ind,"
                SQL_INSERT &= "nodename,"
                SQL_INSERT &= "root,"
                SQL_INSERT &= "utc,"
                SQL_INSERT &= "tidc,"
                SQL_INSERT &= "tap,"
                SQL_INSERT &= "dsp,"
                SQL_INSERT &= "dsc,"
                SQL_INSERT &= "dsq1,"
                SQL_INSERT &= "dsq2,"
                SQL_INSERT = Mid(SQL_INSERT, 1, Len(SQL_INSERT) - 1) & ")"

                ' The 18 values follow the 18 columns in order. The new row gets eli 0 and root 1,
                ' which are exactly what the reload query selects, so the row appears in the grid.
                SQL_INSERT &= " VALUES('" & Guid.NewGuid.ToString & "',"
                SQL_INSERT &= NT.NTID() & ","
                SQL_INSERT &= "0,"
                SQL_INSERT &= "0,"
                SQL_INSERT &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                SQL_INSERT &= "'" & NT.Sistema.IDUtente & "',"
                SQL_INSERT &= "'',"
                SQL_INSERT &= "'',"
                SQL_INSERT &= DB.RecuperaIND("so_trees", NT.Sistema) & ","
                SQL_INSERT &= "'" & NT.CONVAP(pippo) & "',"
                SQL_INSERT &= "1,"
                SQL_INSERT &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                SQL_INSERT &= NT.NTID() & ","
                SQL_INSERT &= "'',"
                SQL_INSERT &= "'',"
                SQL_INSERT &= "'',"
                SQL_INSERT &= "0,"
                SQL_INSERT &= "0,"
                SQL_INSERT = Mid(SQL_INSERT, 1, Len(SQL_INSERT) - 1) & ")"

                If Not NT.Sistema.EseguiSQL(SQL_INSERT, Errore, "266", False) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' The whole table is reloaded rather than one row appended, so the new tree takes
                ' its place in ind order.
                Dim p_dt As DataTable = NT.Sistema.Tabella("SELECT * FROM so_trees WHERE eli=0 AND root=1 ORDER BY ind")

                CTabella1.TabellaDati = p_dt

            Case "ELIMINA"

                ' Closing and posting the editor commits any pending cell edit before the focused
                ' row is read.
                CTabella1.VistaGriglia.CloseEditor()
                CTabella1.VistaGriglia.PostEditor()
                Dim rigadasel As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)

                If IsNothing(rigadasel) Then

                    FM.VisualizzaErrore(NT.TR("SELECTTREETODELETE"))

                    Exit Sub

                End If

                'verifica che non sia utilizzato in potion field
                Dim DT_FIELD As DataTable = NT.Sistema.Tabella("SELECT param FROM so_fields WHERE fieldtype=22")

                ' Each param is parsed as a JSON object. A null result is skipped, and a TREE
                ' entry equal to this tree's gguid blocks the deletion.
                For Each row As DataRow In DT_FIELD.Rows

                    Dim config As Dictionary(Of String, Object)
                    config = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(row("param"))

                    If IsNothing(config) Then

                    ElseIf config.ContainsKey("TREE") Then
                        If config.Item("TREE") = rigadasel.Item("gguid") Then
                            FM.VisualizzaErrore(NT.TR("IMPODELETETREEINSFIELD"))
                            Exit Sub
                        End If
                    End If

                Next


                ' Declining the confirmation stops before any row is deleted.
                If NT.CBOX(NT.TR("CONFIRMDELETETREE") & " (" & rigadasel("nodename") & ")", FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Exit Sub

                Dim LGUID As New List(Of String)

                ' Gathers the root gguid and then every descendant gguid.
                GGUIDAlbero(rigadasel("gguid"), LGUID)

                For Each item In LGUID

                    ' Rows are deleted one at a time. If a deletion fails, the rows already
                    ' deleted stay deleted, and the grid row is not removed.
                    If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_trees", item, Errore) Then

                        FM.VisualizzaErrore(Errore.MessaggioErrore)

                        Exit Sub

                    End If

                Next

                ' Rows.Remove drops the row from the table outright, not just marking it Deleted.
                ' The tree view is then refreshed for whatever row the grid focuses next, or
                ' cleared if there is none.
                CTabella1.VistaGriglia.BeginDataUpdate()

                CTabella1.TabellaDati.Rows.Remove(rigadasel)

                CTabella1.VistaGriglia.EndDataUpdate()

                FocusRiga(CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle))

        End Select

    End Sub

    ''' <summary>
    ''' Depth-first recursion: the method adds the given gguid, then recurses into each row whose
    ''' gguidp matches it. For example, root A with child B, where B has child C, gives [A, B, C].
    ''' </summary>
    Public Sub GGUIDAlbero(GGUIDRoot As String, ByRef Lista As List(Of String))

        Lista.Add(GGUIDRoot)

        Dim DT As DataTable = NT.Sistema.Tabella("SELECT gguid FROM so_trees WHERE gguidp='" & GGUIDRoot & "'")

        For Each roww In DT.Rows

            Dim row As DataRow = roww

            GGUIDAlbero(row("gguid"), Lista)

        Next

    End Sub

    ''' <summary>
    ''' Sets up the grid with column moving, resizing, filtering and sorting turned off, the up and
    ''' down buttons hidden, and add and delete enabled, then loads the root trees. Any exception is
    ''' reported as code E184 with False returned.
    ''' </summary>
    Public Function CaricaAlberi(ByRef errore As CPocketSell.CErrore) As Boolean

        Try
            CTabella1.VistaGriglia.Columns.Clear()

            CTabella1.VistaGriglia.OptionsCustomization.AllowColumnMoving = False
            CTabella1.VistaGriglia.OptionsCustomization.AllowColumnResizing = False
            CTabella1.VistaGriglia.OptionsCustomization.AllowFilter = False
            CTabella1.VistaGriglia.OptionsCustomization.AllowSort = False

            CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
            CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False

            CTabella1.EvidenziaSelezione = True

            CTabella1(CTabella.TipoBottone.Aggiungi) = True
            CTabella1(CTabella.TipoBottone.Elimina) = True
            CTabella1.VisualizzaBottoniSettaggi = True


            CTabella1.VisualizzaBottoneTabella = False
            CTabella1.VisualizzaBottoneGuida = True

            ' Adds a single nodename column 150 wide. If adding it fails, the function returns
            ' False before any data is loaded.
            If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "nodename", NT.TR("TREE"), 150, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)) Then Return False

            Dim p_dt As DataTable = NT.Sistema.Tabella("SELECT * FROM so_trees WHERE eli=0 AND root=1 ORDER BY ind")

            CTabella1.TabellaDati = p_dt

        Catch ex As Exception
            errore.CodiceErrore = "E184"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Finds the first non-deleted row whose nodename exactly equals the old name (this match is
    ''' case-sensitive, unlike the Add check) and stores the node's first column value there. Exit
    ''' For stops at that first match.
    ''' </summary>
    Private Sub CsAlbero1_RinominatoNodoRadice(Senderd As Object, ValoreOLD As String, Nodo As DevExpress.XtraTreeList.Nodes.TreeListNode) Handles CsAlbero1.RinominatoNodoRadice

        CTabella1.VistaGriglia.BeginDataUpdate()

        For Each doutv As DataRow In CTabella1.TabellaDati.Rows

            Dim riga As DataRow = doutv

            If Not riga.RowState = DataRowState.Deleted Then

                If riga("nodename") = ValoreOLD Then

                    riga("nodename") = Nodo.GetValue(0)

                    Exit For

                End If

            End If

        Next

        CTabella1.VistaGriglia.EndDataUpdate()

    End Sub

    Private Sub CTabella1_PremutoGuida(sender As Object) Handles CTabella1.PremutoGuida

        ' Opens the guide for the "tree" key and shows the error message if that fails.
        If Not NT.LinkRedirect("tree", Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If

    End Sub

End Class
