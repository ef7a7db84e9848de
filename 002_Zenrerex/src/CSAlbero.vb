Imports DevExpress.XtraTreeList.Nodes

''' <summary>
''' The nodes of one tree of so_trees (the root row, root=1, and its descendants by gguidp, each level
''' in ind order). Every change is written to the database at once, as CEditorAlberi does for roots.
''' </summary>
Friend Class CSAlbero

    ''' <summary>
    ''' Raised only after the new root name has been written. It carries the name read before the
    ''' change and the renamed node.
    ''' </summary>
    Public Event RinominatoNodoRadice(sender As Object, ValoreOLD As String, Nodo As TreeListNode)

    ''' <summary>
    ''' Remembered by CaricaAlbero so that deletes and moves can reload the same tree.
    ''' </summary>
    Private GGUIDRadice As String = ""

    Public Sub New()
        InitializeComponent()
        BottoneAggiungi.ToolTipText = NT.TR("ADD")
        BottoneRinomina.Text = NT.TR("RENAME")
        BottoneElimina.ToolTipText = NT.TR("DELETE")
        ColonnaNome.Caption = NT.TR("TREE")
    End Sub

    ''' <summary>Loads the tree whose root row has this gguid (a node's Tag is its gguid).</summary>
    Public Function CaricaAlbero(GGUIDRoot As String, ByRef errore As CPocketSell.CErrore) As Boolean
        ' Reset first, so a successful load leaves the code at E000.
        errore.Reset()
        Try
            GGUIDRadice = GGUIDRoot
            Albero.BeginUpdate()
            Albero.Nodes.Clear()
            ' The root is selected by gguid alone, with no eli filter; only the children below are
            ' filtered.
            Dim DT As DataTable = NT.Sistema.Tabella("SELECT gguid,nodename FROM so_trees WHERE gguid=@p0", {GGUIDRoot})
            ' When no row matches, nothing is appended. The tree stays empty and the function
            ' still returns True.
            If DT.Rows.Count > 0 Then AggiungiFigli(Albero.AppendNode({DT.Rows(0)("nodename")}, Nothing, DT.Rows(0)("gguid")))
            Albero.ExpandAll()
        Catch ex As Exception
            errore.CodiceErrore = "E185"
            ' The code is set before the message because MessaggioErrore prefixes the current
            ' code, so the message is stored as "E185 - " followed by the exception text.
            errore.MessaggioErrore = ex.Message
            Return False
        Finally
            ' EndUpdate sits in Finally, so it pairs with BeginUpdate and the tree repaints even
            ' after a failed query.
            Albero.EndUpdate()
        End Try
        Return True
    End Function

    Private Sub AggiungiFigli(Padre As TreeListNode)
        ' Recursion runs one query per node. A child with eli other than 0 is skipped, and so is
        ' its whole subtree.
        For Each R As DataRow In NT.Sistema.Tabella("SELECT gguid,nodename FROM so_trees WHERE eli=0 AND gguidp=@p0 ORDER BY ind", {Padre.Tag}).Rows
            AggiungiFigli(Albero.AppendNode({R("nodename")}, Padre, R("gguid")))
        Next
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first node whose Tag matches, or Nothing.
    ''' </summary>
    Private Function Trova(Nodi As TreeListNodes, GGUID As String) As TreeListNode
        For Each N As TreeListNode In Nodi
            If N.Tag = GGUID Then Return N
            Dim F As TreeListNode = Trova(N.Nodes, GGUID)
            If Not IsNothing(F) Then Return F
        Next
        Return Nothing
    End Function

    ''' <summary>Adds a child of the focused node (of the root when none is focused).</summary>
    Private Sub BottoneAggiungi_Click(sender As Object, e As EventArgs) Handles BottoneAggiungi.Click
        Dim Padre As TreeListNode = If(Albero.FocusedNode, If(Albero.Nodes.Count > 0, Albero.Nodes(0), Nothing))
        If IsNothing(Padre) Then Exit Sub
        Dim Nome As String = NT.CINPUT(NT.TR("INSERTNEWNAMENODE"), "", False)
        If Nome = "" Then Exit Sub
        ' The row is inserted before the node is appended, so a failed insert leaves the tree
        ' unchanged. The new row has no ind value here.
        Dim GGUID As String = Guid.NewGuid.ToString
        If Not COpzioni.InserisciRiga("so_trees", New Dictionary(Of String, Object) From {{"gguid", GGUID}, {"gguidp", Padre.Tag}, {"nodename", Nome}, {"root", 0}}, Errore, "266B") Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If
        Dim Nodo As TreeListNode = Albero.AppendNode({Nome}, Padre, GGUID)
        Padre.Expanded = True
        Albero.FocusedNode = Nodo
    End Sub

    Private Sub BottoneRinomina_Click(sender As Object, e As EventArgs) Handles BottoneRinomina.Click
        ' This only opens the in-place editor on the focused cell. The save happens in
        ' CellValueChanged.
        Albero.ShowEditor()
    End Sub

    ''' <summary>A renamed node is written at once; an empty name is refused. A renamed root tells CEditorAlberi.</summary>
    Private Sub Albero_CellValueChanged(sender As Object, e As DevExpress.XtraTreeList.CellValueChangedEventArgs) Handles Albero.CellValueChanged
        ' The old name is read from the database because the node already holds the edited value
        ' when this event fires. It becomes "" if the row is missing.
        Dim Vecchio As DataTable = NT.Sistema.Tabella("SELECT nodename FROM so_trees WHERE gguid=@p0", {e.Node.Tag})
        Dim ValoreOLD As String = If(Vecchio.Rows.Count > 0, Vecchio.Rows(0)("nodename").ToString, "")
        Dim Nome As String = Trim(If(e.Value, "").ToString)
        If Nome = "" Then
            ' An empty or blank name puts the old value back in the node, and nothing is written.
            e.Node.SetValue(0, ValoreOLD)
            Exit Sub
        End If
        If Not COpzioni.EseguiSQL("UPDATE so_trees SET tid=@p0,ut=@p1,nodename=@p2 WHERE gguid=@p3", {NT.NTID, NT.Sistema.NomeUtente, Nome, e.Node.Tag}, Errore, "267") Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            e.Node.SetValue(0, ValoreOLD)
            Exit Sub
        End If
        ' A node with no parent is the root.
        If IsNothing(e.Node.ParentNode) Then RaiseEvent RinominatoNodoRadice(Me, ValoreOLD, e.Node)
    End Sub

    ''' <summary>Deletes the focused node and its subtree; the root is deleted from the trees' list.</summary>
    Private Sub BottoneElimina_Click(sender As Object, e As EventArgs) Handles BottoneElimina.Click
        Dim Nodo As TreeListNode = Albero.FocusedNode
        ' The root has no parent, so it cannot be deleted from this control.
        If IsNothing(Nodo) OrElse IsNothing(Nodo.ParentNode) Then Exit Sub
        If NT.CBOX(NT.TR("CONFIRMDELETENODE") & " (" & Nodo.GetValue(0) & ")", FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Exit Sub
        Dim Lista As New List(Of String)
        Dim Raccogli As Action(Of TreeListNode) = Nothing
        ' The lambda is declared as Nothing first so that it can call itself. It collects the
        ' subtree parent-first.
        Raccogli = Sub(N)
                       Lista.Add(N.Tag)
                       For Each F As TreeListNode In N.Nodes
                           Raccogli(F)
                       Next
                   End Sub
        Raccogli(Nodo)
        For Each G As String In Lista
            If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_trees", G, Errore) Then
                FM.VisualizzaErrore(Errore.MessaggioErrore)
                ' Deletion stops at the first failure, and the rows already deleted stay deleted.
                Exit For
            End If
        Next
        ' The tree is reloaded in every case, so it shows what the database holds.
        CaricaAlbero(GGUIDRadice, Errore)
    End Sub

    Private Sub BottoneSu_Click(sender As Object, e As EventArgs) Handles BottoneSu.Click
        Sposta(-1)
    End Sub

    Private Sub BottoneGiu_Click(sender As Object, e As EventArgs) Handles BottoneGiu.Click
        Sposta(1)
    End Sub

    ''' <summary>Moves the focused node among its siblings: the two rows exchange their ind.</summary>
    Private Sub Sposta(Passo As Integer)
        Dim Nodo As TreeListNode = Albero.FocusedNode
        If IsNothing(Nodo) OrElse IsNothing(Nodo.ParentNode) Then Exit Sub
        ' The siblings are re-read from the database in ind order, not taken from the node order.
        Dim Fratelli As DataTable = NT.Sistema.Tabella("SELECT gguid,ind FROM so_trees WHERE eli=0 AND gguidp=@p0 ORDER BY ind", {Nodo.ParentNode.Tag})
        Dim I As Integer = -1
        For k As Integer = 0 To Fratelli.Rows.Count - 1
            If Fratelli.Rows(k)("gguid") = Nodo.Tag Then I = k
        Next
        ' A move past either end is ignored: the first sibling moving up gives I=0 and Passo=-1,
        ' so I+Passo is -1.
        If I < 0 OrElse I + Passo < 0 OrElse I + Passo >= Fratelli.Rows.Count Then Exit Sub
        Dim A As DataRow = Fratelli.Rows(I), B As DataRow = Fratelli.Rows(I + Passo)
        ' The two rows swap ind values. For example, IndA=3 and IndB=5 give A the value 5 and B
        ' the value 3. With IndA=IndB=4 and a move down, A gets 5 and B gets 4.
        Dim IndA As Integer = A("ind"), IndB As Integer = B("ind")
        ' Two siblings with the same ind: the moved one goes past the other.
        If IndA = IndB Then IndB += Passo
        ' Because of OrElse, when the first update fails the second is skipped. The error is shown
        ' and the tree is still reloaded.
        If Not COpzioni.EseguiSQL("UPDATE so_trees SET tid=@p0,ind=@p1 WHERE gguid=@p2", {NT.NTID, IndB, A("gguid")}, Errore, "268") OrElse
           Not COpzioni.EseguiSQL("UPDATE so_trees SET tid=@p0,ind=@p1 WHERE gguid=@p2", {NT.NTID, IndA, B("gguid")}, Errore, "268") Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
        ' The gguid is saved before the reload, because the reload recreates every node. Focus is
        ' then found again by searching for it.
        Dim G As String = Nodo.Tag
        CaricaAlbero(GGUIDRadice, Errore)
        Albero.FocusedNode = Trova(Albero.Nodes, G)
    End Sub

End Class
