''' <summary>
''' A table's formatting rules for its grid {COL1, COL2, REG, VAL1, VAL2, ST, CR1, CR2}: when the
''' value of COL1 meets the rule REG (the codes of CCondizione) against VAL1 and VAL2, COL2 is shown
''' in the style ST and the colours CR1 and CR2. The grid holds the labels of REG and ST, which
''' FTabella turns into codes when it reads the rows back (RegoleCorrette).
''' </summary>
Friend Class FRegoleFormattazione

    Public NomeTabellaPadre As String = ""
    Public RegoleF As New List(Of Object)

    Public ReadOnly Property RegoleCorrette As Boolean
        Get
            Return Confermato
        End Get
    End Property

    Private Sub FRegoleFormattazione_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = NT.TR("FORMATRULEGRID") & " " & NomeTabellaPadre
        Dim CampiTabella As List(Of String) = Campi(NomeTabellaPadre, False)
        ImpostaColonne(New CColonna("colonna1", "COL1", NT.TR("FIELD") & " 1", CampiTabella),
                       New CColonna("colonna2", "COL2", NT.TR("FIELD") & " 2", CampiTabella),
                       New CColonna("regola", "REG", NT.TR("CONDITION")) With {.Etichette = CCondizione.Etichette()},
                       New CColonna("valore1", "VAL1", NT.TR("VALUE") & " 1") With {.Tipo = GetType(Single)},
                       New CColonna("valore2", "VAL2", NT.TR("VALUE") & " 2") With {.Tipo = GetType(Single)},
                       New CColonna("stile", "ST", NT.TR("STYLE")) With {.Etichette = {NT.TR("FONTNORMAL"), NT.TR("FONTBOLD"), NT.TR("FONTITALIC")}},
                       New CColonna("colore1", "CR1", NT.TR("COLOR") & " 1") With {.Tipo = GetType(Integer), .Pulsante = True},
                       New CColonna("colore2", "CR2", NT.TR("COLOR") & " 2") With {.Tipo = GetType(Integer), .Pulsante = True})
        Carica(RegoleF)
    End Sub

    ''' <summary>A colour is chosen in the colour dialog and kept as its ARGB value.</summary>
    Protected Overrides Function PremutoPulsante(C As CColonna, R As DataRow) As Object
        Using D As New ColorDialog With {.Color = Color.FromArgb(CInt(R(C.Nome)))}
            If D.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return D.Color.ToArgb
        End Using
    End Function

    Private Sub CTabella1_StileRiga(Tabella As CTabella, e As DevExpress.XtraGrid.Views.Grid.RowCellStyleEventArgs) Handles CTabella1.StileRiga
        If Not IsNothing(e.Column) AndAlso e.Column.FieldName.StartsWith("colore") AndAlso TypeOf e.CellValue Is Integer AndAlso CInt(e.CellValue) <> 0 Then
            e.Appearance.BackColor = Color.FromArgb(255, Color.FromArgb(CInt(e.CellValue)))
        End If
    End Sub

End Class
