Imports DevExpress.XtraBars.Navigation
Imports Newtonsoft.Json.Linq

' The cloud part of CSincro: the cloud issue (23) fills these. Until then each one answers that
' the service is not available.
Partial Friend Class CSincro

    Private Shared Function NonDisponibile(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.CodiceErrore = "E499"
        errore.MessaggioErrore = "not available"
        Return False
    End Function

    Public Function Sincronizza(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore, TIDInizio As Double, NavEtichetta As NavButton, BarraEtichetta As TileNavPane, Invisibile As Boolean) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function ScaricaFile(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, NomeTabella As String, GGUIDFile As String, Miniatura As Boolean, ByRef errore As CPocketSell.CErrore) As Byte()
        NonDisponibile(errore)
        Return Nothing
    End Function

    Public Function ScaricaWelcome(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema) As Boolean
        Return False
    End Function

    Public Function RecuperaGPS(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Indirizzo As String, ByRef errore As CPocketSell.CErrore) As JArray
        NonDisponibile(errore)
        Return Nothing
    End Function

    Public Function RecuperaGPSReverse(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Latitudine As Double, Longitudine As Double, ByRef errore As CPocketSell.CErrore) As JArray
        NonDisponibile(errore)
        Return Nothing
    End Function

    Public Function RecuperaValoreContatore(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, GGUIDContatore As String, ByRef errore As CPocketSell.CErrore) As Dictionary(Of String, Object)
        NonDisponibile(errore)
        Return Nothing
    End Function

    Public Function InviaContatori(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Contatori As List(Of Object), ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function AggiornaAccount(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function AggiornaAccountVeloce(Settaggi As CPocketSell.CSettaggi, ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function AggiornaPasswordAccount(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function AggiungiAccountOspite(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Email As String, Categorie As Double, ByRef errore As CPocketSell.CErrore) As Dictionary(Of String, Object)
        NonDisponibile(errore)
        Return Nothing
    End Function

    Public Function RimuoviAccountOspite(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, GGUIDUtente As String, ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function RinominaSistema(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, NuovaEtichetta As String, ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function TrasformaSistemaInLocale(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore, Forza As Boolean) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function TrasformaInCloudZero(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function CreaNuovoCloudZero(Settaggi As CPocketSell.CSettaggi, Seme As String, Etichetta As String, ByRef errore As CPocketSell.CErrore) As CSistema
        NonDisponibile(errore)
        Return Nothing
    End Function

    Public Function InviaPacchettoMyIxrirex(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Etichetta As String, Pacchetto As Dictionary(Of String, Object), Tipo As Integer, ByRef errore As CPocketSell.CErrore) As Boolean
        Return NonDisponibile(errore)
    End Function

    Public Function InformaCreazionedbCloud(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema) As Boolean
        Return False
    End Function

End Class
