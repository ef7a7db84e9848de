Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Class CDati

    ''' <summary>
    ''' The system columns every table made by CreaTabella carries, in Jet DDL. The INSERTs of the
    ''' program (CDatiMng, CImportatoreDati, estrazioni, CStampa, CreaLista, CreaArchivio, the
    ''' so_settings, so_localusers and so_dbversion rows) all write this same set: gguid, tid
    ''' (time of the last change), eli, arc, ut (last user), uta (assigned users), exp (stored
    ''' expressions), gguidp and tap (parent record and parent table), ind, dsp and dsc (pending
    ''' documents), dsq1 and dsq2, utc and tidc (creator and creation time).
    ''' </summary>
    Private ReadOnly ColonneSistema As String()() = {
        New String() {"gguid", "VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY"},
        New String() {"tid", "DOUBLE NOT NULL DEFAULT 0"},
        New String() {"eli", "INTEGER NOT NULL DEFAULT 0"},
        New String() {"arc", "INTEGER NOT NULL DEFAULT 0"},
        New String() {"ut", "VARCHAR(255) NOT NULL DEFAULT ''"},
        New String() {"uta", "TEXT NOT NULL DEFAULT ''"},
        New String() {"exp", "TEXT NOT NULL DEFAULT ''"},
        New String() {"gguidp", "VARCHAR(40) NOT NULL DEFAULT ''"},
        New String() {"ind", "INTEGER NOT NULL DEFAULT 0"},
        New String() {"tap", "VARCHAR(255) NOT NULL DEFAULT ''"},
        New String() {"dsp", "TEXT NOT NULL DEFAULT ''"},
        New String() {"dsc", "TEXT NOT NULL DEFAULT ''"},
        New String() {"dsq1", "DOUBLE NOT NULL DEFAULT 0"},
        New String() {"dsq2", "DOUBLE NOT NULL DEFAULT 0"},
        New String() {"utc", "VARCHAR(255) NOT NULL DEFAULT ''"},
        New String() {"tidc", "DOUBLE NOT NULL DEFAULT 0"}}

    ''' <summary>
    ''' Creates a table with the system columns, its gguid index and its so_tables row (full
    ''' permissions for every category, param "{}", label = name). Names are stored lowercased, as
    ''' SalvaCampo stores them. A table that already exists is an error (E017A), unless
    ''' NoErroreSuEsiste is set: then nothing is done and True is returned, as in SalvaCampo.
    ''' </summary>
    Public Function CreaTabella(NomeTabella As String, Sistema As CSistema, ByRef errore As CPocketSell.CErrore, NoErroreSuEsiste As Boolean) As Boolean
        errore.Reset()
        Try
            Dim Etichetta As String = NomeTabella
            NomeTabella = LCase(NomeTabella)
            If EsisteTabella(NomeTabella, Sistema) Then
                If NoErroreSuEsiste Then Return True
                errore.CodiceErrore = "E017A"
                errore.MessaggioErrore = NT.TR("TABLEALREADYEXIST") & " " & NomeTabella
                Return False
            End If

            Dim Comando As String = ""
            For Each C As String() In ColonneSistema
                Comando &= "[" & C(0) & "] " & C(1) & ","
            Next
            If Not Sistema.EseguiSQL("CREATE TABLE " & NomeTabella & " (" & Mid(Comando, 1, Len(Comando) - 1) & ")", errore, "88", False) Then Return False
            If Not CreaIndice(Sistema, "nindex_" & NomeTabella, NomeTabella, "gguid", errore) Then Return False

            ' The so_tables row carries values, so they go in as parameters.
            Comando = "INSERT INTO so_tables (gguid,tid,eli,arc,ut,displayable,eliminable,editable,tablename,syncyes,syncsel,[param],expressions,tablelabel,newlabel,ind,lgroup) VALUES (@p0,@p1,0,0,@p2,@p3,@p4,@p5,@p6,@p7,0,'{}','[]',@p8,'',@p9,'')"
            Dim Valori As Object() = {Guid.NewGuid.ToString, NT.NTID, Sistema.NomeUtente, PermessoTotale, PermessoTotale, PermessoTotale, NomeTabella, PermessoTotale, Etichetta, CInt(RecuperaIND("so_tables", Sistema))}
            Sistema.ComandoSQL(Comando, Valori).ExecuteNonQuery()
            DASINCRONIZZARE = True
        Catch ex As Exception
            errore.CodiceErrore = "E017"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds a field's column by its type, plus the companion columns the rest of the program reads
    ''' and EliminaCampo drops: thumb_ (picture or signature thumbnail), file_ (file name), gguid_
    ''' (chosen row of a sub-table or tree node), dat_ (document state or position data), lat_ and
    ''' lng_. Separators and buttons have no column.
    ''' </summary>
    Public Function CreaCampoInTabella(Tipo As TipoCampo, NomeTabella As String, NomeCampo As String, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim Colonne As New List(Of String())
            Select Case Tipo
                Case TipoCampo.Separatore, TipoCampo.Pulsante
                    Return True
                Case TipoCampo.NumeroIntero, TipoCampo.Check
                    Colonne.Add({NomeCampo, "INTEGER NOT NULL DEFAULT 0"})
                Case TipoCampo.Colore
                    ' -1 is "no colour", as ValoreDefaultCampo gives it.
                    Colonne.Add({NomeCampo, "INTEGER NOT NULL DEFAULT -1"})
                Case TipoCampo.NumeroVirgola, TipoCampo.Valuta, TipoCampo.Percentuale, TipoCampo.NumeroInteroBIG
                    Colonne.Add({NomeCampo, "DOUBLE NOT NULL DEFAULT 0"})
                Case TipoCampo.Data
                    ' An empty date is NULL.
                    Colonne.Add({NomeCampo, "DATETIME"})
                Case Else
                    Colonne.Add({NomeCampo, "TEXT NOT NULL DEFAULT ''"})
            End Select
            Select Case Tipo
                Case TipoCampo.Immagine, TipoCampo.Firma
                    Colonne.Add({"thumb_" & NomeCampo, "OLEOBJECT"})
                Case TipoCampo.File
                    Colonne.Add({"file_" & NomeCampo, "TEXT NOT NULL DEFAULT ''"})
                Case TipoCampo.SottoTabella, TipoCampo.Albero
                    Colonne.Add({"gguid_" & NomeCampo, "TEXT NOT NULL DEFAULT ''"})
                Case TipoCampo.StatoDocumento
                    Colonne.Add({"dat_" & NomeCampo, "TEXT NOT NULL DEFAULT ''"})
                Case TipoCampo.PosizioneGeografica
                    Colonne.Add({"dat_" & NomeCampo, "TEXT NOT NULL DEFAULT ''"})
                    Colonne.Add({"lat_" & NomeCampo, "DOUBLE NOT NULL DEFAULT 0"})
                    Colonne.Add({"lng_" & NomeCampo, "DOUBLE NOT NULL DEFAULT 0"})
            End Select
            For Each C As String() In Colonne
                If Not AggiungiColonna(Sistema, NomeTabella, C(0), C(1), errore) Then Return False
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E018"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' ALTER TABLE ADD; Jet leaves the rows already there NULL, so a NOT NULL column is then
    ''' filled with its default, as CreaDataBaseBase does for lgroup.
    ''' </summary>
    Private Function AggiungiColonna(Sistema As CSistema, NomeTabella As String, NomeColonna As String, TipoSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean
        If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " ADD [" & NomeColonna & "] " & TipoSQL, errore, "89", False) Then Return False
        If InStr(TipoSQL, "NOT NULL DEFAULT ") > 0 Then
            Return Sistema.EseguiSQL("UPDATE " & NomeTabella & " SET [" & NomeColonna & "]=" & Mid(TipoSQL, InStr(TipoSQL, "DEFAULT ") + 8) & " WHERE [" & NomeColonna & "] IS NULL", errore, "95", False)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs on every open, after the system tables: every table listed in so_tables that exists
    ''' gets the system columns it lacks, so the program's INSERTs (which write all of them) work
    ''' on tables made by older versions.
    ''' </summary>
    Public Function ControllaDataBaseSpecifico(Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            For Each NomeTabella As String In Sistema.ElencoTabelle().Keys
                Dim Presenti As New List(Of String)
                For Each C As String In Sistema.ElencoCampi(NomeTabella)
                    Presenti.Add(LCase(C))
                Next
                ' gguid is the key: a table without it is not one of these.
                If Not Presenti.Contains("gguid") Then Continue For
                For Each C As String() In ColonneSistema
                    If Not Presenti.Contains(C(0)) Then
                        If Not AggiungiColonna(Sistema, NomeTabella, C(0), C(1), errore) Then Return False
                    End If
                Next
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E021"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The table's definition from its so_tables row and so_fields rows, as CaricaTabelleBase
    ''' last loaded them into TabellaTabelle and TabellaCampi. Nothing for an unknown table or an
    ''' unreadable definition. The result is kept in ElencoTabelleDB until the next
    ''' CaricaTabelleBase, so callers share it and must not change it.
    ''' </summary>
    Public Function CreaCTabellaDB(Sistema As CSistema, NomeTabella As String) As CTabellaDB
        Dim Chiave As String = LCase(NomeTabella)
        If ElencoTabelleDB.ContainsKey(Chiave) Then Return ElencoTabelleDB(Chiave)
        Try
            Dim Riga As DataRow = Nothing
            For Each R As DataRow In TabellaTabelle.Rows
                If R.RowState <> DataRowState.Deleted AndAlso LCase(R("tablename").ToString) = Chiave Then
                    Riga = R
                    Exit For
                End If
            Next
            If IsNothing(Riga) Then Return Nothing

            Dim T As New CTabellaDB
            T.NomeTabella = Riga("tablename")
            T.EtichettaTabella = ControllaNull(TipoCampo.Testo, Riga("tablelabel"))
            T.EtichettaNuovo = ControllaNull(TipoCampo.Testo, Riga("newlabel"))
            T.Parametri = DizionarioJSON(Riga("param"))
            If T.Parametri.ContainsKey("TTYPE") Then T.TipoTabella = CInt(T.Parametri("TTYPE"))
            Dim Espressioni As String = ControllaNull(TipoCampo.Testo, Riga("expressions"))
            Dim JA As JArray = If(Espressioni = "", New JArray, JsonConvert.DeserializeObject(Of JArray)(Espressioni))
            For Each JO As JObject In JA
                T.Espressioni.Add(JO)
            Next
            ' CaricaDettaglio compares this with the record's stored copy serialized the same way.
            T.StringaEspressioni = JsonConvert.SerializeObject(JA)
            T.TriggerLettura = ListaJSON(T.Parametri, "trigger")
            T.TriggerScrittura = ListaJSON(T.Parametri, "triggerw")
            T.Editabile = ControllaNull(TipoCampo.NumeroVirgola, Riga("editable"))
            T.Visualizzabile = ControllaNull(TipoCampo.NumeroVirgola, Riga("displayable"))
            T.Eliminabile = ControllaNull(TipoCampo.NumeroVirgola, Riga("eliminable"))
            T.Scaricabile_SI = ControllaNull(TipoCampo.NumeroVirgola, Riga("syncyes"))
            T.Scaricabile_SEL = ControllaNull(TipoCampo.NumeroVirgola, Riga("syncsel"))
            T.Indice = ControllaNull(TipoCampo.NumeroIntero, Riga("ind"))
            T.GruppoLimite = ControllaNull(TipoCampo.Testo, Riga("lgroup"))

            ' TabellaCampi is ordered by columnindex, and so is ListaCampi.
            T.ListaCampi = New List(Of String)
            For Each R As DataRow In TabellaCampi.Rows
                If R.RowState <> DataRowState.Deleted AndAlso LCase(R("tablename").ToString) = Chiave AndAlso Not T.Campi.ContainsKey(R("fieldname")) Then
                    T.Campi.Add(R("fieldname"), CreaCCampo(R))
                    T.ListaCampi.Add(R("fieldname"))
                End If
            Next
            ElencoTabelleDB(Chiave) = T
            Return T
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A field from its so_fields row: the inverse of the UPDATE in SalvaCampo. The width type
    ''' travels in the style under "L".
    ''' </summary>
    Public Function CreaCCampo(Riga As DataRow) As CCampo
        Dim C As New CCampo
        C.GGUID = Riga("gguid")
        C.Eli = ControllaNull(TipoCampo.NumeroIntero, Riga("eli"))
        C.Arc = ControllaNull(TipoCampo.NumeroIntero, Riga("arc"))
        C.NomeCampo = Riga("fieldname")
        C.NomeTabella = Riga("tablename")
        C.EtichettaCampo = ControllaNull(TipoCampo.Testo, Riga("fieldlabel"))
        C.EtichettaCampo2 = ControllaNull(TipoCampo.Testo, Riga("fieldlabel2"))
        C.LarghezzaColonna = ControllaNull(TipoCampo.NumeroVirgola, Riga("columnwidth"))
        C.TipoCampo = CInt(Riga("fieldtype"))
        C.Editabile = ControllaNull(TipoCampo.NumeroVirgola, Riga("editable"))
        C.Visualizzabile = ControllaNull(TipoCampo.NumeroVirgola, Riga("displayable"))
        C.Eliminabile = ControllaNull(TipoCampo.NumeroVirgola, Riga("eliminable"))
        C.VisualizzaColonna = NT.CONVBO(CInt(ControllaNull(TipoCampo.NumeroIntero, Riga("viewcolumn"))))
        C.Obbligatorio = NT.CONVBO(CInt(ControllaNull(TipoCampo.NumeroIntero, Riga("obligatory"))))
        C.diBase = NT.CONVBO(CInt(ControllaNull(TipoCampo.NumeroIntero, Riga("ofsystem"))))
        C.Pannello = ControllaNull(TipoCampo.Testo, Riga("panel"))
        C.IndicePannello = ControllaNull(TipoCampo.NumeroIntero, Riga("panelindex"))
        C.Indice = ControllaNull(TipoCampo.NumeroIntero, Riga("ind"))
        C.IndiceColonna = ControllaNull(TipoCampo.NumeroIntero, Riga("columnindex"))
        C.Parametri = DizionarioJSON(Riga("param"))
        C.Espressione = DizionarioJSON(Riga("expression"))
        C.Stile = DizionarioJSON(Riga("style"))
        If C.Stile.ContainsKey("L") Then C.Larghezza = CInt(C.Stile("L"))
        Return C
    End Function

    ''' <summary>
    ''' The field of a table from the so_fields rows CaricaTabelleBase loaded; Nothing if absent.
    ''' </summary>
    Public Function CreaCCampo(Sistema As CSistema, NomeTabella As String, NomeCampo As String) As CCampo
        For Each R As DataRow In TabellaCampi.Rows
            If R.RowState <> DataRowState.Deleted AndAlso LCase(R("tablename").ToString) = LCase(NomeTabella) AndAlso LCase(R("fieldname").ToString) = LCase(NomeCampo) Then
                Return CreaCCampo(R)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The control-side copy of a field. Parametri and Stile are copied, so the copy can change
    ''' them; the style gets "TF" (font: 0 plain) when missing, since the editors read it with no
    ''' check.
    ''' </summary>
    Public Function CreaCCampoControllo(Campo As CCampo) As CCampoControllo
        Dim C As New CCampoControllo
        C.GGUID = Campo.GGUID
        C.NomeCampo = Campo.NomeCampo
        C.NomeTabella = Campo.NomeTabella
        C.Controllo = Campo.Controllo
        C.ValoreCampo = Campo.ValoreCampo
        C.ValoreCampoOLD = Campo.ValoreCampoOLD
        C.TipoCampo = Campo.TipoCampo
        C.Parametri = New Dictionary(Of String, Object)(Campo.Parametri)
        C.Indice = Campo.Indice
        C.Speciale = Campo.Speciale
        C.Obbligatorio = Campo.Obbligatorio
        C.Editabile = Campo.Editabile
        C.Visualizzabile = Campo.Visualizzabile
        C.Pannello = Campo.Pannello
        C.IndicePannello = Campo.IndicePannello
        C.EtichettaCampo = Campo.EtichettaCampo
        C.Larghezza = Campo.Larghezza
        C.NoDuplicabile = Campo.NoDuplicabile
        C.LarghezzaColonna = Campo.LarghezzaColonna
        C.VisualizzaColonna = Campo.VisualizzaColonna
        C.IndiceColonna = Campo.IndiceColonna
        C.Ordinamento = Campo.Ordinamento
        C.Stile = New Dictionary(Of String, Object)(Campo.Stile)
        If Not C.Stile.ContainsKey("TF") Then C.Stile.Add("TF", 0)
        Return C
    End Function

    ''' <summary>
    ''' DBNull or Nothing become the type's default (ValoreDefaultCampo): "" for text, 0 for
    ''' numbers, False for a check, -1 for a colour; a date stays DBNull.
    ''' </summary>
    Public Function ControllaNull(Tipo As TipoCampo, ValoreCampo As Object) As Object
        If IsNothing(ValoreCampo) OrElse IsDBNull(ValoreCampo) Then Return ValoreDefaultCampo(Tipo)
        Return ValoreCampo
    End Function

    ''' <summary>
    ''' A column's value as an SQL literal, by the column's data type (see the other overload).
    ''' Binary data has no literal and gives NULL.
    ''' </summary>
    Public Function PreparaCampoXSQL(Colonna As DataColumn, ValoreCampo As Object) As String
        Dim TipoDB As TipoDataBase = TipoDataBase.Access
        If Not IsNothing(NT.Sistema) Then TipoDB = NT.Sistema.TipoDB
        Select Case Colonna.DataType.ToString
            Case "System.String"
                Return PreparaCampoXSQL(TipoCampo.Testo, TipoDB, ValoreCampo)
            Case "System.Boolean"
                Return PreparaCampoXSQL(TipoCampo.Check, TipoDB, ValoreCampo)
            Case "System.DateTime"
                Return PreparaCampoXSQL(TipoCampo.Data, TipoDB, ValoreCampo)
            Case "System.Byte[]"
                Return "NULL"
            Case Else
                Return PreparaCampoXSQL(TipoCampo.NumeroVirgola, TipoDB, ValoreCampo)
        End Select
    End Function

    ''' <summary>
    ''' A field's value as an SQL literal of its type: text quoted with its quotes doubled, numbers
    ''' with a dot (NT.CONVI), a check as 1 or 0 (NT.CONVBO), a date as NT.NDATASQL writes it for
    ''' the database type. DBNull or Nothing count as the type's default (ControllaNull), so an
    ''' empty text is '' and an empty number 0; an empty date (DBNull, Nothing, "" or the unset
    ''' date) is NULL.
    ''' </summary>
    Public Function PreparaCampoXSQL(Tipo As TipoCampo, TipoDB As TipoDataBase, ValoreCampo As Object) As String
        Dim V As Object = ControllaNull(Tipo, ValoreCampo)
        Select Case Tipo
            Case TipoCampo.Data
                If IsDBNull(V) OrElse (TypeOf V Is String AndAlso Trim(V) = "") Then Return "NULL"
                Dim D As Date = CDate(V)
                If D = Date.MinValue Then Return "NULL"
                Return NT.NDATASQL(D, TipoDB)
            Case TipoCampo.Check
                If TypeOf V Is String AndAlso Trim(V) = "" Then V = False
                Return NT.CONVBO(CBool(V)).ToString
            Case TipoCampo.NumeroIntero, TipoCampo.NumeroInteroBIG, TipoCampo.NumeroVirgola, TipoCampo.Valuta, TipoCampo.Percentuale, TipoCampo.Colore
                If TypeOf V Is Boolean Then Return NT.CONVBO(CBool(V)).ToString
                ' Text is read as ConvertiValoreCampoInStringa reads it: comma or dot decimals.
                If TypeOf V Is String Then Return NT.CONVI(Val(Replace(V, ",", ".")))
                Return NT.CONVI(CDbl(V))
            Case Else
                Return "'" & NT.CONVAP(V.ToString) & "'"
        End Select
    End Function

    ''' <summary>
    ''' A reminder from its so_notifications row: the inverse of what SalvaNotifica writes, so that
    ''' saving it again updates the same row.
    ''' </summary>
    Public Function CreaCNotifica(Riga As DataRow, ByRef errore As CPocketSell.CErrore) As CNotifica
        errore.Reset()
        Try
            Dim N As New CNotifica
            N.GGUID = Riga("gguid")
            N.ELI = ControllaNull(TipoCampo.NumeroIntero, Riga("eli"))
            N.GGUIDPadre = ControllaNull(TipoCampo.Testo, Riga("gguidp"))
            N.TabellaPadre = ControllaNull(TipoCampo.Testo, Riga("tap"))
            N.Uta = ControllaNull(TipoCampo.Testo, Riga("uta"))
            N.Titolo = ControllaNull(TipoCampo.Testo, Riga("notificationtitle"))
            N.TemplateTitolo = ControllaNull(TipoCampo.Testo, Riga("ttitle"))
            N.Descrizione = ControllaNull(TipoCampo.Testo, Riga("notificationdescription"))
            N.TemplateDescrizione = ControllaNull(TipoCampo.Testo, Riga("tdescription"))
            N.Tipo = CInt(ControllaNull(TipoCampo.NumeroIntero, Riga("notificationtype")))
            N.TempoPromemoria = CInt(ControllaNull(TipoCampo.NumeroIntero, Riga("remindertype")))
            N.Ripetizione = ControllaNull(TipoCampo.NumeroIntero, Riga("repeat"))
            N.CampoData = ControllaNull(TipoCampo.Testo, Riga("fielddate"))
            N.Letto = NT.CONVBO(CInt(ControllaNull(TipoCampo.Check, Riga("read"))))
            Dim P As String = ControllaNull(TipoCampo.Testo, Riga("param"))
            If P <> "" Then N.Parametri = JsonConvert.DeserializeObject(Of JObject)(P)
            If IsNothing(N.Parametri) Then N.Parametri = New JObject
            If Not IsDBNull(Riga("date")) Then N.Data = Riga("date")
            If Not IsDBNull(Riga("noticedate")) Then N.DataNotifica = Riga("noticedate")
            If Not IsDBNull(Riga("dateb")) Then N.DataPromemoria = Riga("dateb")
            If Not IsDBNull(Riga("datestop")) Then N.DataFinoA = Riga("datestop")
            Return N
        Catch ex As Exception
            errore.CodiceErrore = "E051"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A JSON object column as a dictionary; empty text gives an empty dictionary. Nested values
    ''' stay JObject or JArray.
    ''' </summary>
    Private Function DizionarioJSON(Testo As Object) As Dictionary(Of String, Object)
        Dim D As Dictionary(Of String, Object) = Nothing
        Dim S As String = ControllaNull(TipoCampo.Testo, Testo)
        If S <> "" Then D = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(S)
        If IsNothing(D) Then D = New Dictionary(Of String, Object)
        Return D
    End Function

    ''' <summary>
    ''' The objects of a JSON array held in a parameter (trigger, triggerw); empty if absent.
    ''' </summary>
    Private Function ListaJSON(Parametri As Dictionary(Of String, Object), Chiave As String) As List(Of JObject)
        Dim L As New List(Of JObject)
        If Parametri.ContainsKey(Chiave) AndAlso TypeOf Parametri(Chiave) Is JArray Then
            For Each JO As JObject In CType(Parametri(Chiave), JArray)
                L.Add(JO)
            Next
        End If
        Return L
    End Function

End Class
