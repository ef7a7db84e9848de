''' <summary>
''' The welcome box. Here only the kind of action of its buttons, which CSistema keeps per button
''' and stores as a number (ABWE, ABWE2).
''' </summary>
Partial Friend Class CBoxBenvenuto
    Public Enum TipoAzione
        Nessuna = 0
    End Enum
End Class
