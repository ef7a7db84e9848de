Imports DevExpress.XtraCharts

''' <summary>The line chart widget (see CDGrafico).</summary>
Friend Class CDGraficoLinea
    Inherits CDGrafico

    ''' <summary>
    ''' Replaces CDWidget's Nessuno as this widget's kind.
    ''' </summary>
    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.GraficoLinea
        End Get
    End Property
    ''' <summary>
    ''' Points are added in Raggruppa's sorted group order, so the line joins the groups in that
    ''' order.
    ''' </summary>
    Protected Overrides ReadOnly Property TipoVista As ViewType
        Get
            Return ViewType.Line
        End Get
    End Property
End Class
