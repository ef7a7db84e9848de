''' <summary>
''' The schema (layout) editor page of a window record card (CDettaglioMobile). Nothing in these files
''' opens one: FMain only asks an open one whether it changed (MODATT) and saves it (Salva).
''' </summary>
Friend Class CEDettaglioMobile
    Inherits DevExpress.XtraEditors.XtraUserControl

    Public MODATT As Boolean = False

    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        MODATT = False
        Return True
    End Function

End Class
