''' <summary>
''' The layout cell a field control occupies on its card (IControlloCampo.Cella). The program
''' only hands it to and from the controls, so it carries no data of its own.
''' </summary>
Friend Class CCella
End Class
