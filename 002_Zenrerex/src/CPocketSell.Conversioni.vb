Partial Friend Class CPocketSell


    ''' <summary>
    ''' Funzione che controlla la corrispondenza tra password in chiaro e password sotto forma di hash
    ''' </summary>
    ''' <param name="PassWordInChiaro"></param>
    ''' <param name="PassWordHash"></param>
    ''' <returns></returns>
    Public Function ControllaPassWordPHP(PassWordInChiaro As String, PassWordHash As String) As Boolean
        Try
            ' Any exception, such as a malformed hash or a null argument, counts as a mismatch, so
            ' the caller cannot tell it apart from a wrong password.
            Return BCrypt.Net.BCrypt.Verify(PassWordInChiaro, PassWordHash)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che restituisce il colore corrispondente al valore intero
    ''' </summary>
    ''' <param name="Intero">Valore intero del colore</param>
    ''' <returns></returns>
    Public Function COLORE(Intero As Integer) As Drawing.Color
        Try
            ' The integer is the packed ARGB value produced by COLORE(Color), so the two overloads
            ' round-trip. For example, -16777216 is opaque black.
            Return System.Drawing.Color.FromArgb(Intero)
        Catch ex As Exception
            Return Drawing.Color.Black
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restituisce il valore numerico del colore impostato
    ''' </summary>
    ''' <param name="Valore"></param>
    ''' <returns></returns>
    Public Function COLORE(Valore As Color) As Integer
        Return Valore.ToArgb
    End Function
    ''' <summary>
    ''' Funzione che attribuisce un valore di luminosita' maggiore ad un colore
    ''' </summary>
    ''' <param name="c1">Colore di cui aumentare la luminosita'</param>
    ''' <param name="factor">Fattore di incremento (esempio 1.1 per incrementare del 10 %)</param>
    ''' <returns></returns>
    Public Function LUMINOSITA(c1 As Color, factor As Double) As Color
        ' Each channel is capped at 255. For example, 200 * 1.1 gives 220, and 240 * 1.1 gives
        ' 264, which is capped to 255. A negative factor gives negative channels, and FromArgb
        ' rejects them.
        Dim R As Double = IIf((c1.R * factor) > 255, 255, (c1.R * factor))
        Dim g As Double = IIf((c1.G * factor) > 255, 255, (c1.G * factor))
        Dim b As Double = IIf((c1.B * factor) > 255, 255, (c1.B * factor))
        ' Alpha is kept unchanged. CInt rounds to the nearest even value at .5.
        Return Drawing.Color.FromArgb(c1.A, CInt(R), CInt(g), CInt(b))
    End Function
    ''' <summary>
    ''' Funzione che restituisce un oggetto Font corrispondente ad un oggetto Font Json memorizzato in una applicazione
    ''' </summary>
    ''' <param name="Font"></param>
    ''' <returns></returns>
    Public Function CARATTERE(Font As Newtonsoft.Json.Linq.JObject) As System.Drawing.Font
        'Prende l'oggetto Font memorizzato in un campo della tabella
        'Definisce i vari stili possibili del carattere (Regular, Bold,Italic,Underline,Strikeout
        Dim STILE As Integer = 0
        ' The flag values match FontStyle: Bold 1, Italic 2, Underline 4, Strikeout 8. All of F,
        ' S, B, I, ST and U must be present, or a missing item throws.
        If Font.Item("B").ToObject(Of Boolean) = True Then STILE += 1
        If Font.Item("I").ToObject(Of Boolean) = True Then STILE += 2
        If Font.Item("ST").ToObject(Of Boolean) = True Then STILE += 8
        If Font.Item("U").ToObject(Of Boolean) = True Then STILE += 4
        'Recupera lo stile del font
        Dim STILE_PER_FONT As FontStyle = CType(STILE, FontStyle)
        Return New System.Drawing.Font(Font.Item("F").ToString, Font.Item("S").ToObject(Of Single), STILE_PER_FONT)


    End Function
    ''' <summary>
    ''' Funzione che restituisce un oggetto Font Json corrispondente ad un oggetto Font presente in una griglia o in altro ambiente grafico
    ''' </summary>
    ''' <param name="Font"></param>
    ''' <returns></returns>
    Public Function CARATTERE(Font As System.Drawing.Font) As Dictionary(Of String, Object)
        Dim Risultato As New Dictionary(Of String, Object)

        ' These keys are the same ones that CARATTERE(JObject) reads back.
        Risultato.Add("F", Font.Name)
        Risultato.Add("S", Font.Size)

        Risultato.Add("B", Font.Bold)
        Risultato.Add("I", Font.Italic)
        Risultato.Add("ST", Font.Strikeout)
        Risultato.Add("U", Font.Underline)
        Return Risultato
    End Function
    ''' <summary>
    ''' Funzione che isola i campi presenti in un trigger
    ''' </summary>
    ''' <param name="Trigger">Dizionario che contiene il trigger</param>
    ''' <returns></returns>
    Public Function EstraiCampiDaTrigger(Trigger As Dictionary(Of String, Object)) As List(Of String)
        If Trigger.Count = 0 Then
            Return New List(Of String)
        End If
        Dim lstChiavi As New List(Of String)(Trigger.Keys)
        Dim lstCampi As New List(Of String)
        For Each Key In lstChiavi
            ' Each trigger value must be indexable by "sql" through late binding. Fields repeated
            ' across triggers are kept, not merged.
            Dim lstCampiInScript As List(Of String) = EstraiListaCondizioni(Trigger(Key)("sql").ToString)
            For Each CampoInSql In lstCampiInScript
                lstCampi.Add(CampoInSql)
            Next
        Next
        Return lstCampi

    End Function
    ''' <summary>
    ''' Funzione che esporta il contenuto di una griglia in formato csv, xls, pdf ,html
    ''' </summary>
    ''' <param name="Griglia"></param>
    ''' <returns></returns>
    Public Function EsportaGriglia(Griglia As DevExpress.XtraGrid.GridControl, ByRef errore As CPocketSell.CErrore, Optional NomeFile As String = "Griglia") As Boolean
        ' Reset first, so a cancelled dialog returns False with no error code set.
        errore.Reset()
        Try
            Dim sf As New SaveFileDialog
            sf.Filter = TR("TYPEEXPORTGRID")
            ' The .zenrerex archive format is offered only to non-super users or to administrators.
            If MMain.NT.SuperU = False Or MMain.NT.Sistema.Amministratore = True Then
                sf.Filter = sf.Filter & "|Zenrerex file (*.zenrerex)|*.zenrerex"
            End If


            sf.Title = TR("SELECTFILENAME")
            sf.CheckPathExists = True
            sf.FileName = MMain.NT.Sistema.NomeSistema & "_" & NomeFile
            Dim RDialog As DialogResult = sf.ShowDialog
            If sf.FileName = "" Or RDialog <> DialogResult.OK Then Return False

            ' The extension is compared in upper case, so ".Xlsx" and ".xlsx" are treated the
            ' same.
            Select Case UCase(SmontaPercorso(sf.FileName).EstensioneFile)
                Case "XLSX"
                    Griglia.ExportToXlsx(sf.FileName)
                Case "XLS"
                    Griglia.ExportToXls(sf.FileName)
                Case "HTML"
                    Griglia.ExportToHtml(sf.FileName)
                Case "PDF"
                    Griglia.ExportToPdf(sf.FileName)
                Case "CSV"
                    Griglia.ExportToText(sf.FileName, ";")
                Case "ZENREREX"
                    ' This branch needs the grid's DataSource to be a DataTable. Anything else
                    ' fails here and is reported as E118.
                    Dim DT As DataTable = Griglia.DataSource
                    Dim SuperDictionary As New Dictionary(Of String, Object)
                    Dim STaggProprieta As New Newtonsoft.Json.Linq.JObject
                    STaggProprieta.Add("SEED", MMain.NT.Sistema.Seme)
                    STaggProprieta.Add("SSEED", CInt(MMain.SuperSEME))
                    STaggProprieta.Add("TEMPLATE", 0)
                    SuperDictionary.Add("data", STaggProprieta)
                    Dim SincroScambi As New CSincro

                    Dim lstSynBox = SincroScambi.Estrai_RigheXSynBOX(Sistema, DT, DT.TableName, errore, Nothing, Nothing)

                    ' Estrai_RigheXSynBOX may already have filled errore, so it is not overwritten
                    ' here.
                    If lstSynBox Is Nothing Then Return False

                    SuperDictionary.Add("sync_box", lstSynBox)


                    Dim JsonDaSalvare As String = Newtonsoft.Json.JsonConvert.SerializeObject(SuperDictionary)
                    ' The JSON goes through a fixed temporary file, which is deleted first and
                    ' then rewritten on each export.
                    If System.IO.File.Exists(MMain.NT.PercorsoTemp & "estrazione.txt") = True Then
                        System.IO.File.Delete(MMain.NT.PercorsoTemp & "estrazione.txt")
                    End If
                    System.IO.File.WriteAllText(MMain.NT.PercorsoTemp & "estrazione.txt", JsonDaSalvare)
                    Using bundle As New Ionic.Zip.ZipFile()
                        ' An empty directory path places the file at the root of the archive.
                        bundle.AddFile(MMain.NT.PercorsoTemp & "estrazione.txt", "")
                        bundle.Password = "ZIP_PASSWORD_PLACEHOLDER"
                        bundle.Save(sf.FileName)
                    End Using
                Case Else
                    errore.CodiceErrore = "E117"
                    errore.MessaggioErrore = TR("UNKNOWNEXPORTTYPE")
                    Return False
            End Select

            Return True
        Catch ex As Exception
            errore.CodiceErrore = "E118"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che isola i campi presenti in un gruppo di espressioni
    ''' </summary>
    ''' <param name="Espressioni"></param>
    ''' <returns></returns>
    Public Function EstraiCampiDaEspressioni(Espressioni As List(Of Newtonsoft.Json.Linq.JObject)) As List(Of String)
        Dim lstCampi As New List(Of String)
        For Each espressione In Espressioni
            Dim lstCampiInEspressione As List(Of String) = EstraiListaCondizioni(espressione.Item("exp").ToString)
            For Each campo In lstCampiInEspressione
                lstCampi.Add(campo)
            Next
        Next
        Return lstCampi
    End Function

    Public Function EstraiParametriTabellaSchema(VistaGriglia As DevExpress.XtraGrid.Views.Grid.GridView) As Dictionary(Of String, Object)
        Dim Risultato As New Dictionary(Of String, Object)
        If VistaGriglia.OptionsView.ColumnAutoWidth = True Then
            Risultato.Add("AW", 1)
        Else
            Risultato.Add("AW", 0)
        End If
        'Altezza riga
        Risultato.Add("HR", VistaGriglia.RowHeight)
        'Create un array di colonne
        Dim colArray(0) As DevExpress.XtraGrid.Columns.GridColumn
        For Each Colonna As DevExpress.XtraGrid.Columns.GridColumn In VistaGriglia.Columns
            ReDim Preserve colArray(UBound(colArray) + 1)
            colArray(UBound(colArray)) = Colonna
        Next
        'Ordina l'array in base al visible Index
        For i As Integer = 1 To UBound(colArray)
            For iTemp As Integer = 1 To UBound(colArray)

                If colArray(i).VisibleIndex < colArray(iTemp).VisibleIndex Then
                    Dim ColonnaAp As DevExpress.XtraGrid.Columns.GridColumn = colArray(i)

                    colArray(i) = colArray(iTemp)
                    colArray(iTemp) = ColonnaAp

                End If
            Next
        Next
        Dim lstColonne As New List(Of Dictionary(Of String, Object))
        For i As Integer = 1 To UBound(colArray)
            'Per ogni colonna genera un'elemento che rappresenta nome, larghezza, colore carattere, colore sfondo, caratteristiche carattere
            Dim Elemento As New Dictionary(Of String, Object)
            Elemento.Add("VI", colArray(i).VisibleIndex)
            Elemento.Add("W", colArray(i).Width)
            Elemento.Add("CT", MMain.NT.COLORE(colArray(i).AppearanceCell.ForeColor))
            Elemento.Add("CS", MMain.NT.COLORE(colArray(i).AppearanceCell.BackColor))
            Elemento.Add("F", MMain.NT.CARATTERE(colArray(i).AppearanceCell.Font))
            ' NC is written only when the column Tag is a CCampo or a CCampoControllo. Other
            ' columns are saved without a field name.
            If TypeOf colArray(i).Tag Is CDati.CCampo Then
                Elemento.Add("NC", CType(colArray(i).Tag, CDati.CCampo).NomeCampo)
            ElseIf TypeOf colArray(i).Tag Is CDati.CCampoControllo Then
                Elemento.Add("NC", CType(colArray(i).Tag, CDati.CCampoControllo).NomeCampo)
            End If

            lstColonne.Add(Elemento)
        Next
        Risultato.Add("CO", lstColonne)

        Return Risultato

    End Function


    ''' <summary>
    ''' Funzione che restituisce un array contenente la lista dei parametri
    ''' utilizzati ad esempio in formule, script di controllo
    ''' </summary>
    ''' <param name="Stringa">Stringa da elaborare</param>
    ''' <returns></returns>
    Public Function EstraiListaCondizioni(ByVal Stringa As String) As List(Of String)
        Dim Risultato As New List(Of String)
        ' Nothing also compares equal to "" in VB, so both give an empty list.
        If Stringa = "" Then Return Risultato
        Dim StringaApp As String = Stringa
        StringaApp = Replace(StringaApp, "][", "] [")
        StringaApp = Replace(StringaApp, "}{", "} {")
        ' A token starts with $, [ or { and runs over letters, digits, _, . and #. It ends at ] or
        ' } or at a word boundary, so an unclosed "[a" is still returned as "[a". Brackets stay in
        ' the result, and NPAR strips them.
        Dim rgx As New System.Text.RegularExpressions.Regex("[$\[\{][a-zA-Z0-9_.#]+(?:\]|\}|\b)")
        Dim varMatch As System.Text.RegularExpressions.Match = rgx.Match(StringaApp)
        While varMatch.Success
            If Not Risultato.Contains(varMatch.Value) Then
                Risultato.Add(varMatch.Value)
            End If
            ' Every whole-token occurrence of the match is removed before searching again, so each token is
            ' returned once, in order of first appearance. For example, "[a]+{b}*[a]" gives "[a]",
            ' "{b}".
            StringaApp = rgx.Replace(StringaApp, Function(m) If(m.Value = varMatch.Value, "", m.Value))
            varMatch = rgx.Match(StringaApp)
        End While
        Return Risultato
    End Function
    ''' <summary>
    ''' Funzione che restituisce un dizionario che funge da array associativo per i parametri utilizzati ad esempio in formule
    ''' o script di controllo
    ''' </summary>
    ''' <param name="Stringa">Stringa da elaborare</param>
    ''' <returns></returns>
    Public Function EstraiDizionarioCondizioni(ByVal Stringa As String) As Dictionary(Of String, String)

        Dim ElencoCondizioni As List(Of String) = EstraiListaCondizioni(Stringa)
        Dim Risultato As New Dictionary(Of String, String)
        For Each Chiave In ElencoCondizioni
            ' Keys come from EstraiListaCondizioni, which already drops repeats, so Add never
            ' meets a duplicate key.
            Risultato.Add(Chiave, Nothing)
        Next

        Return Risultato

    End Function
    ''' <summary>
    ''' Funzione che restituisce 0 se il valore passato e' un DbNull, altrimenti il valore stesso
    ''' </summary>
    ''' <param name="Value">Variabile da testare</param>
    ''' <returns></returns>
    Public Function CheckValueDBNull(Value As Object) As Object
        ' Nothing is not DBNull, so it is returned unchanged, and the same holds in the two
        ' functions below.
        If IsDBNull(Value) Then
            Return 0
        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' Funzione che restituisce la data 01/01/1900 se il valore passato e' un DbNull, altrimenti il valore stesso
    ''' </summary>
    ''' <param name="Value">Variabile da testare</param>
    ''' <returns></returns>
    Public Function CheckDateDBNull(Value As Object) As Object
        If IsDBNull(Value) Then
            Return New Date(1900, 1, 1)
        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' Funzione che restituisce una stringa vuota se il valore passato e' un DbNull, altrimenti il valore stesso
    ''' </summary>
    ''' <param name="Value">Variabile da testare</param>
    ''' <returns></returns>
    Public Function CheckStringDBNull(Value As Object) As Object
        If IsDBNull(Value) Then
            Return ""
        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' Funzione che dovrebbe cambiare il formato di una data temporale in un numero, eliminando caratteri
    ''' di separazione delle varie parti (es. anno-mese_giorno, ora:minuti:secondi)
    ''' e restituisce una data priva dei caratteri separatori
    ''' </summary>
    ''' <param name="Data">Data fornita</param>
    ''' <returns></returns>
    Public Function TidToNum(ByRef Data As Date) As Double

        ' Data is ByRef, so a default Date is replaced by Now and the caller's variable changes
        ' too.
        If Data = Nothing Then Data = Now()

        Dim ATempT As String = Format(Year(Data), "0000")
        ATempT = ATempT & Format(Month(Data), "00")
        ATempT = ATempT & Format(Data, "dd")
        ATempT = ATempT & Format(Hour(Data), "00")
        ATempT = ATempT & Format(Minute(Data), "00")
        ATempT = ATempT & Format(Second(Data), "00")

        ' The string has the form yyyyMMddHHmmss, 14 digits. It is converted implicitly to Double
        ' on return, and NumToTid reads it back by position.
        Return ATempT


    End Function
    ''' <summary>
    ''' Converte in formato data un numero identificante anno, mese, giorno, ora, minuto, secondo
    ''' </summary>
    ''' <param name="DataNumero">Numero da convertire in data</param>
    ''' <returns></returns>
    Public Function NumToTid(DataNumero As Double) As Date

        ' The value is expected to have 14 digits in yyyyMMddHHmmss layout. A shorter or invalid
        ' value makes the Date constructor fail, and the catch returns the current UTC time.
        Dim ATmpTS As String = DataNumero
        Dim ATmppArnoS As String = Left((ATmpTS), 4)
        Dim ATmppMeseS As String = Mid((ATmpTS), 5, 2)
        Dim ATmppGiornoS As String = Mid((ATmpTS), 7, 2)
        Dim ATmppOraS As String = Mid((ATmpTS), 9, 2)
        Dim ATmppMinuS As String = Mid((ATmpTS), 11, 2)
        Dim ATmppSecoS As String = Mid((ATmpTS), 13, 2)


        Try
            Return New Date(ATmppArnoS, ATmppMeseS, ATmppGiornoS, ATmppOraS, ATmppMinuS, ATmppSecoS)

        Catch ex As Exception
            Return ORA()
        End Try


    End Function
    ''' <summary>
    ''' Toglie caratteri incapsulanti da Nomi
    ''' </summary>
    ''' <param name="Valore">Nome da trasformare</param>
    ''' <returns></returns>
    Public Function NPAR(Valore As String) As String

        Valore = Replace(Valore, "[", "")
        Valore = Replace(Valore, "]", "")
        Valore = Replace(Valore, "{", "")
        Valore = Replace(Valore, "}", "")

        Return Valore

    End Function

    ''' <summary>
    ''' Funzione che restituisce una data completa di ora per inserimento in sql
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="TipoDB"></param>
    ''' <returns></returns>
    Public Function NDATASQL(Data As Date, TipoDB As CDati.TipoDataBase) As String


        Select Case TipoDB
            Case CDati.TipoDataBase.Access
                ' For Access this variant quotes the date with apostrophes. NDATA uses #
                ' delimiters instead.
                Return " '" & Format(Data, "yyyy-MM-dd HH:mm:ss") & "' "
            Case CDati.TipoDataBase.SQLServer
                ' The colons are literal here, so the culture's time separator cannot change them.
                ' yyyyMMdd is read by SQL Server the same way whatever the language setting.
                Return "'" & Format(Data, "yyyyMMdd ") & Format(Data.Hour, "00") & ":" & Format(Data.Minute, "00") & ":" & Format(Data.Second, "00") & "'"
            Case Else
                Return ""
        End Select


    End Function
    ''' <summary>
    ''' Funzione che restituisce una data completa di ora per inserimento in sql
    ''' </summary>
    ''' <param name="Data">data con orario</param>
    ''' <returns></returns>
    Public Function NDATA(Data As Date) As String
        ' Without a Sistema the Access # syntax is used. An unhandled database type returns an
        ' empty string.
        If IsNothing(Sistema) = True Then Return " #" & Format(Data, "yyyy-MM-dd HH:mm:ss") & "# "
        Select Case Sistema.TipoDB
            Case CDati.TipoDataBase.Access
                Return " #" & Format(Data, "yyyy-MM-dd HH:mm:ss") & "# "
            Case CDati.TipoDataBase.SQLServer
                Return " '" & Format(Data, "yyyyMMdd HH:mm:ss") & "' "
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Funzione che genera un codice identificante anno, mese, giorno, ora, minuto, secondo
    ''' </summary>
    ''' <returns></returns>
    Public Function NTID() As Double

        Dim ATempT As Date = ORA()
        If ATempT = Nothing Then ATempT = Now()

        Dim ATempTS As String = Format(Year(ATempT), "0000")
        ATempTS = ATempTS & Format(Month(ATempT), "00")
        ATempTS = ATempTS & Format(ATempT, "dd")
        ATempTS = ATempTS & Format(Hour(ATempT), "00")
        ATempTS = ATempTS & Format(Minute(ATempT), "00")
        ATempTS = ATempTS & Format(Second(ATempT), "00")

        Return ATempTS

    End Function

    ''' <summary>
    ''' Funzione che restituisce l'ora corretta del sistema
    ''' </summary>
    ''' <returns></returns>
    Public Function ORA() As Date
        ' The value is UTC, not local time. NTID and the fallback in NumToTid therefore work in
        ' UTC.
        Dim oraLoc As Date = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
        Return oraLoc
    End Function

    ''' <summary>
    ''' Funzione che restituisce il permesso applicato all'utente specificato
    ''' </summary>
    ''' <param name="Permesso">Permesso da testare (maschera bit)</param>
    ''' <returns></returns>
    Public Overloads Function NPER(Permesso As Double, Sistema As CSistema) As Boolean
        ' A zero mask is always denied, whatever the user category.
        If Permesso = 0 Then Return False
        If Permesso And Sistema.CategoriaUtente Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Funzione che resituisce il permesso applicato all'utente corrente
    ''' </summary>
    ''' <param name="Permesso">Permesso da testare (maschera bit)</param>
    ''' <returns></returns>
    Public Overloads Function NPER(Permesso As Double) As Boolean
        If Permesso = 0 Then Return False
        ' With no current Sistema, every nonzero permission is granted.
        If IsNothing(MMain.NT.Sistema) Then Return True
        ' And on two Doubles converts both to integral values and masks them, and any nonzero
        ' result grants. For example, permission 6 with category 4 gives 4, which is True. With
        ' category 1 it gives 0, which is False.
        If Permesso And MMain.NT.Sistema.CategoriaUtente Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Funzione che restituisce il permesso applicato all'utente specificato
    ''' </summary>
    ''' <param name="Permesso">Permesso da testare (maschera bit)</param>
    ''' <param name="CategoriaUtente">Categoria utente</param>
    ''' <returns></returns>
    Public Overloads Function NPER(Permesso As Double, CategoriaUtente As Double) As Boolean
        If Permesso = 0 Then Return False
        If Permesso And CategoriaUtente Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Funzione che converte apici singoli in apici doppi
    ''' </summary>
    ''' <param name="Valore">Stringa da convertire</param>
    ''' <returns></returns>
    Public Function CONVAP(Valore As String) As String
        ' Doubles apostrophes for use inside an SQL string literal. For example, l'uno becomes
        ' l''uno.
        Return Replace(Valore, "'", "''")
    End Function
    ''' <summary>
    ''' Funzione che converte un valore intero in booleano
    ''' </summary>
    ''' <returns></returns>
    Public Function CONVBO(Valore As Integer) As Boolean
        ' Any nonzero value is True, negatives included.
        If Valore = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function CONVBO(Valore As String) As Boolean
        ' Only the exact text "1" is True. "true" or " 1" give False.
        If Valore = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function CONVBO(Valore As Boolean) As Integer
        If Valore = True Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Funzione che aggiunge ad un stringa degli spazi fino al raggiungimento del numero di caratteri prestabiliti
    ''' </summary>
    ''' <param name="Stringa">Stringa a cui aggiungere spazi</param>
    ''' <param name="Spazi">Numero di spazi che dovrà contenere la stringa aumentata</param>
    ''' <returns></returns>
    Public Function StringaConSpazi(Stringa As String, Spazi As Integer) As String
        ' Truncates to Spazi characters and then pads with spaces. For example, ("abc", 5) gives
        ' "abc  " and ("abcdef", 4) gives "abcd". Spazi 0 gives "".
        Dim StringaApp As String = Mid(Stringa, 1, Spazi)
        Dim LenS As Integer = Len(StringaApp)
        For i As Integer = LenS To (Spazi - 1)
            StringaApp = StringaApp & " "
        Next
        Return StringaApp
    End Function
    ''' <summary>
    ''' Funzione che converte gradi sessagesimali in radianti
    ''' </summary>
    ''' <param name="Angolo">Valore in gradi sessagesimali</param>
    ''' <returns></returns>
    Public Function RAD(Angolo As Double) As Double
        Return (Angolo * Math.PI) / 180
    End Function
    ''' <summary>
    ''' Funzione che restituisce un valore come stringa e converte il separatore decimale in punto
    ''' </summary>
    ''' <param name="Valore">Valore</param>
    ''' <returns></returns>
    Public Function CONVI(Valore As Double) As String
        ' ToString uses the current culture, so a comma decimal separator becomes a dot. For
        ' example, 1234,5 gives "1234.5".
        Return Replace(Valore.ToString, ",", ".")
    End Function
    Public Property Localita As String
        Get
            Return _Localita
        End Get
        Set(value As String)
            _Localita = value
        End Set
    End Property

End Class
