''' <summary>
''' A document state (TipoCampo.StatoDocumento) as a control of its own: one of the states of
''' Parametri("state") ({statename, statecolor, def, mov, con}), shown with its colour. The stock
''' movements of a state run in DB.SalvaDettaglio from the value and its dat_ companion.
''' </summary>
Friend Class CStatoDocumento

    Public Sub New()
        InitializeComponent()
        TextEdit1.Properties.Buttons.Clear()
        TextEdit1.Properties.Buttons.Add(New DevExpress.XtraEditors.Controls.EditorButton With {.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Combo})
        Collega()
    End Sub

    Protected Overrides ReadOnly Property Editor As Control
        Get
            Return TextEdit1
        End Get
    End Property

    ''' <summary>The list of states; the default one (def 1) is the value of a new record.</summary>
    Protected Overrides Sub CampoImpostato()
        TextEdit1.Properties.Items.Clear()
        If Not Campo.Parametri.ContainsKey("state") Then Exit Sub
        For Each Stato As Newtonsoft.Json.Linq.JObject In CType(Campo.Parametri("state"), Newtonsoft.Json.Linq.JArray)
            TextEdit1.Properties.Items.Add(Stato("statename").ToString)
            If Not IsNothing(Stato("def")) AndAlso Stato("def").ToObject(Of Integer)() = 1 Then Campo.ValoreCampo = Stato("statename").ToString
        Next
    End Sub

    Protected Overrides Sub MostraValore(Valore As Object)
        MyBase.MostraValore(Valore)
        TextEdit1.BackColor = MMain.NT.ColoreSfondoCampo
        If Not Campo.Parametri.ContainsKey("state") Then Exit Sub
        For Each Stato As Newtonsoft.Json.Linq.JObject In CType(Campo.Parametri("state"), Newtonsoft.Json.Linq.JArray)
            If Stato("statename").ToString = TextEdit1.Text Then TextEdit1.BackColor = MMain.NT.COLORE(Stato("statecolor"))
        Next
    End Sub

    Private Sub TextEdit1_EditValueChanged(sender As Object, e As EventArgs) Handles TextEdit1.EditValueChanged
        If Mostrando OrElse Not Editabile Then Exit Sub
        ValoreCampo(False) = TextEdit1.Text
    End Sub

End Class
