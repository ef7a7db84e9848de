Imports DevExpress.XtraCharts

''' <summary>The histogram chart widget (see CDGrafico).</summary>
Friend Class CDGraficoIstogramma
    Inherits CDGrafico

    ''' <summary>
    ''' Replaces CDWidget's Nessuno as this widget's kind.
    ''' </summary>
    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.GraficoIstogramma
        End Get
    End Property
    ''' <summary>
    ''' CDGrafico.AggiornaDati draws its single series with this view, one bar per group.
    ''' </summary>
    Protected Overrides ReadOnly Property TipoVista As ViewType
        Get
            Return ViewType.Bar
        End Get
    End Property
End Class
