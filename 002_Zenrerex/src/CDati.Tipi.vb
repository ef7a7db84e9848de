' Declares the data types shared by CDati: a width scale and a constructor for CCampo, small
' record types for limits, bitwise categories and stock or bill-of-material movements, and the
' enums for field kinds, databases, modules, periods and reports. The CCampo constructor copies
' its arguments into the field and seeds its Stile collection with two colours taken from
' MMain.NT. The remaining declarations only hold data; the logic that fills and reads them lives
' elsewhere in CDati.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.IO
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraVerticalGrid.Rows
Imports Ionic.Zip
Imports Newtonsoft.Json.Linq

Partial Class CDati

    Partial Class CCampo


        ''' <summary>
        ''' From Totale onward each value halves the share of the one before, so value n covers
        ''' 1/2^(n-1) of the container: Totale (1) gives 1, Mezzo (2) gives 1/2, Ottavo (4) gives
        ''' 1/8.
        ''' </summary>
        Public Enum TipLarghezza
            Nessuna = 0
            Totale = 1

            Mezzo = 2      '50% della larghezza del contenitore
            Quarto = 3     '25% della larghezza del contenitore
            Ottavo = 4     '12,5% della larghezza del contenitore
        End Enum

        Sub New(TipoCampo As TipoCampo, NomeCampo As String, EtichettaCampo As String, LarghezzaColonna As Integer)

            Me.NomeCampo = NomeCampo
            Me.TipoCampo = TipoCampo
            Me.EtichettaCampo = EtichettaCampo
            ' Both labels start from the same text, so EtichettaCampo2 mirrors EtichettaCampo
            ' until something assigns it separately.
            Me.EtichettaCampo2 = EtichettaCampo
            Me.LarghezzaColonna = LarghezzaColonna

            ' Colours are stored as packed ARGB integers taken when the field is built, so later
            ' changes to the source colours do not reach fields that already exist.
            Me.Stile.Add("CCS", MMain.NT.ColoreSfondoColonna.ToArgb)
            Me.Stile.Add("CCT", MMain.NT.ColoreTestoColonna.ToArgb)

        End Sub



    End Class

    ''' <summary>
    ''' Utilizzato is a Single while Limite is an Integer, so comparisons between them mix
    ''' fractional usage with a whole-number cap.
    ''' </summary>
    Structure DatLimite
        Public GruppoLimite As String
        Public Utilizzato As Single
        Public Limite As Integer
        Public Valido As Boolean
    End Structure

    Structure DatCategoriaBitWise
        Public NomeCategoria As String
        Public Indicebitwise As Double
    End Structure


    ''' <summary>
    ''' This is a class, not a structure, so copies of a variable share one instance and a change
    ''' made through one copy is seen by all.
    ''' </summary>
    Class DatMovimentazioni
        Public NomeTabellaPadre As String
        Public GGUID As String
        Public ValoreQta As Single
        Public CampoQtaPadre As String
        Public Condizione As String
        Public Riga As DataRow
    End Class

    ''' <summary>
    ''' Copying this structure copies only the reference, so every copy still points at the same
    ''' JObject.
    ''' </summary>
    Private Structure DatOpMov
        Public Dati As JObject
    End Structure

    Class DatMovDistinta

        Public Enum TipoMovimento
            Nessuno = 0
            PrimoLivelloAlto = 1
            TuttiLivelliAlto = 2
            PrimoLivelloBasso = 3
            TuttiLivelliBasso = 4
        End Enum

        ''' <summary>
        ''' A new instance starts at Nessuno until a caller picks a direction and depth.
        ''' </summary>
        Public Movimento As TipoMovimento = TipoMovimento.Nessuno

        Public NomeTabellaPadre As String
        Public CampoQtaPadre As String
        Public CampoQtaControllo As String
        Public NomeTabella As String
        Public Condizione As String

        Public GGUID As String
        Public TGGUID As String
        Public ValoreQta As Single
        Public CampoQta As String
        Public Inverti As Boolean

        Public Riga As DataRow

    End Class

    Public Enum ColonnaReport
        Nessuna = 0
        Testo = 1
        Data = 2
    End Enum

    Public Enum FiltroReport
        Nessuno = 0
        Testo = 1
        Data = 2
    End Enum

    Public Enum GruppoCampi
        Nessuno = 0
        Testo = 1
        Numero = 2
        ''' <summary>
        ''' Values are not in declaration order: NumeroIntero is 15 and Pulsante is 16, so code must
        ''' rely on the explicit numbers, never on member position.
        ''' </summary>
        NumeroIntero = 15
        Separatore = 3
        ElencoStati = 4
        Data = 5
        PosizioneGeografica = 6
        SottoTabella = 7
        RipartitoreValore = 8
        ContatoreGlobale = 9
        StatoDocumento = 10
        Albero = 11
        Timer = 12
        Immagine = 13
        File = 14
        Pulsante = 16
    End Enum

    Public Enum OrdineColonna
        Nessuno = 0
        Crescente = 1
        Decrescente = 2
    End Enum

    ''' <summary>
    ''' Positive values leave gaps (7, 8, 13, 16 and 19 are unassigned), and Data (18) is listed out
    ''' of order; the negative values form a separate set from -3 to -18, with -2 and -14
    ''' unassigned.
    ''' </summary>
    Public Enum TipoCampo
        Nessuno = -1
        Testo = 0
        Nota = 1
        Immagine = 2
        Percentuale = 3
        Check = 4
        Valuta = 5
        Colore = 6
        Data = 18
        NumeroIntero = 9
        NumeroVirgola = 10
        Separatore = 11
        Elenco = 12
        Email = 14
        ContatoreGlobale = 15
        NumeroInteroBIG = 17
        SottoTabella = 20
        StatoDocumento = 21
        Albero = 22
        NONUSATO = 23
        PosizioneGeografica = 24
        Link = 25
        Telefono = 26
        ElencoStati = 27
        File = 28
        RipartitoreValore = 29
        Firma = 30
        ElencoCheck = 31
        ElencoUtenti = 32
        Pulsante = 33
        CategorieUtenti = -3
        CategorieClient = -4
        ElencoTipiModulo = -5
        ElencoTipiReport = -13
        ElencoTabelle = -6
        ElencoCampi = -7
        ElencoCampiTotali = -10
        ElencoCampiNumero = -11
        ElencoTipiTabelle = -8
        ElencoTipiIconeMenu = -9
        ElencoGiorniSettimana = -12
        LinkImpostazioni = -15
        ElencoTipiCampi = -16
        ElencoCampiCheck = -17
        CategorieClientOS = -18
    End Enum

    Public Enum TipoDataBase
        Nessuno = 0
        Access = 1
        SQLServer = 2
    End Enum

    Public Enum TipoModulo
        Nessuno = 0
        DashBoard = 1
        Anagrafica = 2
        Agenda = 3
        Documento = 4
        Mappa = 5
        Galleria = 6
        Benvenuto = 7
        Tabella = 8
        DLL = -1
    End Enum

    ''' <summary>
    ''' Value Mod 4 gives the unit (0 day, 1 week, 2 month, 3 year) and value \ 4 gives how many
    ''' periods back; for Mese2Prima, 10 Mod 4 = 2 (month) and 10 \ 4 = 2 (two back).
    ''' </summary>
    Public Enum TipoPeriodo
        GiornoCorrente = 0
        SettimanaCorrente = 1
        MeseCorrente = 2
        AnnoCorrente = 3
        Giornoprima = 4
        SettimanaPrima = 5
        MesePrima = 6
        AnnoPrima = 7
        Giorno2Prima = 8
        Settimana2Prima = 9
        Mese2Prima = 10
        Anno2Prima = 11
    End Enum

    ''' <summary>
    ''' Each _STAB member has a counterpart without the suffix (1 and 3, 2 and 4, 5 and 6), while
    ''' Script (7) stands alone.
    ''' </summary>
    Public Enum TipoReport
        Nessuno = 0
        SommaValori_STAB = 1
        ValoriSottoTabella_STAB = 2
        SommaValori = 3
        ValoriSottoTabella = 4
        ValoriTabella_STAB = 5
        ValoriTabella = 6
        Script = 7
    End Enum

End Class
