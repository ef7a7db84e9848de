''' <summary>
''' The drop-down of a tree field (TipoCampo.Albero), one per field in DB.BoxAlbero: the nodes of the
''' tree of so_trees whose root Parametri("TREE") names (children by gguidp). A double click or OK
''' puts the node's name into the field and its gguid into the companion gguid_ field, of the card
''' (ControlloPadre) or of the grid row (TabellaPadre, RigaAttuale).
''' </summary>
Friend Class CBoxAlbero

    Public Contenitore As ToolStripDropDown = Nothing
    Public Property Campo As CDati.CCampoControllo
    Public Property ControlloPadre As IControlloCampo
    Public Property TabellaPadre As CTabella
    Public Property RigaAttuale As DataRow

    Public Sub New()
        InitializeComponent()
        Width = TableLayoutPanel1.Width
        Height = TableLayoutPanel1.Height
        BackColor = MMain.NT.ColoreSfondoFinestre
        TableLayoutPanel1.BackColor = MMain.NT.ColoreSfondoFinestre
        SimpleButton1.Text = MMain.NT.TR("OK")
        AddHandler TableLayoutPanel1.Resize, Sub() Size = TableLayoutPanel1.Size
    End Sub

    ''' <summary>Reads the tree under the root node Radice.</summary>
    Public Function CaricaAlbero(Radice As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            TreeView1.Nodes.Clear()
            Dim Nodi As DataTable = MMain.NT.Sistema.Tabella("SELECT gguid,gguidp,nodename FROM so_trees WHERE eli=0 ORDER BY ind")
            Dim Aggiungi As Action(Of TreeNodeCollection, String) = Nothing
            Aggiungi = Sub(Elenco, Padre)
                           For Each R As DataRow In Nodi.Select("gguidp='" & Replace(Padre, "'", "''") & "'")
                               Aggiungi(Elenco.Add(R("gguid"), R("nodename")).Nodes, R("gguid"))
                           Next
                       End Sub
            For Each R As DataRow In Nodi.Select("gguid='" & Replace(Radice, "'", "''") & "'")
                Aggiungi(TreeView1.Nodes.Add(R("gguid"), R("nodename")).Nodes, R("gguid"))
            Next
            TreeView1.ExpandAll()
        Catch ex As Exception
            errore.CodiceErrore = "E404"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>Shows the node the field holds.</summary>
    Public Sub SelezionaGGUID(GGUID As Object)
        Dim Trovati = TreeView1.Nodes.Find(If(IsDBNull(GGUID), "", CStr(If(GGUID, ""))), True)
        TreeView1.SelectedNode = If(Trovati.Length > 0, Trovati(0), Nothing)
    End Sub

    Private Sub Scegli()
        Dim Nodo As TreeNode = TreeView1.SelectedNode
        If IsNothing(Nodo) Then Exit Sub
        If Not IsNothing(TabellaPadre) AndAlso Not IsNothing(RigaAttuale) Then
            RigaAttuale("gguid_" & Campo.NomeCampo) = Nodo.Name
            RigaAttuale(Campo.NomeCampo) = Nodo.Text
            RigaAttuale("NN") = True
            TabellaPadre.VistaGriglia.RefreshRow(TabellaPadre.VistaGriglia.FocusedRowHandle)
            TabellaPadre.CambioValoriRiga(Campo, RigaAttuale, True)
        ElseIf Not IsNothing(ControlloPadre) Then
            ControlloPadre.ElencoCampi("gguid_" & Campo.NomeCampo).ValoreCampo = Nodo.Name
            ControlloPadre(False) = Nodo.Text
        End If
        Contenitore.Close()
    End Sub

    Private Sub TreeView1_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        TreeView1.SelectedNode = e.Node
        Scegli()
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Scegli()
    End Sub

End Class
