' Converts field values to strings by field type and writes field and table metadata to so_fields
' and so_tables. The save methods build UPDATE statements by joining strings, escaping text by
' doubling apostrophes, and run them through EseguiSQL. Each of them reports failure through the
' CErrore passed ByRef together with a False return, and turns exceptions into E04x codes. For a
' field with no GGUID, the CCampo overload of SalvaCampo first adds the table column and a bare
' so_fields row, then runs the shared UPDATE, reloads base tables and rebuilds open pages that
' show that table. RigaConValoriDefault marks a new row with NN=True, and SalvaRigaTabella clears
' it after a successful save.
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSpreadsheet.Utils
Imports DevExpress.XtraSpreadsheet.Model
Imports Newtonsoft.Json

Partial Friend Class CDati

    ''' <summary>
    ''' Picks the format from Tipo. With FormattaValore on, numbers follow a culture and dates
    ''' follow Stile("dtype"). With it off, numbers become dot-decimal strings rounded to
    ''' Parametri("ND") digits, which defaults to 2. A type that no Case handles shows an error box
    ''' and returns an empty string, so callers always get a String back.
    ''' </summary>
    Public Function ConvertiValoreCampoInStringa(Sistema As CSistema, Tipo As CDati.TipoCampo, Parametri As Dictionary(Of String, Object), Stile As Dictionary(Of String, Object), ValoreCampo As Object, Optional FormattaValore As Boolean = True) As String
        Dim CampoStringa As String


        Select Case Tipo

            Case CDati.TipoCampo.Pulsante
                ' The button value is returned unchanged through VB's implicit Object-to-String
                ' conversion.
                CampoStringa = ValoreCampo

            ' These types hold their text as stored, so no formatting or separator handling is
            ' applied.
            Case CDati.TipoCampo.Testo, CDati.TipoCampo.Nota, CDati.TipoCampo.Immagine, CDati.TipoCampo.Separatore, CDati.TipoCampo.Elenco, CDati.TipoCampo.Email, CDati.TipoCampo.ContatoreGlobale, CDati.TipoCampo.SottoTabella, CDati.TipoCampo.StatoDocumento, CDati.TipoCampo.Albero, CDati.TipoCampo.PosizioneGeografica, CDati.TipoCampo.Link, CDati.TipoCampo.Telefono, CDati.TipoCampo.ElencoStati, CDati.TipoCampo.File, CDati.TipoCampo.RipartitoreValore, CDati.TipoCampo.Firma, CDati.TipoCampo.ElencoCheck, CDati.TipoCampo.ElencoUtenti
                'se un campo testo contiene le virgole vuol dire che è un campo importato dunque la virgola fa parte del valore del campo
                CampoStringa = ValoreCampo

            Case CDati.TipoCampo.Percentuale
                ' Sets the .NET numeric format "n" plus the decimal count. For example,
                ' Parametri("ND")=3 gives "n3", and an input of 1234.5 is shown with three
                ' decimals and group separators.
                Dim M As String = "n2"
                If Parametri.ContainsKey("ND") Then
                    M = "n" & Parametri.Item("ND").ToString
                End If
                If FormattaValore Then
                    ' The separators come from the current thread culture.
                    CampoStringa = CDbl(ValoreCampo).ToString(M)
                Else
                    ' Takes the digits after the format letter: Mid("n3", 2) is "3", so nd is 3.
                    Dim nd As Integer = Int(Mid(M, 2))
                    ' Swaps commas for dots because Val only reads a dot as the decimal mark. Val
                    ' stops at the first character it can't parse and returns 0 for non-numeric
                    ' text. The rounded Double is turned into text in the current culture, which
                    ' may put a comma back, so the outer Replace forces a dot again. For example,
                    ' "3,14159" with nd=2 becomes 3.14 and then "3.14".
                    CampoStringa = Replace(Math.Round(Val(Replace(ValoreCampo, ",", ".")), nd).ToString, ",", ".")
                End If

            Case CDati.TipoCampo.Valuta
                ' "c" is the currency format. CU1 names the culture that supplies the symbol and
                ' the separators, and it-IT is used unless Parametri overrides it. A culture name
                ' that .NET does not know makes the CultureInfo constructor throw, and the
                ' Catch-free path lets that exception reach the caller.
                Dim M As String = "c2"
                Dim CU1 As String = "it-IT"
                If Parametri.ContainsKey("ND") Then
                    M = "c" & Parametri.Item("ND").ToString
                End If
                If Parametri.ContainsKey("CU1") Then
                    CU1 = Parametri.Item("CU1")
                End If
                If FormattaValore Then
                    ' With it-IT and no ND, 1234.5 gives "1.234,50 €". CDbl keeps about fifteen
                    ' significant digits, so amounts keep their cents when formatted.
                    CampoStringa = CDbl(ValoreCampo).ToString(M, New Globalization.CultureInfo(CU1))
                Else
                    ' Mid("c2", 2) yields "2", so by default the unformatted currency string keeps
                    ' two decimals.
                    Dim nd As Integer = Int(Mid(M, 2))
                    CampoStringa = Replace(Math.Round(Val(Replace(ValoreCampo, ",", ".")), nd).ToString, ",", ".")
                End If


            Case CDati.TipoCampo.NumeroVirgola
                ' Works like Percentuale: the format is "n" plus ND, and the current culture is
                ' used when formatting.
                Dim M As String = "n2"
                If Parametri.ContainsKey("ND") Then
                    M = "n" & Parametri.Item("ND").ToString
                End If
                If FormattaValore Then
                    CampoStringa = CDbl(ValoreCampo).ToString(M)
                Else
                    Dim nd As Integer = Int(Mid(M, 2))
                    CampoStringa = Replace(Math.Round(Val(Replace(ValoreCampo, ",", ".")), nd).ToString, ",", ".")
                End If

            Case CDati.TipoCampo.NumeroIntero, CDati.TipoCampo.NumeroInteroBIG, CDati.TipoCampo.Colore
                If FormattaValore Then
                    ' Integer and colour values are written with plain ToString and get no
                    ' rounding or decimal count.
                    CampoStringa = ValoreCampo.ToString
                Else
                    ' Only commas that appear in the ToString output are turned into dots, which
                    ' keeps the unformatted text in the same dot-decimal form as the other numeric
                    ' types.
                    CampoStringa = Replace(ValoreCampo.ToString, ",", ".")
                End If

            Case CDati.TipoCampo.Check
                ' lascio anche 1 perchè mi serve nel caso di filtri dove si possono filtrare i campi con uno spostamento da 1 e non da 0
                If ValoreCampo = True Or ValoreCampo = 1 Or ValoreCampo = -1 Then
                    CampoStringa = "1"
                Else
                    CampoStringa = "0"
                End If

            Case CDati.TipoCampo.Data

                ' aggiungo questo controllo in quanto molti script usavano dei campi che sono diventati di tipo data i quali però nn venivano passati alla function come DBNulL sullo script ma come vuota
                ' per controllare lo script andava in errore di sintassi e quindi o non andavano a buon fine o andavano ma iniziavano a non controllare piu nulla.
                ' aggiungo questo controllo altrimenti se con ValoreCampo passo una DBNull mi si interrompe e non risponde piu
                If IsDBNull(ValoreCampo) Then
                    ' A DBNull date becomes an empty string instead of failing the DateTime cast
                    ' below.
                    CampoStringa = ""
                Else
                    Dim dt As DateTime = ValoreCampo
                    ' A time-only literal stands for midnight of day one of year one, which is the
                    ' default DateTime value. A date that was never set is therefore replaced with
                    ' the current moment.
                    If dt = #12:00:00 AM# Then dt = Now
                    Dim CampoAnno As String = Format(Year(dt), "0000")
                    Dim CampoMese As String = Format(Month(dt), "00")
                    Dim CampoGiorno As String = Format(dt, "dd")
                    Dim CampoOra As String = Format(Hour(dt), "00")
                    Dim CampoMinuti As String = Format(Minute(dt), "00")
                    Dim CampoSecondi As String = Format(Second(dt), "00")
                    ' InvariantCulture keeps "/" and ":" as literal separators whatever the thread
                    ' culture is. HH is the 24-hour clock, so 2 PM is written as 14. A missing or
                    ' unrecognised dtype falls back to the full date-and-time form.
                    If Stile.ContainsKey("dtype") Then
                        Select Case CStr(Stile.Item("dtype"))
                            Case "data", "date"
                                CampoStringa = dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                            Case "ora", "time"
                                CampoStringa = dt.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                            Case "dataora" ' dataora
                                CampoStringa = dt.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                            Case Else
                                CampoStringa = dt.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                        End Select
                    Else
                        CampoStringa = dt.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End If


            Case Else
                ' The caller still receives an empty string after the message box is closed.
                MMain.NT.CBOX("Tipo campo " + Tipo.ToString + " non gestito (ConvertiValoreCampoInStringa)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                CampoStringa = ""
        End Select

        Return CampoStringa

    End Function


    ''' <summary>
    ''' Takes TipoCampo, Parametri and Stile from the control field and hands them to the full
    ''' overload.
    ''' </summary>
    Public Function ConvertiValoreCampoInStringa(Sistema As CSistema, Campo As CCampoControllo, ValoreCampo As Object, Optional FormattaValore As Boolean = True) As String
        Dim CampoStringa As String = ConvertiValoreCampoInStringa(Sistema, Campo.TipoCampo, Campo.Parametri, Campo.Stile, ValoreCampo, FormattaValore)
        Return CampoStringa
    End Function
    ''' <summary>
    ''' Overwrites every column of the row by its .NET type: strings get "", Double, Int32 and
    ''' Single get 0, and Boolean gets False. Any other column type, such as DateTime or Decimal,
    ''' stops the loop and returns False. Columns reset before that point stay reset.
    ''' </summary>
    Public Function RigaConValoriDefault(NomeTabella As String, ByRef Riga As DataRow, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean

        ' Clears the error first, so a successful call never carries over an old message.
        errore.Reset()

        'resetto i valori sulla nuova riga visto che e possibile che sia riutilizzata di nuovo il comando new anche DOPO uscito dalla form

        Try
            ' Uses the row's own table, so the column list always matches the row being reset.
            Dim TabellaTemporanea As DataTable = Riga.Table

            For Each Colonna As DataColumn In TabellaTemporanea.Columns
                ' Matches on the type's full name string, so Int64 or Decimal columns fall into
                ' Case Else.
                Select Case Colonna.DataType.ToString
                    Case "System.String"
                        Riga(Colonna.ColumnName) = ""
                    Case "System.Double", "System.Int32", "System.Single"
                        Riga(Colonna.ColumnName) = 0
                    Case "System.Boolean"
                        Riga(Colonna.ColumnName) = False
                    Case Else
                        ' This branch fills only the message. The error code keeps whatever value
                        ' Reset left in it.
                        errore.MessaggioErrore = "Tipo di dati " & Colonna.DataType.ToString & " non gestito! (RigaConValoriDefault)"
                        Return False

                End Select
            Next

            ' NN marks the row as new. SalvaRigaTabella sets it back to False once its UPDATE
            ' succeeds.
            If Riga.Table.Columns.Contains("NN") Then
                'metto il flag nuovo a true in quanto questa riga è una riga da inserire
                Riga("NN") = True
            End If
            'qui spetterebbe la sostituzione col valori di default ma mi accorgo che è comunque un inutile passaggio che non hs senso riproporre qua.

        Catch ex As Exception
            ' Catches failures such as writing to a read-only column or breaking a column
            ' constraint.
            errore.CodiceErrore = "E041"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function

    Public Function GGUIDCORTO() As String
        ' Removes the hyphens from a new GUID string and keeps the first six hex characters. That
        ' allows 16^6 (16,777,216) possible values, so two calls can return the same string.
        Dim VAL As String = Mid(Replace(Guid.NewGuid.ToString, "-", ""), 1, 6)
        Return VAL
    End Function


    ''' <summary>
    ''' Updates an existing so_fields row chosen by Campo.GGUID and never inserts one. It writes
    ''' fewer columns than the CCampo overload: there is no eli, arc, eliminable, ofsystem,
    ''' expression or fieldlabel2.
    ''' </summary>
    Public Function SalvaCampo(Campo As CCampoControllo, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try

            Dim Sql_Command As String
            Sql_Command = ""
            Sql_Command = "UPDATE so_fields SET tid=" & MMain.NT.NTID & ","
            ' Text values are put inside single quotes, and each apostrophe is doubled so it can't
            ' end the SQL literal early.
            Sql_Command = Sql_Command & "ut='" & Replace(Sistema.NomeUtente, "'", "''") & "',"
            Sql_Command = Sql_Command & "editable=" & Campo.Editabile & ","
            Sql_Command = Sql_Command & "displayable='" & Campo.Visualizzabile & "',"
            Sql_Command = Sql_Command & "obligatory=" & MMain.NT.CONVBO(Campo.Obbligatorio) & ","
            Sql_Command = Sql_Command & "viewcolumn=" & MMain.NT.CONVBO(Campo.VisualizzaColonna) & ","
            Sql_Command = Sql_Command & "ind=" & Campo.Indice.ToString & ","
            Sql_Command = Sql_Command & "columnindex=" & Campo.IndiceColonna.ToString & ","
            Sql_Command = Sql_Command & "fieldtype=" & Campo.TipoCampo & ","
            Sql_Command = Sql_Command & "columnwidth=" & MMain.NT.CONVI(Campo.LarghezzaColonna) & ","
            Sql_Command = Sql_Command & "panel='" & MMain.NT.CONVAP(Campo.Pannello) & "',"
            Sql_Command = Sql_Command & "panelindex=" & Campo.IndicePannello.ToString & ","
            Sql_Command = Sql_Command & "tablename='" & Replace(Campo.NomeTabella, "'", "''") & "',"
            Sql_Command = Sql_Command & "fieldname='" & Replace(Campo.NomeCampo, "'", "''") & "',"
            ' Stores the width in the caller's Stile dictionary under "L". The style JSON carries
            ' it, and the change also stays on the object after the call.
            Campo.Stile("L") = Campo.Larghezza
            ' Stile and Parametri are serialised with Newtonsoft.Json, then the apostrophes in the
            ' JSON are doubled for the SQL literal.
            Sql_Command = Sql_Command & "style='" & Replace(JsonConvert.SerializeObject(Campo.Stile), "'", "''") & "',"
            Sql_Command = Sql_Command & "[param]='" & Replace(JsonConvert.SerializeObject(Campo.Parametri), "'", "''") & "',"
            Sql_Command = Sql_Command & "fieldlabel='" & MMain.NT.CONVAP(Campo.EtichettaCampo) & "'"
            Sql_Command = Sql_Command & " WHERE gguid='" & Campo.GGUID & "'"
            ' When EseguiSQL fails, the method returns False at once and leaves the error details
            ' that EseguiSQL wrote into errore.
            If Not Sistema.EseguiSQL(Sql_Command, errore, "134", False) Then Return False
        Catch ex As Exception
            errore.CodiceErrore = "E042"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves a field definition. An empty GGUID means the field is new: the table column is
    ''' created, a bare so_fields row is inserted, defaults are set, and then the shared UPDATE
    ''' fills the row. NoErroreSuEsiste turns "column already exists" into a success that writes
    ''' nothing. NoAggiornaModuli skips rebuilding the open pages.
    ''' </summary>
    Public Function SalvaCampo(Campo As CCampo, Sistema As CSistema, ByRef errore As CPocketSell.CErrore, Optional ByVal NoErroreSuEsiste As Boolean = False, Optional ByVal NoAggiornaModuli As Boolean = False) As Boolean
        errore.Reset()
        Try

            'controlli
            If Campo.NomeCampo = "" Or Campo.NomeTabella = "" Or Campo.TipoCampo = CDati.TipoCampo.Nessuno Then
                errore.CodiceErrore = "E043"
                errore.MessaggioErrore = MMain.NT.TR("WRONGFIELD")
                Return False
            End If

            ' The names are lowercased on the caller's object itself, before the existence check,
            ' so later checks and the stored names all use lowercase.
            Campo.NomeCampo = LCase(Campo.NomeCampo)
            Campo.NomeTabella = LCase(Campo.NomeTabella)
            Dim Nuovo As Boolean = False

            If Campo.GGUID = "" Then
                Nuovo = True
                ' A new column is created only when the table doesn't already have it. If
                ' CreaCampoInTabella fails, the method returns False with whatever error it
                ' reported.
                If Not EsisteCampo(Campo.NomeTabella, Campo.NomeCampo, Sistema) Then
                    If CreaCampoInTabella(Campo.TipoCampo, Campo.NomeTabella, Campo.NomeCampo, Sistema, errore) Then
                        'va creato il campo nella tabella
                        'campo veramente nuovo
                        Campo.GGUID = System.Guid.NewGuid.ToString
                        ' Inserts a row holding only the GGUID, because the UPDATE below finds its
                        ' row by gguid and would otherwise have nothing to fill.
                        If Not Sistema.EseguiSQL("INSERT INTO so_fields (GGUID) VALUES ('" & Campo.GGUID & "')", errore, "133", False) Then Return False
                        Campo.Eliminabile = 1 ' True
                        Campo.Visualizzabile = 1
                        Campo.Editabile = 1 ' True
                        Campo.Indice = RecuperaIND("so_fields", Sistema)
                        Campo.IndiceColonna = RecuperaINDColonna(Campo.NomeTabella, Sistema)

                        ' A column width of 0 means none was given, so new fields get 200.
                        If Campo.LarghezzaColonna = 0 Then Campo.LarghezzaColonna = 200

                        'aggiungo dei parametri se queste chiavi non esistono.
                        'Durante letture future queste saranno presenti e non dovo fare controlli.

                        Select Case Campo.TipoCampo

                            Case CDati.TipoCampo.Data
                                ' A date field gets the dtype "dataora", so
                                ' ConvertiValoreCampoInStringa formats it with both date and time.
                                ' A dtype the caller already set is kept.
                                If Not Campo.Stile.ContainsKey("dtype") Then
                                    Campo.Stile.Add("dtype", "dataora")
                                End If

                            Case CDati.TipoCampo.SottoTabella
                                ' Each key is added only when it is missing, so caller-supplied
                                ' values survive.
                                If Not Campo.Parametri.ContainsKey("ntab") Then
                                    Campo.Parametri.Add("ntab", "")
                                End If
                                If Not Campo.Parametri.ContainsKey("ABBI") Then
                                    Campo.Parametri.Add("ABBI", New List(Of Dictionary(Of String, String)))
                                End If
                                If Not Campo.Parametri.ContainsKey("cond") Then
                                    Campo.Parametri.Add("cond", "")
                                End If
                                If Not Campo.Parametri.ContainsKey("txt") Then
                                    Campo.Parametri.Add("txt", 1)
                                End If
                                If Not Campo.Parametri.ContainsKey("subtab") Then
                                    ' subtab is a list with one entry that mirrors the top-level
                                    ' keys. It serialises as [{"ABBI":[],"ntab":"","cond":""}].
                                    Dim col As New Dictionary(Of String, Object)
                                    col.Add("ABBI", New List(Of Dictionary(Of String, String)))
                                    col.Add("ntab", "")
                                    col.Add("cond", "")
                                    Dim coll As New List(Of Object)
                                    coll.Add(col)
                                    Campo.Parametri.Add("subtab", coll)
                                End If
                        End Select

                    Else
                        Return False
                    End If
                Else
                    ' The column exists but the field has no GGUID. With NoErroreSuEsiste the
                    ' method reports success and writes nothing; otherwise it fails with E044.
                    If NoErroreSuEsiste Then
                        Return True
                    End If

                    errore.CodiceErrore = "E044"
                    errore.MessaggioErrore = MMain.NT.TR("FIELDALREADYEXIST")
                    Return False
                End If
            End If


            Dim Sql_Command As String
            Sql_Command = ""
            ' The same UPDATE runs for new and existing fields, so a new field gets all of its
            ' attributes from this statement.
            Sql_Command = "UPDATE so_fields SET tid=" & MMain.NT.NTID & ","
            Sql_Command = Sql_Command & "eli=" & Campo.Eli.ToString & ","
            Sql_Command = Sql_Command & "arc=" & Campo.Arc.ToString & ","
            Sql_Command = Sql_Command & "ut='" & Replace(Sistema.NomeUtente, "'", "''") & "',"
            Sql_Command = Sql_Command & "eliminable=" & Campo.Eliminabile & ","
            Sql_Command = Sql_Command & "editable=" & Campo.Editabile & ","
            Sql_Command = Sql_Command & "displayable='" & Campo.Visualizzabile & "',"
            Sql_Command = Sql_Command & "obligatory=" & MMain.NT.CONVBO(Campo.Obbligatorio) & ","
            Sql_Command = Sql_Command & "viewcolumn=" & MMain.NT.CONVBO(Campo.VisualizzaColonna) & ","
            Sql_Command = Sql_Command & "ind=" & Campo.Indice.ToString & ","
            Sql_Command = Sql_Command & "columnindex=" & Campo.IndiceColonna.ToString & ","
            Sql_Command = Sql_Command & "fieldtype=" & Campo.TipoCampo & ","
            Sql_Command = Sql_Command & "columnwidth=" & MMain.NT.CONVI(Campo.LarghezzaColonna) & ","
            Sql_Command = Sql_Command & "ofsystem=" & MMain.NT.CONVBO(Campo.diBase) & ","
            Sql_Command = Sql_Command & "panel='" & MMain.NT.CONVAP(Campo.Pannello) & "',"
            Sql_Command = Sql_Command & "panelindex=" & Campo.IndicePannello.ToString & ","
            Sql_Command = Sql_Command & "tablename='" & Replace(Campo.NomeTabella, "'", "''") & "',"
            Sql_Command = Sql_Command & "fieldname='" & Replace(Campo.NomeCampo, "'", "''") & "',"
            ' As in the other overload, the caller's Stile gets the current width under "L" before
            ' it is serialised.
            Campo.Stile("L") = Campo.Larghezza
            Sql_Command = Sql_Command & "style='" & Replace(JsonConvert.SerializeObject(Campo.Stile), "'", "''") & "',"
            Sql_Command = Sql_Command & "[param]='" & Replace(JsonConvert.SerializeObject(Campo.Parametri), "'", "''") & "',"
            ' Espressione is stored as JSON text like the style and the parameters.
            Sql_Command = Sql_Command & "expression='" & Replace(JsonConvert.SerializeObject(Campo.Espressione), "'", "''") & "',"
            Sql_Command = Sql_Command & "fieldlabel='" & MMain.NT.CONVAP(Campo.EtichettaCampo) & "',"
            Sql_Command = Sql_Command & "fieldlabel2='" & MMain.NT.CONVAP(Campo.EtichettaCampo2) & "'"
            Sql_Command = Sql_Command & " WHERE gguid='" & Campo.GGUID & "'"

            If Not Sistema.EseguiSQL(Sql_Command, errore, "136", False) Then Return False

            ' Runs after every successful update, whether the field is new or not, and before the
            ' open modules are rebuilt, so that CreaCTabellaDB below reads the saved field.
            CaricaTabelleBase(Sistema, errore)

            ' Only new, visible fields added while the main form exists refresh the open pages.
            ' Separators and buttons have no column to show.
            If Not NoAggiornaModuli AndAlso Nuovo And Not IsNothing(MMain.FM) And Campo.TipoCampo <> CDati.TipoCampo.Separatore And Campo.TipoCampo <> CDati.TipoCampo.Pulsante Then
                'se il campo è nuovo faccio visualizzare la colonna anche nei moduli almeno lo vedo
                For Each TABPAGE As DevExpress.XtraTab.XtraTabPage In MMain.FM.ContenitoreTAB.TabPages
                    ' The AndAlso keeps Controls(0) from being read on a page that has no
                    ' controls.
                    If TABPAGE.Controls.Count > 0 AndAlso TypeOf TABPAGE.Controls(0) Is IPagina Then
                        Dim Pagina As IPagina = CType(TABPAGE.Controls(0), IPagina)
                        If TypeOf Pagina Is CAnagrafica Then
                            Dim ModuloR As CAnagrafica = CType(Pagina, CAnagrafica)
                            If ModuloR.VoceMenu.Modulo.NomeTabella = Campo.NomeTabella Then
                                ' Rebuilds the table description so that it includes the newly
                                ' added column.
                                ModuloR.VoceMenu.Modulo.TabellaDB = MMain.DB.CreaCTabellaDB(Sistema, Campo.NomeTabella)
                                'devo rendere la pagine inizializzata in modo che la nuova colonna venag creata
                                'inoltre è inutile continuare ad elencare se la pagina nn è visibile
                                'la pagina si inizializzerà automaticamente non appena verrà selezionata la linguetta
                                ModuloR.Inizializza()
                                ' Assigning the property its own value runs its setter again, so
                                ' whatever the setter applies reaches the page that was just
                                ' rebuilt.
                                ModuloR.Editabile = ModuloR.Editabile
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' Exceptions from the SQL building or the page refresh end up here with code E045.
            errore.CodiceErrore = "E045"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the permission masks from the t* selection columns and writes them into the row
    ''' before the UPDATE (MascheraCategorieUtenti: a column that still shows the names of the row's
    ''' mask keeps that mask). The row keeps the new masks even when the SQL fails.
    ''' </summary>
    Public Function SalvaRigaTabella(Sistema As CSistema, RigaTabella As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean
        ' Clears the error before the mask columns are rewritten, so any failure below reports
        ' only its own cause.
        errore.Reset()
        Try
            RigaTabella("tid") = MMain.NT.NTID
            ' Each pair is the numeric mask column followed by its t* text column. The text is
            ' read through ToString, so a DBNull selection arrives as an empty string.
            For Each Coppia As String() In {({"displayable", "tvisualizzabile"}), ({"editable", "teditabile"}), ({"eliminable", "teliminabile"}), ({"syncyes", "tscaricabile_si"}), ({"syncsel", "tscaricabile_sel"})}
                RigaTabella(Coppia(0)) = MMain.DB.MascheraCategorieUtenti(Sistema, RigaTabella(Coppia(1)).ToString, RigaTabella(Coppia(0)))
            Next
            Dim Sql_Command As String

            ' The mask and index values are written without quotes, so the row must hold numbers
            ' in these columns.
            Sql_Command = "UPDATE so_tables SET tid=" & RigaTabella("tid") & ","
            Sql_Command = Sql_Command & "eli=" & RigaTabella("eli").ToString & ","
            Sql_Command = Sql_Command & "arc=" & RigaTabella("arc").ToString & ","
            Sql_Command = Sql_Command & "ind=" & RigaTabella("ind").ToString & ","
            Sql_Command = Sql_Command & "ut='" & Replace(Sistema.NomeUtente, "'", "''") & "',"
            Sql_Command = Sql_Command & "tablelabel='" & MMain.NT.CONVAP(RigaTabella("tablelabel")) & "',"
            Sql_Command = Sql_Command & "lgroup='" & MMain.NT.CONVAP(RigaTabella("lgroup")) & "',"
            Sql_Command = Sql_Command & "newlabel='" & MMain.NT.CONVAP(RigaTabella("newlabel")) & "',"
            Sql_Command = Sql_Command & "[param]='" & MMain.NT.CONVAP(RigaTabella("param")) & "',"
            Sql_Command = Sql_Command & "expressions='" & MMain.NT.CONVAP(RigaTabella("expressions")) & "',"
            Sql_Command = Sql_Command & "displayable=" & RigaTabella("displayable") & ","
            Sql_Command = Sql_Command & "editable=" & RigaTabella("editable") & ","
            ' For the info table the statement always writes eliminable 0, syncyes PermessoTotale
            ' and syncsel 0, whatever masks were put into the row above. The row and the database
            ' can therefore differ for info.
            If RigaTabella("tablename") = "info" Then
                ' su info moto delicato mettere a posto tutti questi controlli, quindi nn vedo e nsn toccoe currentuser
                Sql_Command = Sql_Command & "eliminable=" & 0 & ","
                Sql_Command = Sql_Command & "syncyes=" & PermessoTotale.ToString & ","
                Sql_Command = Sql_Command & "syncsel=0 WHERE gguid='" & RigaTabella("gguid") & "'"
            Else
                Sql_Command = Sql_Command & "eliminable=" & RigaTabella("eliminable") & ","
                Sql_Command = Sql_Command & "syncyes=" & RigaTabella("syncyes") & ","
                Sql_Command = Sql_Command & "syncsel=" & RigaTabella("syncsel") & " WHERE gguid='" & RigaTabella("gguid") & "'"
            End If

            ' The statement runs through MMain.NT.Sistema. The Sistema argument only supplies the
            ' user name and the masks.
            If Not MMain.NT.Sistema.EseguiSQL(Sql_Command, errore, "135", False) Then Return False
            ' NN is cleared only after a successful UPDATE. A failed save leaves the row still
            ' marked new.
            RigaTabella("NN") = False

        Catch ex As Exception
            errore.CodiceErrore = "E046"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes only the param JSON, tid and ut. The row is matched by tablename, not gguid, so every
    ''' so_tables row with that name gets the same parameters.
    ''' </summary>
    Public Function SalvaParametriTabella(NomeTabella As String, Parametri As Dictionary(Of String, Object), Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean

        Try
            Dim Sql_Command As String
            Sql_Command = ""
            Sql_Command = "UPDATE so_tables SET tid=" & MMain.NT.NTID & ","
            Sql_Command = Sql_Command & "ut='" & Replace(MMain.NT.Sistema.NomeUtente, "'", "''") & "',"
            ' Both the serialised parameters and the table name have their apostrophes doubled.
            Sql_Command = Sql_Command & "[param]='" & Replace(JsonConvert.SerializeObject(Parametri), "'", "''") & "' WHERE tablename='" & Replace(NomeTabella, "'", "''") & "'"

            If Not MMain.NT.Sistema.EseguiSQL(Sql_Command, errore, "151", False) Then Return False

        Catch ex As Exception
            ' Exceptions, including JSON serialisation errors, are reported as E047.
            errore.CodiceErrore = "E047"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function


End Class
