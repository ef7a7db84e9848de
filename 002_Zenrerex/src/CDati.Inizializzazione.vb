' Holds public lookup lists and settings, fills the fixed ones, and provides date-range helpers
' for building query parameters. Inizializza appends translated labels (through NT.TR), enum
' values and resource images to the collections declared at the top. It never clears them, so it
' must run once before any of them is read; a second call would duplicate list entries and throw
' on the first repeated TipiIconeMenu key. RangeData turns a TipoPeriodo into a start/end pair of
' dates taken from the current clock, using TrovaLunedi and TrovaDomenica for week bounds, and
' RangeDataSQL formats that pair through NT.NDATA. ElencoPeriodi and ElencoFormatiData build a
' fresh label dictionary on each call.
Partial Class CDati

    Public DASINCRONIZZARE As Boolean = False
    ''' <summary>
    ''' Set to 2147483647, the largest value of a 32-bit signed Integer, but stored as a Double.
    ''' </summary>
    Public PermessoTotale As Double = 2147483647
    Public TabellaTabelle As New DataTable
    Public TabellaCampi As New DataTable
    Public DocumentiInSospesoDaControllare As New Dictionary(Of String, Object())
    Public CategorieClient As New List(Of DatCategoriaBitWise)
    Public CategorieSO As New List(Of DatCategoriaBitWise)
    Public TipiModuli As New List(Of Object())
    Public TipiReport As New List(Of Object())
    Public TipiTabelle As New List(Of Object())
    Public TipiIconeMenu As New Dictionary(Of String, Object())
    Public TipiMyIxrirex As New List(Of String)
    Public ImmaginiBenvenuto As New List(Of Object())
    Public GiorniSettimana As New List(Of Object())
    Public ElencoAzioniBenvenuto As New List(Of String)
    Public TipiNotifica As New List(Of Object())
    Public TipiRipetizioni As New List(Of String)
    Public TipiTempoPromemoria As New List(Of String)
    Public TipiPosponi As New List(Of String)
    Public Costanti As New Dictionary(Of String, Object)

#Region "Tabelle database"
    ''' <summary>
    ''' These string-keyed dictionaries, and BoxData and BoxAlbero below, are not filled by
    ''' Inizializza.
    ''' </summary>
    Public ElencoTabelleDB As New Dictionary(Of String, CTabellaDB)
    Public SottoTabelle As New Dictionary(Of String, CBOXSottoTabella)
#End Region


    Public BoxData As New Dictionary(Of String, CBoxData)
    Public BoxAlbero As New Dictionary(Of String, CBoxAlbero)

#Region "Categorie"
    ''' <summary>
    ''' Only appends and never clears, so each list keeps the order shown here; running it twice on
    ''' the same instance doubles every list and then fails on TipiIconeMenu.
    ''' </summary>
    Public Sub Inizializza()

        '------------------------------------------------------------------CATEGORIE CLIENT MYNIOS
        Dim Newdatcategoriabitwise As New DatCategoriaBitWise
        ' Client categories use powers of two, 1 to 16, so several can be combined into one mask
        ' with Or; for example WINDOWS (1) Or MOBILE (4) gives 5, and each bit can be tested back
        ' with And.
        Newdatcategoriabitwise.NomeCategoria = NT.TR("WINDOWS")
        Newdatcategoriabitwise.Indicebitwise = 1
        CategorieClient.Add(Newdatcategoriabitwise)

        Newdatcategoriabitwise = New DatCategoriaBitWise
        Newdatcategoriabitwise.NomeCategoria = NT.TR("WEB")
        Newdatcategoriabitwise.Indicebitwise = 2
        CategorieClient.Add(Newdatcategoriabitwise)

        Newdatcategoriabitwise = New DatCategoriaBitWise
        Newdatcategoriabitwise.NomeCategoria = NT.TR("MOBILE")
        Newdatcategoriabitwise.Indicebitwise = 4
        CategorieClient.Add(Newdatcategoriabitwise)

        Newdatcategoriabitwise = New DatCategoriaBitWise
        Newdatcategoriabitwise.NomeCategoria = NT.TR("TELEPHONE")
        Newdatcategoriabitwise.Indicebitwise = 8
        CategorieClient.Add(Newdatcategoriabitwise)

        Newdatcategoriabitwise = New DatCategoriaBitWise
        Newdatcategoriabitwise.NomeCategoria = NT.TR("TABLET")
        Newdatcategoriabitwise.Indicebitwise = 16
        CategorieClient.Add(Newdatcategoriabitwise)


        '------------------------------------------------------------------CATEGORIE SO Licensekey

        Newdatcategoriabitwise = New DatCategoriaBitWise
        ' Operating-system names are literal text that does not pass through NT.TR. They reuse the
        ' bit values 1 to 8 in a separate list, so a mask built from this list must not be mixed
        ' with one built from CategorieClient.
        Newdatcategoriabitwise.NomeCategoria = "Windows"
        Newdatcategoriabitwise.Indicebitwise = 1
        CategorieSO.Add(Newdatcategoriabitwise)

        Newdatcategoriabitwise = New DatCategoriaBitWise
        Newdatcategoriabitwise.NomeCategoria = "Web"
        Newdatcategoriabitwise.Indicebitwise = 2
        CategorieSO.Add(Newdatcategoriabitwise)

        Newdatcategoriabitwise = New DatCategoriaBitWise
        Newdatcategoriabitwise.NomeCategoria = "Android"
        Newdatcategoriabitwise.Indicebitwise = 4
        CategorieSO.Add(Newdatcategoriabitwise)

        Newdatcategoriabitwise = New DatCategoriaBitWise
        Newdatcategoriabitwise.NomeCategoria = "Ios"
        Newdatcategoriabitwise.Indicebitwise = 8
        CategorieSO.Add(Newdatcategoriabitwise)

#End Region

#Region "Agenda"
        '’******************************************************************************************''******************************************
        '’***********************************************************AGENDA************************************************************************
        TipiRipetizioni.Add(NT.TR("NEVER"))
        ' Nine repeat choices with NEVER first, stored only as translated text, so an entry
        ' carries nothing besides its label and its index.
        TipiRipetizioni.Add(NT.TR("EVERYDAY"))
        TipiRipetizioni.Add(NT.TR("EVERYWEEK"))
        TipiRipetizioni.Add(NT.TR("EVERYMONTH"))
        TipiRipetizioni.Add(NT.TR("EVERYYEAR"))
        TipiRipetizioni.Add(NT.TR("EVERY2YEAR"))
        TipiRipetizioni.Add(NT.TR("EVERY3YEAR"))
        TipiRipetizioni.Add(NT.TR("EVERY4YEAR"))
        TipiRipetizioni.Add(NT.TR("EVERY5YEAR"))

        ' Nine snooze choices whose keys run from 5 minutes to 1 week. As in the other agenda
        ' lists, only the label and its position exist here.
        TipiPosponi.Add(NT.TR("BETWEEN5MINUTE"))
        TipiPosponi.Add(NT.TR("BETWEEN10MINUTE"))
        TipiPosponi.Add(NT.TR("BETWEEN30MINUTE"))
        TipiPosponi.Add(NT.TR("BETWEEN1HOUR"))
        TipiPosponi.Add(NT.TR("BETWEEN2HOUR"))
        TipiPosponi.Add(NT.TR("BETWEEN12HOUR"))
        TipiPosponi.Add(NT.TR("BETWEEN1DAY"))
        TipiPosponi.Add(NT.TR("BETWEEN2DAY"))
        TipiPosponi.Add(NT.TR("BETWEEN1WEEK"))

        ' Ten reminder offsets starting with BEFORE0MINUTE. That is one more entry than
        ' TipiPosponi, so equal indexes in the two lists do not refer to matching times.
        TipiTempoPromemoria.Add(NT.TR("BEFORE0MINUTE"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE5MINUTE"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE10MINUTE"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE30MINUTE"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE1HOUR"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE2HOUR"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE12HOUR"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE1DAY"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE2DAY"))
        TipiTempoPromemoria.Add(NT.TR("BEFORE1WEEK"))

        ' Each entry is a label, a CNotifica.TipiNotifica value and a third integer; only OPENCARD
        ' carries 1, and the other three carry 0.
        TipiNotifica.Add({NT.TR("NOTHINGB"), CNotifica.TipiNotifica.Nessuna, 0})
        TipiNotifica.Add({NT.TR("NOTICE"), CNotifica.TipiNotifica.Avviso, 0})
        TipiNotifica.Add({NT.TR("MAIL"), CNotifica.TipiNotifica.Mail, 0})
        TipiNotifica.Add({NT.TR("OPENCARD"), CNotifica.TipiNotifica.ApriScheda, 1})

        ' Starting from Sunday matches the numeric order of DayOfWeek (Sunday = 0 to Saturday =
        ' 6), so an entry's index equals the integer value of the DayOfWeek it holds.
        GiorniSettimana.Add({NT.TR("SUNDAY"), DayOfWeek.Sunday})
        GiorniSettimana.Add({NT.TR("MONDAY"), DayOfWeek.Monday})
        GiorniSettimana.Add({NT.TR("TUESDAY"), DayOfWeek.Tuesday})
        GiorniSettimana.Add({NT.TR("WEDNESDAY"), DayOfWeek.Wednesday})
        GiorniSettimana.Add({NT.TR("THURSDAY"), DayOfWeek.Thursday})
        GiorniSettimana.Add({NT.TR("FRIDAY"), DayOfWeek.Friday})
        GiorniSettimana.Add({NT.TR("SATURDAY"), DayOfWeek.Saturday})

        '’**************************************************************************************************************************************
        '’***********************************************************FINE AGENDA********************************************************************
        '’**************************************************************************************************************************************
#End Region

#Region "Moduli, report e formato tabelle"
        ' Pairs of translated label and TipoReport value, with NOTHINGA and TipoReport.Nessuno at
        ' index 0.
        TipiReport.Add({NT.TR("NOTHINGA"), TipoReport.Nessuno})
        TipiReport.Add({NT.TR("REPORT1"), TipoReport.SommaValori_STAB})
        TipiReport.Add({NT.TR("REPORT2"), TipoReport.ValoriSottoTabella_STAB})
        TipiReport.Add({NT.TR("REPORT3"), TipoReport.SommaValori})
        TipiReport.Add({NT.TR("REPORT4"), TipoReport.ValoriSottoTabella})
        TipiReport.Add({NT.TR("REPORT5"), TipoReport.ValoriTabella_STAB})
        TipiReport.Add({NT.TR("REPORT6"), TipoReport.ValoriTabella})
        TipiReport.Add({NT.TR("SCRIPT"), TipoReport.Script})


        ' Same label/enum pair layout as TipiReport, here with TipoModulo values and NOTHINGA
        ' again at index 0.
        TipiTabelle.Add({NT.TR("NOTHINGA"), TipoModulo.Nessuno})
        TipiTabelle.Add({NT.TR("REGISTER"), TipoModulo.Anagrafica})
        TipiTabelle.Add({NT.TR("DOCUMENT"), TipoModulo.Documento})
        TipiTabelle.Add({NT.TR("AGENDA"), TipoModulo.Agenda})

#End Region
#Region "Benvenuto"

        ' Pairs of label and resource image. The first four labels go through NT.TR; the last four
        ' are fixed Italian text that stays the same whatever language NT.TR uses.
        ImmaginiBenvenuto.Add({NT.TR("NOTHINGB"), My.Resources.Resources.vuoto24})
        ImmaginiBenvenuto.Add({NT.TR("BASE"), My.Resources.Resources.sfondobenvenuto1})
        ImmaginiBenvenuto.Add({NT.TR("CLOTHING"), My.Resources.Resources.sfondobenvenuto2})
        ImmaginiBenvenuto.Add({NT.TR("WORKINSTRU"), My.Resources.Resources.sfondobenvenuto3})
        ImmaginiBenvenuto.Add({"Produzione", My.Resources.Resources.sfondobenvenuto4})
        ImmaginiBenvenuto.Add({"Crm", My.Resources.Resources.sfondobenvenuto5})
        ImmaginiBenvenuto.Add({"Agente di commercio", My.Resources.Resources.sfondobenvenuto6})
        ImmaginiBenvenuto.Add({"Interventi tecnici", My.Resources.Resources.sfondobenvenuto7})

        ' Eight action labels stored as text only; no enum accompanies them, so each action is
        ' known just by its index.
        ElencoAzioniBenvenuto.Add(NT.TR("NOTHINGB"))
        ElencoAzioniBenvenuto.Add(NT.TR("OPENOPTION"))
        ElencoAzioniBenvenuto.Add(NT.TR("NEWCARD"))
        ElencoAzioniBenvenuto.Add(NT.TR("OPENLINK"))
        ElencoAzioniBenvenuto.Add(NT.TR("OPENLINK"))
        ElencoAzioniBenvenuto.Add(NT.TR("ADDTEMPLATE"))
        ElencoAzioniBenvenuto.Add(NT.TR("OPENYOUTDATA"))
        ElencoAzioniBenvenuto.Add(NT.TR("GOTOUPCLOUD"))

#End Region

        ' Ten category labels with NOTHINGCAT first, kept as plain text in insertion order.
        TipiMyIxrirex.Add(NT.TR("NOTHINGCAT"))
        TipiMyIxrirex.Add(NT.TR("PACKAGE"))
        TipiMyIxrirex.Add(NT.TR("REPORT"))
        TipiMyIxrirex.Add(NT.TR("TOOL"))
        TipiMyIxrirex.Add(NT.TR("LOCALKEY"))
        TipiMyIxrirex.Add(NT.TR("GLOBALKEY"))
        TipiMyIxrirex.Add(NT.TR("USERKEY"))
        TipiMyIxrirex.Add(NT.TR("PRINTER"))
        TipiMyIxrirex.Add(NT.TR("LICENSE"))
        TipiMyIxrirex.Add(NT.TR("LICENSECLOUD"))

#Region "Indici icone"
        ' Keyed by the strings "0" to "34" rather than by integers, so a lookup must pass the
        ' index as text. Each value is a translated label followed by four resource images.
        ' Dictionary.Add throws ArgumentException on a repeated key, which is what stops a second
        ' Inizializza call here.
        TipiIconeMenu.Add("0", {NT.TR("NOTHINGB"), My.Resources.Resources.vuoto24, My.Resources.Resources.vuoto24, My.Resources.Resources.vuoto50, My.Resources.Resources.vuoto50})
        TipiIconeMenu.Add("1", {NT.TR("NOMINATIVE"), My.Resources.Resources.A24B, My.Resources.Resources.A24N, My.Resources.Resources.A50G, My.Resources.Resources.A50B})
        TipiIconeMenu.Add("2", {NT.TR("CUSTOMER"), My.Resources.Resources.B24B, My.Resources.Resources.B24N, My.Resources.Resources.B50G, My.Resources.Resources.B50B})
        TipiIconeMenu.Add("3", {NT.TR("SUPPLIER"), My.Resources.Resources.C24B, My.Resources.Resources.C24N, My.Resources.Resources.C50G, My.Resources.Resources.C50B})
        TipiIconeMenu.Add("4", {NT.TR("VECTOR"), My.Resources.Resources.D24B, My.Resources.Resources.D24N, My.Resources.Resources.D50G, My.Resources.Resources.D50B})
        TipiIconeMenu.Add("5", {NT.TR("DOCUMENT"), My.Resources.Resources.E24B, My.Resources.Resources.E24N, My.Resources.Resources.E50G, My.Resources.Resources.E50B})
        TipiIconeMenu.Add("6", {NT.TR("QUOTE"), My.Resources.Resources.H24B, My.Resources.Resources.H24N, My.Resources.Resources.H50G, My.Resources.Resources.H50B})
        TipiIconeMenu.Add("7", {NT.TR("ORDER"), My.Resources.Resources.G24B, My.Resources.Resources.G24N, My.Resources.Resources.G50G, My.Resources.Resources.G50B})
        TipiIconeMenu.Add("8", {NT.TR("DDT"), My.Resources.Resources.F24B, My.Resources.Resources.F24N, My.Resources.Resources.F50G, My.Resources.Resources.F50B})
        TipiIconeMenu.Add("9", {NT.TR("CONTRACT"), My.Resources.Resources.I24B, My.Resources.Resources.I24N, My.Resources.Resources.I50G, My.Resources.Resources.I50B})
        TipiIconeMenu.Add("10", {NT.TR("INVOICE"), My.Resources.Resources.L24B, My.Resources.Resources.L24N, My.Resources.Resources.L50G, My.Resources.Resources.L50B})
        TipiIconeMenu.Add("11", {NT.TR("PEN"), My.Resources.Resources.M24B, My.Resources.Resources.M24N, My.Resources.Resources.M50G, My.Resources.Resources.M50B})
        TipiIconeMenu.Add("12", {NT.TR("BOOK"), My.Resources.Resources.N24B, My.Resources.Resources.N24N, My.Resources.Resources.N50G, My.Resources.Resources.N50B})
        TipiIconeMenu.Add("13", {NT.TR("PHONEBOOK"), My.Resources.Resources.O24B, My.Resources.Resources.O24N, My.Resources.Resources.O50G, My.Resources.Resources.O50B})
        TipiIconeMenu.Add("14", {NT.TR("CALENDAR"), My.Resources.Resources.P24B, My.Resources.Resources.P24N, My.Resources.Resources.P50G, My.Resources.Resources.P50B})
        TipiIconeMenu.Add("15", {NT.TR("WORLD"), My.Resources.Resources.Q24B, My.Resources.Resources.Q24N, My.Resources.Resources.Q50G, My.Resources.Resources.Q50B})
        TipiIconeMenu.Add("16", {NT.TR("CALCULATOR"), My.Resources.Resources.R24B, My.Resources.Resources.R24N, My.Resources.Resources.R50G, My.Resources.Resources.R50B})
        TipiIconeMenu.Add("17", {NT.TR("BANK"), My.Resources.Resources.S24B, My.Resources.Resources.S24N, My.Resources.Resources.S50G, My.Resources.Resources.S50B})
        TipiIconeMenu.Add("18", {NT.TR("MONEY"), My.Resources.Resources.T24B, My.Resources.Resources.T24N, My.Resources.Resources.T50G, My.Resources.Resources.T50B})
        TipiIconeMenu.Add("19", {NT.TR("PIGGYBANK"), My.Resources.Resources.U24B, My.Resources.Resources.U24N, My.Resources.Resources.U50G, My.Resources.Resources.U50B})
        TipiIconeMenu.Add("20", {NT.TR("PAPERCLIP"), My.Resources.Resources.V24B, My.Resources.Resources.V24N, My.Resources.Resources.V50G, My.Resources.Resources.V50B})
        TipiIconeMenu.Add("21", {NT.TR("SMARTPHONE"), My.Resources.Resources.Z24B, My.Resources.Resources.Z24N, My.Resources.Resources.Z50G, My.Resources.Resources.Z50B})
        TipiIconeMenu.Add("22", {NT.TR("CAMERA"), My.Resources.Resources.ZA24B, My.Resources.Resources.ZA24N, My.Resources.Resources.ZA50G, My.Resources.Resources.ZA50B})
        TipiIconeMenu.Add("23", {NT.TR("SCREWDRIVER"), My.Resources.Resources.ZB24B, My.Resources.Resources.ZB24N, My.Resources.Resources.ZB50G, My.Resources.Resources.ZB50B})
        TipiIconeMenu.Add("24", {NT.TR("WRENCH"), My.Resources.Resources.ZC24B, My.Resources.Resources.ZC24N, My.Resources.Resources.ZC50G, My.Resources.Resources.ZC50B})
        TipiIconeMenu.Add("25", {NT.TR("HAMMER"), My.Resources.Resources.ZD24B, My.Resources.Resources.ZD24N, My.Resources.Resources.zd50G, My.Resources.Resources.ZD50B})
        TipiIconeMenu.Add("26", {NT.TR("SQUARE"), My.Resources.Resources.ZE24B, My.Resources.Resources.ZE24N, My.Resources.Resources.ZE50G, My.Resources.Resources.ZE50B})
        TipiIconeMenu.Add("27", {NT.TR("CIRCLE"), My.Resources.Resources.ZF24B, My.Resources.Resources.ZF24N, My.Resources.Resources.ZF50G, My.Resources.Resources.ZF50B})
        TipiIconeMenu.Add("28", {NT.TR("STAR"), My.Resources.Resources.ZG24B, My.Resources.Resources.ZG24N, My.Resources.Resources.ZG50G, My.Resources.Resources.ZG50B})
        TipiIconeMenu.Add("29", {NT.TR("SPHERE"), My.Resources.Resources.ZH24B, My.Resources.Resources.ZH24N, My.Resources.Resources.ZH50G, My.Resources.Resources.ZH50B})
        TipiIconeMenu.Add("30", {NT.TR("OBJECTS"), My.Resources.Resources.ZI24B, My.Resources.Resources.ZI24N, My.Resources.Resources.ZI50G, My.Resources.Resources.ZI50B})
        TipiIconeMenu.Add("31", {NT.TR("GEAR"), My.Resources.Resources.ZL24B, My.Resources.Resources.ZL24N, My.Resources.Resources.ZL50G, My.Resources.Resources.ZL50B})
        TipiIconeMenu.Add("32", {NT.TR("CLOUD"), My.Resources.Resources.ZM24B, My.Resources.Resources.ZM24N, My.Resources.Resources.ZM50G, My.Resources.Resources.ZM50B})
        TipiIconeMenu.Add("33", {NT.TR("VIDEOCAM"), My.Resources.Resources.ZN24B, My.Resources.Resources.ZN24N, My.Resources.Resources.ZN50G, My.Resources.Resources.ZN50B})
        TipiIconeMenu.Add("34", {NT.TR("SMILE"), My.Resources.Resources.ZO24B, My.Resources.Resources.ZO24N, My.Resources.Resources.ZO50G, My.Resources.Resources.ZO50B})
#End Region
    End Sub

#Region "DateRange"

    ''' <summary>
    ''' Restituisce il lunedi della settimana passata come parametro
    ''' </summary>
    Public Function TrovaLunedi(Data As Date) As Date
        ' Sunday is value 0 in DayOfWeek, so the general formula below would land on the following
        ' Monday; going back 6 days keeps Sunday as the last day of a Monday-to-Sunday week.
        If Data.DayOfWeek = DayOfWeek.Sunday Then
            ' Taking .Date drops the time of day, so the result is midnight.
            Return Data.AddDays(-6).Date
        Else
            ' Subtracting the weekday value and adding one reaches Monday: Wednesday 2024-05-15
            ' has value 3, and AddDays(-2) gives Monday 2024-05-13.
            Return Data.AddDays(-Data.DayOfWeek + 1).Date
        End If
    End Function

    ''' <summary>
    ''' Restituisce la domenica della settimana passata come parametro
    ''' </summary>
    Public Function TrovaDomenica(Data As Date) As Date
        If Data.DayOfWeek = DayOfWeek.Sunday Then
            ' On a Sunday DayOfWeek is 0, so AddDays adds nothing and the same date is returned at
            ' midnight.
            Return Data.AddDays(Data.DayOfWeek).Date
        Else
            ' Adding 7 minus the weekday value reaches the coming Sunday: Wednesday 2024-05-15 (3)
            ' plus 4 days gives Sunday 2024-05-19. The result is midnight, so a caller that needs
            ' the end of that day must set the time itself, as RangeData does.
            Return Data.AddDays(7 - Data.DayOfWeek).Date
        End If
    End Function

    ''' <summary>
    ''' Refrestituisce le date per fare i parametri della query in formato STRINGAE
    ''' </summary>
    Public Function RangeDataSQL(Data As Date, Periodo As TipoPeriodo) As List(Of String)
        Dim Data1, Data2 As String
        ' Delegates to RangeData and converts both bounds with NT.NDATA. For a TipoPeriodo that
        ' RangeData does not handle, the returned list is empty and .Item(0) throws
        ' ArgumentOutOfRangeException.
        With RangeData(Data, Periodo)
            Data1 = NT.NDATA(.Item(0))
            Data2 = NT.NDATA(.Item(1))
        End With
        ' Returned as a two-element list with the start first.
        Return {Data1, Data2}.ToList
    End Function

    ''' <summary>
    ''' Refrestituisce le date per fare i parametri della query in formato DATE
    ''' </summary>
    Public Function RangeData(Data As Date, Periodo As TipoPeriodo) As List(Of Date)
        ' Every handled branch adds the start (00:00:00) and then the end (23:59:59) of its
        ' period, so index 0 is the lower bound. A value that matches no Case leaves the list
        ' empty.
        Dim Periodi As New List(Of Date)

        ' Every bound is derived from the current clock through Now().
        Select Case Periodo

            Case TipoPeriodo.GiornoCorrente
                ' Now() is read once here, so both bounds fall on the same day.
                With Now()
                    Periodi.Add(New Date(.Year, .Month, .Day, 0, 0, 0))
                    Periodi.Add(New Date(.Year, .Month, .Day, 23, 59, 59))
                End With

            Case TipoPeriodo.Giornoprima
                Dim Inizio As New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                Dim Fine As New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
                ' Subtracting whole days from the midnight and 23:59:59 bounds keeps the times and
                ' rolls back across month and year ends; for example, 1 March gives the last day
                ' of February.
                Periodi.Add(Inizio.AddDays(-1))
                Periodi.Add(Fine.AddDays(-1))

            Case TipoPeriodo.Giorno2Prima
                Dim Inizio As New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                Dim Fine As New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
                ' Built the same way as the previous day, but two days back.
                Periodi.Add(Inizio.AddDays(-2))
                Periodi.Add(Fine.AddDays(-2))

            Case TipoPeriodo.SettimanaCorrente
                ' TrovaLunedi and TrovaDomenica return midnight dates; the New Date calls below
                ' set the end to 23:59:59 so that the whole Sunday is included.
                Dim Lunedi As Date = TrovaLunedi(Now())
                Dim Domenica As Date = TrovaDomenica(Now())
                Dim Data1 As New Date(Lunedi.Year, Lunedi.Month, Lunedi.Day, 0, 0, 0)
                Dim Data2 As New Date(Domenica.Year, Domenica.Month, Domenica.Day, 23, 59, 59)
                Periodi.Add(Data1)
                Periodi.Add(Data2)

            Case TipoPeriodo.SettimanaPrima
                ' Moving back 7 days first and then finding that day's Monday and Sunday gives the
                ' complete previous week, whichever weekday today is.
                Dim Giorno As Date = Now().AddDays(-7)
                Dim Lunedi As Date = TrovaLunedi(Giorno)
                Dim Domenica As Date = TrovaDomenica(Giorno)
                Dim Data1 As New Date(Lunedi.Year, Lunedi.Month, Lunedi.Day, 0, 0, 0)
                Dim Data2 As New Date(Domenica.Year, Domenica.Month, Domenica.Day, 23, 59, 59)
                Periodi.Add(Data1)
                Periodi.Add(Data2)

            Case TipoPeriodo.Settimana2Prima
                ' Same as the previous week, starting 14 days back.
                Dim Giorno As Date = Now().AddDays(-14)
                Dim Lunedi As Date = TrovaLunedi(Giorno)
                Dim Domenica As Date = TrovaDomenica(Giorno)
                Dim Data1 As New Date(Lunedi.Year, Lunedi.Month, Lunedi.Day, 0, 0, 0)
                Dim Data2 As New Date(Domenica.Year, Domenica.Month, Domenica.Day, 23, 59, 59)
                Periodi.Add(Data1)
                Periodi.Add(Data2)

            Case TipoPeriodo.MeseCorrente
                Periodi.Add(New Date(Now.Year, Now.Month, 1, 0, 0, 0))
                ' Building the 1st at 23:59:59, adding a month and removing a day gives the last
                ' day of the month at 23:59:59 without needing month lengths: 1 Feb 2024 23:59:59
                ' becomes 1 Mar, then 29 Feb 2024 23:59:59.
                Dim Data1 As New Date(Now.Year, Now.Month, 1, 23, 59, 59)
                Periodi.Add(Data1.AddMonths(1).AddDays(-1))

            Case TipoPeriodo.MesePrima
                Dim Mese As Date = Now()
                ' AddMonths clamps the day to the target month's length (31 March becomes 29 or 28
                ' February). Only Year and Month are used afterwards, so the clamped day does not
                ' matter, and January rolls back to December of the previous year.
                Mese = Mese.AddMonths(-1)
                Periodi.Add(New Date(Mese.Year, Mese.Month, 1, 0, 0, 0))
                Dim Data2 As New Date(Mese.Year, Mese.Month, 1, 23, 59, 59)
                Periodi.Add(Data2.AddMonths(1).AddDays(-1))


            Case TipoPeriodo.Mese2Prima
                Dim Mese As Date = Now()
                ' Two months back; the start and end are then built as for MesePrima.
                Mese = Mese.AddMonths(-2)
                Periodi.Add(New Date(Mese.Year, Mese.Month, 1, 0, 0, 0))
                Dim Data2 As New Date(Mese.Year, Mese.Month, 1, 23, 59, 59)
                Periodi.Add(Data2.AddMonths(1).AddDays(-1))

            Case TipoPeriodo.AnnoCorrente
                ' Calendar-year bounds are fixed dates, 1 January 00:00:00 to 31 December
                ' 23:59:59, which exist in every year, so no clamping is needed.
                Periodi.Add(New Date(Now.Year, 1, 1, 0, 0, 0))
                Periodi.Add(New Date(Now.Year, 12, 31, 23, 59, 59))

            Case TipoPeriodo.AnnoPrima
                ' Same fixed bounds, with the year reduced by one; Anno2Prima below reduces it by
                ' two.
                Periodi.Add(New Date(Now.Year - 1, 1, 1, 0, 0, 0))
                Periodi.Add(New Date(Now.Year - 1, 12, 31, 23, 59, 59))

            Case TipoPeriodo.Anno2Prima
                Periodi.Add(New Date(Now.Year - 2, 1, 1, 0, 0, 0))
                Periodi.Add(New Date(Now.Year - 2, 12, 31, 23, 59, 59))
        End Select
        Return Periodi
    End Function


    ''' <summary>
    ''' Builds a new dictionary on each call, keyed by translated label, with a one-element Object
    ''' array holding the TipoPeriodo. Entries are added as current, previous and two-back groups.
    ''' Dictionary.Add throws ArgumentException if two keys translate to the same text.
    ''' </summary>
    Public Function ElencoPeriodi() As Dictionary(Of String, Object())
        Dim Elenco As New Dictionary(Of String, Object())

        Elenco.Add(NT.TR("CURRENTDAY"), {TipoPeriodo.GiornoCorrente})
        Elenco.Add(NT.TR("CURRENTWEEK"), {TipoPeriodo.SettimanaCorrente})
        Elenco.Add(NT.TR("CURRENTMONTH"), {TipoPeriodo.MeseCorrente})
        Elenco.Add(NT.TR("CURRENTYEAR"), {TipoPeriodo.AnnoCorrente})

        Elenco.Add(NT.TR("LASTDAY"), {TipoPeriodo.Giornoprima})
        Elenco.Add(NT.TR("LASTWEEK"), {TipoPeriodo.SettimanaPrima})
        Elenco.Add(NT.TR("LASTMONTH"), {TipoPeriodo.MesePrima})
        Elenco.Add(NT.TR("LASTYEAR"), {TipoPeriodo.AnnoPrima})

        Elenco.Add(NT.TR("LAST2DAY"), {TipoPeriodo.Giorno2Prima})
        Elenco.Add(NT.TR("LAST2WEEK"), {TipoPeriodo.Settimana2Prima})
        Elenco.Add(NT.TR("LAST2MONTH"), {TipoPeriodo.Mese2Prima})
        Elenco.Add(NT.TR("LAST2YEAR"), {TipoPeriodo.Anno2Prima})

        Return Elenco
    End Function

    ''' <summary>
    ''' Keys are fixed codes "data", "ora" and "dataora", and the values are one-element arrays
    ''' holding the translated label, so the codes stay the same in every language.
    ''' </summary>
    Public Function ElencoFormatiData() As Dictionary(Of String, Object())
        Dim Elenco As New Dictionary(Of String, Object())

        Elenco.Add("data", {NT.TR("DATE")})
        Elenco.Add("ora", {NT.TR("HOUR")})
        Elenco.Add("dataora", {NT.TR("DATEHOUR")})

        Return Elenco
    End Function

#End Region

End Class
