''' <summary>
''' Designer-built container whose browser control suppresses script error dialogs.
''' </summary>
Friend Class FWeb

    Public Sub New()
        InitializeComponent()
        ' Set after InitializeComponent, which sets up designer-built controls.
        WebBrowser1.ScriptErrorsSuppressed = True
    End Sub

End Class
