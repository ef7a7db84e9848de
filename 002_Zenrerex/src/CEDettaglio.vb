''' <summary>
''' The schema (layout) editor page of a desktop record card. Nothing in these files opens one: FMain
''' only asks an open one whether it changed (MODATT) and saves it (Salva).
''' </summary>
Friend Class CEDettaglio
    Inherits DevExpress.XtraEditors.XtraUserControl

    Public MODATT As Boolean = False

    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        MODATT = False
        Return True
    End Function

End Class
