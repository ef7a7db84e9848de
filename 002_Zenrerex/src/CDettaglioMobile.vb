''' <summary>
''' The record card in a window of its own (FDettaglioA): every field of the table, in the rows of a
''' vertical grid but for pictures, signatures, files and positions; its messages show in its own bar.
''' </summary>
Friend Class CDettaglioMobile

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>How the card fills its window.</summary>
    Public Property Aggancio As DockStyle
        Get
            Return Dock
        End Get
        Set(value As DockStyle)
            Dock = value
        End Set
    End Property

End Class
