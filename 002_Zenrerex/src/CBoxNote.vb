''' <summary>
''' The pop-up that edits a grid cell's note (CDati.BottoneRigaNote): MemoEdit1 holds the text, OK
''' writes it into the focused cell of VistaGriglia, marks the row changed (NN) and closes the
''' drop-down Contenitore.
''' </summary>
Friend Class CBoxNote

    Public Contenitore As ToolStripDropDown = Nothing
    Public Property VistaGriglia As DevExpress.XtraGrid.Views.Grid.GridView

    Public Sub New()
        InitializeComponent()
        SimpleButton1.Text = MMain.NT.TR("OK")
        BackColor = MMain.NT.ColoreSfondoFinestre
        AddHandler TableLayoutPanel1.Resize, Sub() Size = TableLayoutPanel1.Size
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Dim Riga As DataRow = VistaGriglia.GetDataRow(VistaGriglia.FocusedRowHandle)
        If Not IsNothing(Riga) Then
            Riga(VistaGriglia.FocusedColumn.FieldName) = MemoEdit1.Text
            If Riga.Table.Columns.Contains("NN") Then Riga("NN") = True
            VistaGriglia.RefreshRow(VistaGriglia.FocusedRowHandle)
            If TypeOf VistaGriglia.Tag Is CTabella Then CType(VistaGriglia.Tag, CTabella).CambioValoriRiga(TryCast(VistaGriglia.FocusedColumn.Tag, CDati.CCampoControllo), Riga, True)
        End If
        Contenitore.Close()
    End Sub

End Class
