''' <summary>The empty cell of the dashboard: only the gear that opens the widget menu.</summary>
Friend Class CDVuoto
    Inherits CDWidget
End Class
