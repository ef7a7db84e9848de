''' <summary>
''' A check field (TipoCampo.Check) as a control of its own; NT.RidimensionaCampo gives it its
''' narrow box. The value is 1 or 0, as the vertical grid's check rows store it.
''' </summary>
Friend Class CCheck

    Public Sub New()
        InitializeComponent()
        TextEdit1.Properties.ValueChecked = 1
        TextEdit1.Properties.ValueUnchecked = 0
        Collega()
    End Sub

    Protected Overrides ReadOnly Property Editor As Control
        Get
            Return TextEdit1
        End Get
    End Property

    Protected Overrides Sub MostraValore(Valore As Object)
        TextEdit1.EditValue = If(Not IsNothing(Valore) AndAlso Not IsDBNull(Valore) AndAlso Valore.ToString <> "" AndAlso CBool(Valore), 1, 0)
    End Sub

    Private Sub TextEdit1_EditValueChanged(sender As Object, e As EventArgs) Handles TextEdit1.EditValueChanged
        If Mostrando OrElse Not Editabile Then Exit Sub
        ValoreCampo(False) = If(TextEdit1.Checked, 1, 0)
    End Sub

End Class
