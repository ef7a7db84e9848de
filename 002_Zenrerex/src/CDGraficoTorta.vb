Imports DevExpress.XtraCharts

''' <summary>The pie chart widget (see CDGrafico).</summary>
Friend Class CDGraficoTorta
    Inherits CDGrafico

    ''' <summary>
    ''' Replaces CDWidget's Nessuno as this widget's kind.
    ''' </summary>
    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.GraficoTorta
        End Get
    End Property
    ''' <summary>
    ''' Each group becomes a slice sized by its record count, or its FIELD total when FIELD is set.
    ''' </summary>
    Protected Overrides ReadOnly Property TipoVista As ViewType
        Get
            Return ViewType.Pie
        End Get
    End Property
End Class
