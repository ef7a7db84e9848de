' Converts user, client and SO category names to and from bit masks, loads the user categories,
' lists users whose category mask matches a table's permission, reads JSON-stored allocators and
' lists, maps lookup labels to numbers, and builds grid columns from field metadata.
' Sistema.CategorieUtenti is filled by CaricaCategorieUtenti and then read by the user mask and
' name methods, so it must be loaded before they are used. TipiModuli is rebuilt by
' FiltraTipiModuli and then read by NumeroToTipiModuli and TipiModuliTONumero. Methods taking
' errore reset it first and, on an exception, set a code and the exception message.
Partial Friend Class CDati

    ' *******************************************
    ' *      CARICA ELENCO UTENTI SO            *
    ' *******************************************
    Public Function ElencoUTA(ByVal NomeTabella As String, ByVal Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As List(Of Object())
        ' The list is returned even after an exception, so a caller must check errore, because the
        ' list may hold only the users added before the failure.
        Dim Elenco As New List(Of Object())
        Dim i As Integer
        Dim Permesso As Double
        Dim Dt As DataTable

        errore.Reset()
        Try

            Permesso = 0
            ' Picks the permission mask: the table's Scaricabile_SEL when a table name is given,
            ' or DB.PermessoTotale when the name is empty.
            If NomeTabella <> "" Then

                Dim CampoApp As CTabellaDB = DB.CreaCTabellaDB(Sistema, NomeTabella)
                ' An unknown table returns an empty list without setting any error code.
                If IsNothing(CampoApp) = True Then
                    Return Elenco
                End If

                ' A zero mask could match no user, so the query is skipped and an empty list comes
                ' back without an error.
                If CampoApp.Scaricabile_SEL = 0 Then
                    Return Elenco
                End If

                Permesso = CampoApp.Scaricabile_SEL

            Else
                Permesso = DB.PermessoTotale
            End If

            ' Only rows whose eli is 0 are read.
            Dt = Sistema.Tabella("SELECT categories,username,id FROM so_localusers WHERE eli=0")
            For Each Riga As DataRow In Dt.Rows
                If Riga.RowState = DataRowState.Deleted Then Continue For
                ' A user is kept when its categories mask shares at least one bit with Permesso:
                ' categories 6 with Permesso 4 gives 4, which is kept; with Permesso 1 it gives 0,
                ' which is dropped.
                If CBool(Riga.Item("categories") And Permesso) Then
                    ' Each entry is a pair of username and id, with the id converted to a string.
                    Elenco.Add(New Object() {Riga.Item("username"), Riga.Item("id").ToString})
                End If

            Next

        Catch ex As Exception
            errore.CodiceErrore = "E022"
            errore.MessaggioErrore = ex.Message
        End Try

        Return Elenco

    End Function

    ' **************************************************
    ' *      RECUPERA IL VALORE DEL RIPARTITORE        *
    ' **************************************************
    Public Function RecuperaRipartitore(ByVal Sistema As CSistema, ByVal NomeRipartitore As String, ByRef errore As CPocketSell.CErrore) As Newtonsoft.Json.Linq.JArray
        errore.Reset()
        Try

            ' The name goes through NT.CONVAP before being placed in the quoted literal, and only
            ' the first matching row is used.
            Dim Dt As DataTable = Sistema.Tabella("SELECT allocatorvalue FROM so_allocators WHERE allocatorname='" & NT.CONVAP(NomeRipartitore) & "' AND eli=0")
            Dim Elenco As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            If Dt.Rows.Count > 0 Then
                ' allocatorvalue must hold a JSON array, or deserialization throws and the method
                ' reports E254; with no matching row the empty JArray is returned.
                Elenco = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JArray)(Dt.Rows(0).Item("allocatorvalue"))
            End If
            Dt.Dispose()
            Dt = Nothing

            Return Elenco

        Catch ex As Exception
            errore.CodiceErrore = "E254"
            errore.MessaggioErrore = ex.Message
            ' On failure this returns Nothing rather than an empty array, so callers must test for
            ' Nothing before using the result.
            Return Nothing
        End Try
    End Function

    ' ************************************************
    ' *      Recupera elenco         *
    ' ************************************************
    Public Function RecuperaElenco(ByVal GGUIDElenco As String, ByVal Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As List(Of Dictionary(Of String, Object))
        Dim ElencoRitorno As New List(Of Dictionary(Of String, Object))
        errore.Reset()
        Try
            ' Every row with this gguid is read, and the entries of all rows are joined into one
            ' list.
            Dim ELenco As DataTable = Sistema.Tabella("SELECT listvalue FROM so_lists WHERE gguid='" & NT.CONVAP(GGUIDElenco) & "'")
            Dim OggettoList As List(Of Object)

            For Each Riga As DataRow In ELenco.Rows
                If Riga.RowState = DataRowState.Deleted Then Continue For

                ' listvalue must be a JSON array; a JSON null deserializes to Nothing and that row
                ' is skipped.
                OggettoList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Riga.Item("listvalue"))
                If IsNothing(OggettoList) = True Then Continue For

                ' Each element must be an object with "v" and "c": {"v":"Red","c":3} gives v =
                ' "Red" and c = 3. A missing key throws, which stops the whole read with E023 and
                ' keeps the entries gathered so far.
                For Each arr As Newtonsoft.Json.Linq.JObject In OggettoList
                    Dim Dictionary As New Dictionary(Of String, Object)
                    Dictionary.Add("v", arr("v").ToString)
                    Dictionary.Add("c", arr("c").ToObject(Of Integer))
                    ElencoRitorno.Add(Dictionary)
                Next

            Next

        Catch ex As Exception
            errore.CodiceErrore = "E023"
            errore.MessaggioErrore = ex.Message
        End Try

        Return ElencoRitorno
    End Function


    ''' <summary>
    ''' The mask of a cell of category names: the stored mask while the names are those it shows (so a
    ''' full mask stays full, also with no categories, whose names are none), else the names' own.
    ''' </summary>
    Public Function MascheraCategorieUtenti(Sistema As CSistema, Nomi As String, Maschera As Double) As Double
        ' Keeping the stored mask preserves bits that no named category shows: with categories A =
        ' 1 and B = 2, mask 7 renders "A,B"; an unchanged cell returns 7, while rebuilding from
        ' the names would give 3.
        Return If(Nomi = GeneraStringaCategorieUtenti(Sistema, Maschera), Maschera, GeneraBitWiseCategorieUtenti(Sistema, Nomi))
    End Function

    ' *************************************************
    ' *      Generazione del bitwise delle categorie  *
    ' *************************************************
    Public Function GeneraBitWiseCategorieUtenti(ByVal Sistema As CSistema, ByVal Categorie As String) As Double
        Dim Elenco() As String
        Dim bitwise As Double
        Dim Cont As Integer

        ' An empty string gives mask 0.
        If Categorie = "" Then
            GeneraBitWiseCategorieUtenti = 0
        Else
            bitwise = 0
            ' Names are split on commas and trimmed. A name matching no category adds nothing.
            Elenco = Split(Categorie, ",")
            For Cont = 0 To UBound(Elenco)
                For Each Riga As DatCategoriaBitWise In Sistema.CategorieUtenti
                    ' Each listed name adds the index of every category with that name, so a
                    ' repeated name is added twice: "A,A" with A = 2 gives 4.
                    If Riga.NomeCategoria = Trim(Elenco(Cont)) Then
                        bitwise = bitwise + Riga.Indicebitwise
                    End If
                Next
            Next
            GeneraBitWiseCategorieUtenti = bitwise
        End If

    End Function

    ''' <summary>
    ''' Returns the position of the first equal entry. A missing value also returns 0, which cannot
    ''' be told apart from a match at position 0.
    ''' </summary>
    Public Function ElencoAzioniBenvenutoTONumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        Cont = 0
        For Each Linea As String In Me.ElencoAzioniBenvenuto
            If Valore = Linea Then
                ElencoAzioniBenvenutoTONumero = Cont
                Exit Function
            End If
            Cont += 1
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Compares the first element of each entry and returns the entry's position, or 0 when nothing
    ''' matches.
    ''' </summary>
    Public Function ImmaginiBenvenutoTONumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        For Cont = 0 To Me.ImmaginiBenvenuto.Count - 1
            If Me.ImmaginiBenvenuto(Cont)(0) = Valore Then
                ImmaginiBenvenutoTONumero = Cont
                Exit Function
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Unlike the position lookups, this returns the number stored in the matching entry's second
    ''' element, converted with CInt.
    ''' </summary>
    Public Function TipiTabelleTONumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        For Cont = 0 To Me.TipiTabelle.Count - 1
            If Me.TipiTabelle(Cont)(0) = Valore Then
                TipiTabelleTONumero = CInt(TipiTabelle(Cont)(1))
                Exit Function
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Searches the menu icon dictionary by the first element of each value and returns the
    ''' matching key converted to an integer. The order follows the dictionary's enumeration order.
    ''' </summary>
    Public Function TipiIconeTONumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        Dim Chiavi As List(Of String) = New List(Of String)(TipiIconeMenu.Keys)
        For Each Chiave As String In Chiavi
            If Me.TipiIconeMenu(Chiave)(0) = Valore Then
                TipiIconeTONumero = CInt(Chiave)
                Exit Function
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Entries are label and number pairs; the matching entry's number is returned, or 0 when no
    ''' label matches.
    ''' </summary>
    Public Function GiornoSettimanaToNumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        For Each Riga As Object() In Me.GiorniSettimana
            If Riga(0) = Valore Then
                GiornoSettimanaToNumero = CInt(Riga(1))
                Exit Function
            End If
        Next

        Return 0

    End Function


    ''' <summary>
    ''' Same label and number lookup over TipiReport.
    ''' </summary>
    Public Function TipiReportTONumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        For Each Riga As Object() In Me.TipiReport
            If Riga(0) = Valore Then
                TipiReportTONumero = CInt(Riga(1))
                Exit Function
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Returns the position of the matching entry, or 0 when absent.
    ''' </summary>
    Public Function TipiRipetizioniTONumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        For Cont = 0 To Me.TipiRipetizioni.Count - 1
            If Me.TipiRipetizioni(Cont) = Valore Then
                TipiRipetizioniTONumero = Cont
                Exit Function
            End If
        Next

        Return 0

    End Function


    ''' <summary>
    ''' Returns the position of the matching entry, or 0 when absent.
    ''' </summary>
    Public Function TipiTempoPromemoriaTONumero(ByVal Valore As String) As Integer

        Dim Cont As Integer = 0
        For Each Linea As String In Me.TipiTempoPromemoria
            If Linea = Valore Then
                TipiTempoPromemoriaTONumero = Cont
                Exit Function
            End If
            Cont = Cont + 1
        Next

        Return 0

    End Function


    ''' <summary>
    ''' Same label and number lookup over TipiNotifica.
    ''' </summary>
    Public Function TipiNotificaTONumero(ByVal Valore As String) As Integer
        Dim Cont As Integer

        For Each Riga As Object() In Me.TipiNotifica
            If Riga(0) = Valore Then
                TipiNotificaTONumero = CInt(Riga(1))
                Exit Function
            End If
        Next

        Return 0

    End Function


    ''' <summary>
    ''' Rebuilds the module list as pairs of translated label and TipoModulo value. It must run
    ''' before the two module lookups below, and again if NT.SuperU changes.
    ''' </summary>
    Public Sub FiltraTipiModuli()
        Me.TipiModuli.Clear()

        Me.TipiModuli.Add(New Object() {NT.TR("NOTHINGA"), TipoModulo.Nessuno})
        Me.TipiModuli.Add(New Object() {NT.TR("DASHBOARD"), TipoModulo.DashBoard})
        Me.TipiModuli.Add(New Object() {NT.TR("REGISTER"), TipoModulo.Anagrafica})
        Me.TipiModuli.Add(New Object() {NT.TR("AGENDA"), TipoModulo.Agenda})
        Me.TipiModuli.Add(New Object() {NT.TR("DOCUMENT"), TipoModulo.Documento})
        Me.TipiModuli.Add(New Object() {NT.TR("MAP"), TipoModulo.Mappa})
        If NT.SuperU = True Then
            ' The welcome module is listed only for a super user.
            Me.TipiModuli.Add(New Object() {NT.TR("WELCOME"), TipoModulo.Benvenuto})
        End If
        Me.TipiModuli.Add(New Object() {NT.TR("TABLE"), TipoModulo.Tabella})

    End Sub

    ''' <summary>
    ''' Reverse lookup from module number to label. It gives "" for a number not in the list, such
    ''' as the welcome module for a user who is not a super user.
    ''' </summary>
    Public Function NumeroToTipiModuli(ByVal Numero As Integer) As String
        For Each Riga As Object() In Me.TipiModuli
            If Riga(1) = Numero Then
                Return Riga(0)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns 0 when the label is not in the list.
    ''' </summary>
    Public Function TipiModuliTONumero(ByVal Valore As String) As Integer
        For Each Riga As Object() In Me.TipiModuli
            If Riga(0) = Valore Then
                Return CType(Riga(1), Integer)
            End If
        Next
        Return 0
    End Function

    ' ********************************************************
    ' *      Generazione del bitwise delle categorie CLIENT  *
    ' ********************************************************
    Public Function GeneraBitWiseCategorieClientSO(ByVal Categorie As String) As Double
        Dim Elenco() As String
        Dim bitwise As Double
        Dim Cont As Integer

        If Categorie = "" Then
            GeneraBitWiseCategorieClientSO = 0
        Else
            bitwise = 0
            Elenco = Split(Categorie, ",")
            For Cont = 0 To UBound(Elenco)
                For Each Riga As DatCategoriaBitWise In Me.CategorieSO
                    If Riga.NomeCategoria = Trim(Elenco(Cont)) Then
                        bitwise = bitwise + Riga.Indicebitwise
                    End If
                Next
            Next
            GeneraBitWiseCategorieClientSO = bitwise
        End If

    End Function

    ''' <summary>
    ''' Same summing over Me.CategorieClient.
    ''' </summary>
    Public Function GeneraBitWiseCategorieClient(ByVal Categorie As String) As Double
        Dim Elenco() As String
        Dim bitwise As Double
        Dim Cont As Integer

        If Categorie = "" Then
            GeneraBitWiseCategorieClient = 0
        Else
            bitwise = 0
            Elenco = Split(Categorie, ",")
            For Cont = 0 To UBound(Elenco)
                For Each Riga As DatCategoriaBitWise In Me.CategorieClient
                    If Riga.NomeCategoria = Trim(Elenco(Cont)) Then
                        bitwise = bitwise + Riga.Indicebitwise
                    End If
                Next
            Next
            GeneraBitWiseCategorieClient = bitwise
        End If

    End Function

    ' **********************************************
    ' *      Generazione della stringa delle        *
    ' *              categorie CLIENT SO            *
    ' **********************************************
    Public Function GeneraStringaCategorieClientSO(ByVal Valore As Double) As String
        Dim nome As String = ""
        Dim Confronto As Double
        Dim Riga As DatCategoriaBitWise

        Confronto = Valore
        For Each Riga In Me.CategorieSO
            If Riga.NomeCategoria <> "" Then
                ' And on the two Doubles works as an integer bit test, and any non-zero result
                ' counts as True.
                If Confronto And Riga.Indicebitwise Then
                    nome = nome & Riga.NomeCategoria & ","
                End If
            End If
        Next
        If Len(nome) > 0 Then
            ' Removes the final comma; an empty result stays "".
            nome = Mid(nome, 1, Len(nome) - 1)
        End If
        Return nome

    End Function


    ' ******************************************
    ' *      Generazione della stringa delle        *
    ' *              categorie dei CLIENT            *
    ' ******************************************
    Public Function GeneraStringaCategorieClient(ByVal Valore As Double) As String
        Dim nome As String = ""
        Dim Confronto As Double
        Dim Riga As DatCategoriaBitWise

        Confronto = Valore
        For Each Riga In Me.CategorieClient
            If Riga.NomeCategoria <> "" Then
                If Confronto And Riga.Indicebitwise Then
                    nome = nome & Riga.NomeCategoria & ","
                End If
            End If
        Next
        If Len(nome) > 0 Then
            nome = Mid(nome, 1, Len(nome) - 1)
        End If
        Return nome

    End Function

    ' ******************************************
    ' *      Generazione della stringa delle        *
    ' *              categorie degli utenti            *
    ' ******************************************
    Public Function GeneraStringaCategorieUtenti(ByVal Sistema As CSistema, ByVal Valore As Double) As String
        Dim Nome As String = ""
        Dim Confronto As Double
        Dim ElencoRitorno As List(Of String) = New List(Of String)

        Confronto = Valore
        For Each Riga As DatCategoriaBitWise In Sistema.CategorieUtenti
            ' With Valore 0, categories whose own index is 0 are named, so a zero mask renders
            ' their names instead of "".
            If Valore = 0 And Riga.Indicebitwise = 0 And Not ElencoRitorno.Contains(Riga.NomeCategoria) Then
                Nome += Riga.NomeCategoria + ","
                ElencoRitorno.Add(Riga.NomeCategoria)
            End If
            If Riga.NomeCategoria <> "" Then
                ' Both values are converted with CLng before the bit test; a name already added is
                ' skipped.
                If (CLng(Confronto) And CLng(Riga.Indicebitwise)) And Not ElencoRitorno.Contains(Riga.NomeCategoria) Then
                    Nome += Riga.NomeCategoria & ","
                    ElencoRitorno.Add(Riga.NomeCategoria)
                End If
            End If
        Next
        If Len(Nome) > 0 Then
            Nome = Mid(Nome, 1, Len(Nome) - 1)
        End If
        Return Nome

    End Function

    ' ******************************************
    ' *      CARICA ELENCO DELLE CATEGORIE     *
    ' ******************************************
    Public Function CaricaCategorieUtenti(ByVal Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim dt As DataTable
        Dim Riga As DataRow
        Dim CategoriaApp As DatCategoriaBitWise

        errore.Reset()
        ' The list is replaced before the Try, so after a failure it holds only the categories
        ' added before the error.
        Sistema.CategorieUtenti = New List(Of DatCategoriaBitWise)
        Try

            ' Ordering by bitwiseindex sets the order in which the string methods list names.
            dt = Sistema.Tabella("SELECT * FROM so_categories ORDER BY bitwiseindex")
            Dim DoppioniCheck As New List(Of String)
            For Each Riga In dt.Rows
                If Riga.RowState = DataRowState.Deleted Then Continue For

                ' Blank names are skipped, and for a repeated name only the first row in
                ' bitwiseindex order is kept.
                If Riga.Item("categoryname") <> "" And Not DoppioniCheck.Contains(Riga.Item("categoryname")) Then
                    CategoriaApp = New DatCategoriaBitWise
                    CategoriaApp.NomeCategoria = Riga.Item("categoryname")
                    CategoriaApp.Indicebitwise = Riga.Item("bitwiseindex")
                    DoppioniCheck.Add(Riga.Item("categoryname"))
                    Sistema.CategorieUtenti.Add(CategoriaApp)
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E024"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function


    ' ************************************************
    ' *      CARICA ELENCO DELLE COLONNE SULLE GRIGLIE *
    ' ************************************************
    Public Function GeneraGrigliaDati(ByVal Sistema As CSistema, ByVal NomeTabella As String, ByVal VistaGriglia As DevExpress.XtraGrid.Views.Grid.GridView, ByVal Editabile As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Cont As Integer
        Dim Campoapp As CCampo
        Dim Colonna As DevExpress.XtraGrid.Columns.GridColumn
        Dim Permessoapp As Boolean
        Dim Elencocolonne As List(Of String)

        errore.Reset()
        Try

            ' prima di tutto creo la struttura del datagrid
            If NomeTabella = "" Then Return True

            With VistaGriglia

                ' EndInit sits in the Finally block, so the view leaves init mode even when the
                ' method returns False at a failed column.
                .BeginInit()
                Try

                ' elimino le colonne gia presenti
                .Columns.Clear()

                Permessoapp = False

                Dim ListaColonneOrdinamento As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
                ' Finds the saved layout whose key, before the first "|", is the table name
                ' followed by "*": table "orders" matches "orders*|...". The first match is used;
                ' with none, columns keep their database settings.
                Dim ElencoChiavi As List(Of String) = New List(Of String)(NT.Sistema.FormeGriglie.Keys)
                For Each l As String In ElencoChiavi
                    If Split(l, "|")(0) = NomeTabella & "*" Then
                        ListaColonneOrdinamento = NT.Sistema.FormeGriglie(l)
                        Exit For
                    End If
                Next

                ' modifica fatta il 26/07/2009
                Elencocolonne = Sistema.ElencoCampiEffettivi(NomeTabella)

                ' Each field's key is built as lower-case "table|field" to match the entries of
                ' Elencocolonne; separators and buttons never get a column.
                For Each Riga As DataRow In DB.TabellaCampi.Select("tablename='" & NomeTabella & "'")
                    If Riga.RowState = DataRowState.Deleted Then Continue For

                    ' modifica fatta il 26/07/2009
                    If Elencocolonne.Contains(LCase(NomeTabella & "|" & Riga("fieldname"))) = True _
                    And Riga.Item("fieldtype") <> TipoCampo.Separatore _
                    And Riga.Item("fieldtype") <> TipoCampo.Pulsante Then
                        ' A column is editable only when the grid is editable and the field's
                        ' editable flag, read through NT.NPER, allows it.
                        If Editabile = True Then
                            Permessoapp = NT.NPER(Riga.Item("editable"))
                        Else
                            Permessoapp = False
                        End If
                        Campoapp = DB.CreaCCampo(Riga)
                        ' A saved layout entry for this field overrides its index, visibility and
                        ' width, and its sort order only when "SO" is present.
                        For Each colonnaConf As Newtonsoft.Json.Linq.JObject In ListaColonneOrdinamento
                            If colonnaConf("NC").ToString = Campoapp.NomeCampo Then
                                Campoapp.IndiceColonna = colonnaConf("IN")
                                Campoapp.VisualizzaColonna = NT.CONVBO(CInt(colonnaConf("VS")))
                                Campoapp.LarghezzaColonna = colonnaConf("WD")
                                If colonnaConf.TryGetValue("SO", Nothing) Then
                                    Campoapp.Ordinamento = CType(CInt(colonnaConf("SO")), OrdineColonna)
                                End If
                            End If
                        Next
                        Colonna = Me.AggiungiColonnaGriglia(Sistema, VistaGriglia, Nothing, Campoapp, Permessoapp, errore, False)
                        ' A failed column stops the method with False, leaving the columns already
                        ' added in the view.
                        If IsNothing(Colonna) = True Then Return False
                        ' se il permesso di scrittura non c'è devo chiamare per forza il 
                        ' metodo della sola lettura
                        If Editabile = False And Colonna.AppearanceCell.BackColor = NT.ColoreDisattivatoCampo Then
                            ' In a read-only grid, the disabled-field colour is replaced with the
                            ' normal column background.
                            Colonna.AppearanceCell.BackColor = NT.ColoreSfondoColonna
                        End If

                        Dim Visibile As Boolean = NT.NPER(Riga.Item("displayable"))
                        ' A column is hidden when viewcolumn is 0 or the field is not displayable.
                        If Riga.Item("viewcolumn") = 0 Or Visibile = False Then
                            Colonna.Visible = False
                        End If
                        If Visibile = False Then
                            ' Only non-displayable fields are removed from the customization form,
                            ' so a user can still show a field whose viewcolumn is 0.
                            Colonna.OptionsColumn.ShowInCustomizationForm = False
                        End If

                        .Columns.Add(Colonna)
                    End If

                Next

                Finally
                    .EndInit()
                End Try

            End With

        Catch ex As Exception
            ' Any exception, including one from the layout JSON, reports E025 and returns False.
            errore.CodiceErrore = "E025"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function


End Class
