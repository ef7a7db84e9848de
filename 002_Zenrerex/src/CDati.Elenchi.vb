' Builds lookup dictionaries for the rest of CDati: prints, root trees, archives, constants and
' exportable fields are read from metadata tables through Sistema.Tabella, while field types and
' cultures come from fixed lists and the .NET culture catalog. CampiBase seeds the special columns
' every record carries, ControllaNull turns database nulls into usable defaults, and the Recupera
' functions return the next free index. ElencoTipoValute keeps its result in the shared
' ElencoValute field, so the culture scan runs only while that field is Nothing. GruppoCampo
' expects the dictionary built by ElencoTipoCampi.
Imports DevExpress.Utils.Zip
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGauges.Core.Base
Imports DevExpress.XtraVerticalGrid.Rows
Imports MoonSharp.Interpreter
Imports Zenrerex.Documenti
Imports System.IO
Imports System.Globalization
Partial Class CDati

    ''' <summary>
    ''' Returns the prints of one table, keyed by gguid and ordered by printname, each value being
    ''' {printname, printtype}; rows with eli&lt;&gt;0 are excluded by the query and rows whose
    ''' displayable fails NT.NPER are skipped. The table name is quoted by doubling single quotes,
    ''' so a name like O'Neil stays one literal; a repeated gguid would make Add throw.
    ''' </summary>
    Public Function ElencoStampe(Sistema As CSistema, NomeTabella As String) As Dictionary(Of String, Object())
        ElencoStampe = New Dictionary(Of String, Object())

        Dim Tab As DataTable = Sistema.Tabella("SELECT gguid,printname,printtype,displayable FROM so_prints WHERE [tablename]='" & Replace(NomeTabella, "'", "''") & "' AND eli=0 ORDER BY printname")

        For Each r As DataRow In Tab.Rows
            If NT.NPER(r("displayable")) Then
                ElencoStampe.Add(r("gguid"), New Object() {r("printname"), r("printtype")})
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns root trees only (root=1, eli=0), keyed by gguid with nodename as the value, in ind
    ''' order.
    ''' </summary>
    Public Function ElencoAlberi(Sistema As CSistema) As Dictionary(Of String, String)
        Dim Tab As DataTable = Sistema.Tabella("SELECT gguid,nodename FROM so_trees WHERE root=1 AND eli=0 ORDER BY ind")
        ElencoAlberi = New Dictionary(Of String, String)

        For Each r As DataRow In Tab.Rows
            If r.RowState <> DataRowState.Deleted Then 'Trovato caso in cui la'riga appena cancellata viene inserita nella chiave come payload azzerati
                ElencoAlberi.Add(r("gguid"), r("nodename"))
            End If
        Next
    End Function

    ''' <summary>
    ''' Maps each archive of a table to its arcindex, keyed by name and index joined with a pipe.
    ''' </summary>
    Public Function ElencoArchivi(Sistema As CSistema, NomeTabella As String) As Dictionary(Of String, Integer)
        Dim Tab As DataTable = Sistema.Tabella("SELECT archivename,arcindex FROM so_archives WHERE tablename='" & Replace(NomeTabella, "'", "''") & "' AND eli=0 ORDER BY ind")
        ElencoArchivi = New Dictionary(Of String, Integer)

        For Each r As DataRow In Tab.Rows
            If r.RowState <> DataRowState.Deleted Then  'Trovato caso in cui la'riga appena cancellata viene inserita nella chiave come payload azzerati
                ' A row for Storico with arcindex 2 gives the key "Storico|2"; when the same name
                ' and index repeat, the first row in ind order is kept and later copies are
                ' skipped instead of making Add throw.
                If ElencoArchivi.ContainsKey(r("archivename") & "|" & r("arcindex")) Then
                Else
                    ElencoArchivi.Add(r("archivename") & "|" & r("arcindex"), CInt(r("arcindex")))
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' Returns every constant with eli=0 as constantkey to constantvalue; when a key repeats, the
    ''' row with the lower ind wins because rows arrive sorted by ind.
    ''' </summary>
    Public Function ElencoCostanti(Sistema As CSistema) As Dictionary(Of String, Object)
        Dim Tab As DataTable = Sistema.Tabella("SELECT * FROM so_constant WHERE eli=0 ORDER BY ind")
        ElencoCostanti = New Dictionary(Of String, Object)

        For Each r As DataRow In Tab.Rows
            If r.RowState <> DataRowState.Deleted Then  'Trovato caso in cui la'riga appena cancellata viene inserita nella chiave come payload azzerati
                If ElencoCostanti.ContainsKey(r("constantkey")) Then
                Else
                    ElencoCostanti.Add(r("constantkey"), r("constantvalue"))
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' Single-table form: wraps the name in a one-item list and delegates to the list overload.
    ''' </summary>
    Public Function ElencoCampiFileXEsportazione(Sistema As CSistema, NomeTabella As String) As Dictionary(Of String, List(Of Object()))
        Dim Lista As New List(Of String)

        Lista.Add(NomeTabella)
        Return ElencoCampiFileXEsportazione(Sistema, Lista)
    End Function
    ''' <summary>
    ''' Groups fields with fieldtype 2, 30 or 28 by their tablename, each entry being {fieldname,
    ''' fieldtype}; this query does not filter on eli. An empty list gives an empty dictionary.
    ''' </summary>
    Public Function ElencoCampiFileXEsportazione(Sistema As CSistema, NomeTabelle As List(Of String)) As Dictionary(Of String, List(Of Object()))
        Dim d As New Dictionary(Of String, List(Of Object()))
        Dim Tab As DataTable

        For Each Item As String In NomeTabelle
            Tab = Nothing
            ' The "*welcome*" marker runs no query and only adds an empty list under its own key,
            ' so passing it twice would make Add throw.
            If Item = "*welcome*" Then
                d.Add("*welcome*", New List(Of Object()))
            ElseIf Item = "*" Then
                ' "*" reads matching fields of every table; results merge into lists already
                ' created for tables named earlier in NomeTabelle.
                Tab = Sistema.Tabella("SELECT * From so_fields WHERE (fieldtype=2 or fieldtype=30 or fieldtype=28)")
            Else
                Tab = Sistema.Tabella("SELECT * From so_fields WHERE  tablename ='" & Replace(Item, "'", "''") & "' and (fieldtype=2 or fieldtype=30 or fieldtype=28)")
            End If

            ' Tab stays Nothing only for the "*welcome*" marker, which skips the grouping loop.
            If Not IsNothing(Tab) Then
                For Each r As DataRow In Tab.Rows
                    If Not d.ContainsKey(r("tablename")) Then
                        d.Add(r("tablename"), New List(Of Object()))
                    End If
                    d.Item(r("tablename")).Add(New Object() {r("fieldname"), r("fieldtype")})
                Next
            End If
        Next

        Return d
    End Function

    ''' <summary>
    ''' Maps each specific culture name to {NativeName, ISO currency code}; for example it-IT gives
    ''' {"italiano (Italia)", "EUR"}. The result is cached in ElencoValute, so only the first call
    ''' enumerates cultures.
    ''' </summary>
    Public Function ElencoTipoValute() As Dictionary(Of String, Object())
        If Not IsNothing(ElencoValute) Then Return ElencoValute

        Dim Dati As New Dictionary(Of String, Object())
        Dim d As New Dictionary(Of String, Dictionary(Of String, String))

        ' Cultures whose LCID cannot build a RegionInfo throw; the empty Catch skips them, so only
        ' cultures with a region appear.
        For Each Cultura As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)
            Dim Info As RegionInfo
            Try
                If Not Cultura.Equals(CultureInfo.InvariantCulture) Then Info = New RegionInfo(Cultura.LCID)
                If Not Cultura.Equals(CultureInfo.InvariantCulture) Then
                    ' Several cultures can share a name, so only the first one seen is added.
                    If Not Dati.ContainsKey(Cultura.TextInfo.CultureName) Then
                        Dati.Add(Cultura.TextInfo.CultureName, New Object() {Cultura.NativeName, New RegionInfo(Cultura.LCID).ISOCurrencySymbol})
                    End If

                    If Not d.ContainsKey(Cultura.NativeName) Then
                        Dim Item As New Dictionary(Of String, String)
                        Item.Add("CULT", Cultura.TextInfo.CultureName)
                        Dim x = New RegionInfo(Cultura.LCID)
                        Item.Add("CUR", x.ISOCurrencySymbol)
                        Item.Add("SIM", x.CurrencySymbol)
                        d.Add(Cultura.NativeName, Item)
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        ' Stored only after the full scan, so a call that ends with an exception leaves the cache
        ' empty and the next call rebuilds it.
        ElencoValute = Dati
        Return Dati
    End Function

    ''' <summary>
    ''' Linear search of a dictionary shaped like ElencoTipoCampi's output: finds the first entry
    ''' whose element 0 equals Tipo and returns its element 1. For Tipo = Firma the result is
    ''' GruppoCampi.Immagine. When no entry matches, including NumeroInteroBIG when that entry was
    ''' left out, the result is GruppoCampi.Nessuno.
    ''' </summary>
    Public Function GruppoCampo(Tipo As TipoCampo, ListaCampi As Dictionary(Of String, Object())) As GruppoCampi
        GruppoCampo = GruppoCampi.Nessuno
        ' Keys are copied into a list before looping, and the loop reads values through the
        ' dictionary by key.
        Dim Campi As New List(Of String)(ListaCampi.Keys)

        For Each Campo As String In Campi
            If ListaCampi(Campo)(0) = Tipo Then
                Return ListaCampi(Campo)(1)
            End If
        Next
        Return GruppoCampo
    End Function

    ''' <summary>
    ''' Builds the catalog of field types keyed by their translated label, each value being
    ''' {TipoCampo, GruppoCampi}. Several types share a group: Check counts as NumeroIntero, Colore
    ''' as Numero, ContatoreGlobale as Testo, Firma as Immagine. Because labels are keys, two labels
    ''' that translate to the same text would make Add throw.
    ''' </summary>
    Public Function ElencoTipoCampi(Optional Tutti As Boolean = False) As Dictionary(Of String, Object())
        Dim d As New Dictionary(Of String, Object())

        d.Add(NT.TR("TEXT"), New Object() {TipoCampo.Testo, GruppoCampi.Testo})
        d.Add(NT.TR("NOTE"), New Object() {TipoCampo.Nota, GruppoCampi.Testo})
        d.Add(NT.TR("MAIL"), New Object() {TipoCampo.Email, GruppoCampi.Testo})
        d.Add(NT.TR("TELEPHONE"), New Object() {TipoCampo.Telefono, GruppoCampi.Testo})
        d.Add(NT.TR("LINK"), New Object() {TipoCampo.Link, GruppoCampi.Testo})
        d.Add(NT.TR("LIST"), New Object() {TipoCampo.Elenco, GruppoCampi.Testo})
        d.Add(NT.TR("LISTCHECK"), New Object() {TipoCampo.ElencoCheck, GruppoCampi.Testo})
        d.Add(NT.TR("LISTUSER"), New Object() {TipoCampo.ElencoUtenti, GruppoCampi.Testo})
        d.Add(NT.TR("INTNUMBER"), New Object() {TipoCampo.NumeroIntero, GruppoCampi.NumeroIntero})
        ' Big integers are listed only when NT.SuperU is true or the caller passes Tutti = True;
        ' they fall into the Numero group, not NumeroIntero.
        If NT.SuperU Or Tutti Then d.Add(NT.TR("INTBNUMBER"), New Object() {TipoCampo.NumeroInteroBIG, GruppoCampi.Numero})
        d.Add(NT.TR("CHECK"), New Object() {TipoCampo.Check, GruppoCampi.NumeroIntero})
        d.Add(NT.TR("DECIMALNUMBER"), New Object() {TipoCampo.NumeroVirgola, GruppoCampi.Numero})
        d.Add(NT.TR("CURRENCY"), New Object() {TipoCampo.Valuta, GruppoCampi.Numero})
        d.Add(NT.TR("PERCENTAGE"), New Object() {TipoCampo.Percentuale, GruppoCampi.Numero})
        d.Add(NT.TR("COLOR"), New Object() {TipoCampo.Colore, GruppoCampi.Numero})
        d.Add(NT.TR("LISTSTATES"), New Object() {TipoCampo.ElencoStati, GruppoCampi.ElencoStati})
        d.Add(NT.TR("SEPARATOR"), New Object() {TipoCampo.Separatore, GruppoCampi.Separatore})
        d.Add(NT.TR("BUTTON"), New Object() {TipoCampo.Pulsante, GruppoCampi.Pulsante})
        d.Add(NT.TR("DATE"), New Object() {TipoCampo.Data, GruppoCampi.Data})
        d.Add(NT.TR("GEOGRAPHICLOCATION"), New Object() {TipoCampo.PosizioneGeografica, GruppoCampi.PosizioneGeografica})
        d.Add(NT.TR("SUBTABLE"), New Object() {TipoCampo.SottoTabella, GruppoCampi.SottoTabella})
        d.Add(NT.TR("VALUEALLOCATOR"), New Object() {TipoCampo.RipartitoreValore, GruppoCampi.RipartitoreValore})
        d.Add(NT.TR("GLOBALCOUNTER"), New Object() {TipoCampo.ContatoreGlobale, GruppoCampi.Testo})
        d.Add(NT.TR("DOCUMENTSTATE"), New Object() {TipoCampo.StatoDocumento, GruppoCampi.StatoDocumento})
        d.Add(NT.TR("TREE"), New Object() {TipoCampo.Albero, GruppoCampi.Albero})
        d.Add(NT.TR("IMAGE"), New Object() {TipoCampo.Immagine, GruppoCampi.Immagine})
        d.Add(NT.TR("SIGNATURE"), New Object() {TipoCampo.Firma, GruppoCampi.Immagine})
        d.Add(NT.TR("FILE"), New Object() {TipoCampo.File, GruppoCampi.File})

        Return d
    End Function

    ''' <summary>
    ''' Applies the same null mapping as ControllaNull, keyed on the column's .NET type.
    ''' </summary>
    Public Function ControllaNullSYNC(Colonna As DataColumn, ValoreCampo As Object) As Object
        Dim r As Object

        r = ValoreCampo
        Select Case Colonna.DataType.ToString
            Case "System.String"    ' tutti i tipi testo
                If IsDBNull(ValoreCampo) Then
                    r = ""
                Else
                    r = ValoreCampo
                End If

            Case "System.Double", "System.Int32", "System.Single"    ' i tipi numerici
                If IsDBNull(ValoreCampo) Then
                    r = 0
                Else
                    r = ValoreCampo
                End If

            Case "System.Boolean" ' tipo logico
                r = ValoreCampo

            Case "System.DateTime"    ' tutti i tipi data
                If IsDBNull(ValoreCampo) Then
                    r = ""
                Else
                    r = ValoreCampo
                End If

            ' Types not listed, such as Int64 or Decimal, show an error box and pass the value
            ' through unchanged.
            Case Else
                NT.CBOX("Tipo di dato " & Colonna.DataType.ToString & " non gestito! (ControllaNull)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                r = ValoreCampo
        End Select

        Return r
    End Function

    ''' <summary>
    ''' Replaces DBNull with a default that suits the column type: String and DateTime columns get
    ''' "", Double, Int32 and Single columns get 0. Boolean values pass through untouched, so a
    ''' DBNull there stays DBNull; non-null values of any type are returned as given.
    ''' </summary>
    Public Function ControllaNull(Colonna As DataColumn, ValoreCampo As Object) As Object
        Dim r As Object

        r = ValoreCampo
        Select Case Colonna.DataType.ToString
            Case "System.String"    ' tutti i tipi testo
                If IsDBNull(ValoreCampo) Then
                    r = ""
                Else
                    r = ValoreCampo
                End If

            Case "System.Double", "System.Int32", "System.Single"    ' i tipi numerici
                If IsDBNull(ValoreCampo) Then
                    r = 0
                Else
                    r = ValoreCampo
                End If

            Case "System.Boolean" ' tipo logico
                r = ValoreCampo

            Case "System.DateTime"    ' tutti i tipi data
                If IsDBNull(ValoreCampo) Then
                    r = ""
                Else
                    r = ValoreCampo
                End If

            ' Unhandled types show a modal message and return the original value, so callers can
            ' still get a DBNull back.
            Case Else
                NT.CBOX("Tipo di dato " & Colonna.DataType.ToString & " non gestito! (ControllaNull)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                r = ValoreCampo
        End Select

        Return r
    End Function


    ''' <summary>
    ''' Builds the fourteen special columns every record of TabellaDB carries, keyed by field name,
    ''' all with Indice 0 and Speciale True. Each ValoreCampoOLD is set equal to ValoreCampo, so a
    ''' freshly built set starts with no field marked as changed. Text fields start at "" and
    ''' numeric ones at 0. The only values taken from Sistema are uta, the current user ID as text,
    ''' and ut, the user name.
    ''' </summary>
    Public Function CampiBase(TabellaDB As CTabellaDB, Sistema As CSistema) As Dictionary(Of String, CCampoControllo)
        Dim d As New Dictionary(Of String, CCampoControllo)
        Dim CC As CCampoControllo

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "gguid"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = ""
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "tid"
        CC.NomeTabella = TabellaDB.NomeTabella
        ' tid is held as a decimal number, unlike the integer eli, ind and arc.
        CC.TipoCampo = TipoCampo.NumeroVirgola
        CC.ValoreCampo = 0
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "eli"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.NumeroIntero
        CC.ValoreCampo = 0
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "uta"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = Sistema.IDUtente.ToString
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "ut"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = Sistema.NomeUtente
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "exp"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = ""
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "gguidp"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = ""
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "ind"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.NumeroIntero
        CC.ValoreCampo = 0
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "arc"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.NumeroIntero
        CC.ValoreCampo = 0
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "tap"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = ""
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "dsp"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = ""
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "dsc"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.Testo
        CC.ValoreCampo = ""
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "dsq1"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.NumeroVirgola
        CC.ValoreCampo = 0
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        CC = New CCampoControllo
        CC.Indice = 0
        CC.Speciale = True
        CC.NomeCampo = "dsq2"
        CC.NomeTabella = TabellaDB.NomeTabella
        CC.TipoCampo = TipoCampo.NumeroVirgola
        CC.ValoreCampo = 0
        CC.ValoreCampoOLD = CC.ValoreCampo
        d.Add(CC.NomeCampo, CC)

        Return d
    End Function
    ''' <summary>
    ''' Returns the next column position for a table's fields: the highest columnindex among rows
    ''' with eli=0, plus one. With a top index of 7 the result is 8; with no rows, or a null top
    ''' value, it is 0.
    ''' </summary>
    Public Function RecuperaINDColonna(NomeTabella As String, Sistema As CSistema) As Single
        Dim Tab As DataTable = Sistema.Tabella("Select columnindex FROM so_fields WHERE eli=0 AND tablename='" & Replace(NomeTabella, "'", "''") & "' order by columnindex desc")
        ' Rows come sorted descending, so row 0 holds the maximum.
        If Tab.Rows.Count = 0 Then Return 0.0
        If IsDBNull(Tab.Rows(0).Item("columnindex")) Then Return 0.0
        Return Tab.Rows(0).Item("columnindex") + 1
    End Function
    ''' <summary>
    ''' Returns the next ind for a table: its highest ind plus one, or 1 when the table is empty or
    ''' the top ind is null. With a highest ind of 4 the result is 5. Deleted rows are not filtered,
    ''' so their ind values still count. The name goes into the query as given, unlike the quoted
    ''' table-name filters above.
    ''' </summary>
    Public Function RecuperaIND(NomeTabella As String, Sistema As CSistema) As Single
        Dim Tab As DataTable = Sistema.Tabella("Select ind FROM " & NomeTabella & " order by ind desc")
        If Tab.Rows.Count = 0 Then Return 1.0
        If IsDBNull(Tab.Rows(0).Item("ind")) Then Return 1.0
        Return Tab.Rows(0).Item("ind") + 1
    End Function

End Class
