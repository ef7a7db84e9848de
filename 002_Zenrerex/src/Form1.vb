Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTab

Partial Public Class Form1
#Disable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    ''' <summary>
    ''' Crea un pulsante sulla status bar e se il pulsato è presente lo aggiorna
    ''' anche.
    ''' Gli oggetti ToolStripButton possono essere salvati in un dato ChiaveUnica
    ''' (stringa); l'assegnamento dello oggetto può essere fatto su 3 voci:
    ''' NomePadre ChiaveGruppo Risorsa.
    ''' </summary>
    ''' <param name="NomePadre">Nome del pulsante contenitore; quello sottostante</param>
    ''' <param name="ChiaveGruppo">Etichetta gruppo</param>
    ''' <param name="Risorsa">Il Simbolo da assegnare al bottone</param>
    ''' <param name="Identificativo">Chiave Unica che identifica il simbolo</param>
#Enable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    Public Function AggiungiBarraGlobale(ByVal NomePadre As String, ByVal ChiaveGruppo As String, Risorsa As System.Drawing.Bitmap, ByVal Identificativo As String) As ToolStripButton

        Return Nothing
    End Function

    Public Sub EliminaIdentificativoBarraGlobale(ByVal Identificativo As String)

    End Sub

    Public Sub SostituisciClickBarraGlobale(ByVal Identificativo As String, AddressOfEvent As System.EventHandler)

    End Sub

#Disable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    ''' <summary>
    ''' Se visibile azzera la barra degli strumenti globale
    ''' </summary>
#Enable Warning BC42301 ' Il commento XML non è valido. Elemento '<param>' previsto.
    Public Sub AzzeraBarraGlobale()

    End Sub
End Class
