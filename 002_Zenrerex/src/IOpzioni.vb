''' <summary>
''' An options panel: FMain asks it whether it holds changes and has it save them.
''' </summary>
Friend Interface IOpzioni
    ReadOnly Property MODATT As Boolean
    Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean
End Interface
