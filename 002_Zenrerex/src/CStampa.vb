' Turns a print template, stored as JSON in so_prints, into a TX Text Control document in the
' TFinale control. The Stampa overloads first copy the record and its related rows into print
' tables on the CNPRINTER OleDb connection. They rebuild each table with CreaTabellaStampa and
' fill it through EseguiSQL and SalvaTabellaAggiuntiva. GeneraEtichetta then lays out a label grid
' when the template has "larghezzapaginae"; otherwise GeneraStampa stacks five bands with page
' breaks. Both load every template SQL string into StringheSQL and fill fields and images through
' GiraCampi, and the class fields carry this state from one step to the next.
Imports System.Data.OleDb
Imports System.Globalization
Imports DevExpress.XtraPrinting.BarCode
Imports DevExpress.XtraPrinting.BarCode.Native
Imports TXTextControl

''' <summary>
''' Holds one print job's state at a time: each Stampa call overwrites SistemaLocale, ElencoValute,
''' StringheSQL and the band blocks. Every generator writes into the same TextControls reached
''' through MMain.FM, so two prints must not run through one instance at the same time.
''' </summary>
Friend Class CStampa
    Private Mascheratore As New DevExpress.XtraEditors.ButtonEdit

    ''' <summary>
    ''' Page counter for GeneraStampa. It is set to 1 at the start and raised by one at each page
    ''' break in ElaboraDettagli. FissaNumeriPagine copies it into "&lt;p" field names, and the
    ''' final pass writes it into "&lt;P&gt;" fields, so "&lt;P&gt;" shows the page count reached at
    ''' the end.
    ''' </summary>
    Dim NumeroPagine As String = 0
    ''' <summary>
    ''' Set by every Stampa overload. RecuperaImmagine reads it to fetch files and to test Cloud, so
    ''' RecuperaImmagine needs a Stampa call on this instance first.
    ''' </summary>
    Private SistemaLocale As CSistema = Nothing
    ''' <summary>
    ''' Results of the template's SQL strings, keyed by each entry's "id", cleared and refilled at
    ''' the start of GeneraStampa and GeneraEtichetta. The first key added is the base source, used
    ''' for "{...}" placeholders, for the title and, in labels, for the rows to print.
    ''' </summary>
    Private StringheSQL As New Dictionary(Of String, DataTable)
    ''' <summary>
    ''' Field definitions per SQL id, built by CreaCTabellaDB from each entry's "tablename".
    ''' GiraCampi fills a text field only when its "NC" is found in these Campi or is "ind", and it
    ''' uses the definition's Visualizzabile to blank hidden fields.
    ''' </summary>
    Private TabelleStringheSQL As New Dictionary(Of String, CDati.CTabellaDB)

    ''' <summary>
    ''' Page defaults of an A4 sheet, 297 by 210 with 10 on every side. Both generators overwrite
    ''' the sizes, the margins and InOrizzontale from the template keys before using them.
    ''' </summary>
    Private NomeFormatoPagina As String = "A4"
    Private AltezzaPagina As Long = 297
    Private LarghezzaPagina As Long = 210
    Private MargineSuperiore As Long = 10
    Private MargineInferiore As Long = 10
    Private MargineDestro As Long = 10
    Private MargineSinistro As Long = 10
    Private InOrizzontale As Boolean = False

    ''' <summary>
    ''' HPagina is the full page height and HReale the page height minus the top and bottom margins,
    ''' both set in GeneraStampa. HAttuale is the running height: AggiungiBlocco raises it and each
    ''' page break resets it. Every fit test compares HAttuale plus the next pieces with HReale.
    ''' </summary>
    Private HPagina As Long = 0 'Altezza pagina
    Private HReale As Long = 0 'Altezza reale
    Private HAttuale As Long = 0 'Altezza già utilizzata

    ''' <summary>
    ''' The five report bands. GeneraStampa replaces all of them with new instances on every run and
    ''' binds each one to a pair of form TextControls: the template and its filled copy.
    ''' </summary>
    Private BloccoInizioReport As New CBLoccoStampa
    Private BloccoInizioPagina As New CBLoccoStampa
    Private BloccoDettaglio As New CBLoccoStampa
    Private BloccoFinePagina As New CBLoccoStampa
    Private BloccoFineReport As New CBLoccoStampa

    ''' <summary>
    ''' Controls whether missing cloud images are downloaded: 0 means the user has not been asked
    ''' yet, 1 download, 2 skip. RecuperaImmagine asks once and keeps the answer for every later
    ''' image handled by this instance. A caller can set it back to 0 to ask again.
    ''' </summary>
    Public ScaricaImmagine As Integer = 0
    ''' <summary>
    ''' Row alternation colours, empty until the template's "colors", "color1" and "color2" keys set
    ''' them. Only when all three are non-empty do the detail routines repaint cells. Every table
    ''' cell whose back colour equals ColoreS gets Colore1 on even rows and Colore2 on odd rows.
    ''' </summary>
    Private ColoreS As New Drawing.Color
    Private Colore1 As New Drawing.Color
    Private Colore2 As New Drawing.Color
    ''' <summary>
    ''' One barcode control reused for every barcode image: GiraCampi sets its size, symbology and
    ''' text, then draws it to a bitmap. New gives it no border and a white background.
    ''' </summary>
    Private CodiceBarre As New DevExpress.XtraEditors.BarCodeControl
    ''' <summary>
    ''' Maps lowercase "table|field" to the "CU1" value from so_fields and is filled by
    ''' CaricaValute. GiraCampi uses it as the culture name for currency fields whose mask has an
    ''' empty "CU1".
    ''' </summary>
    Private ElencoValute As New Dictionary(Of String, String)
    ''' <summary>
    ''' Compares NomeTabella with the tables listed for CNPRINTER, ignoring case through UCase on
    ''' both sides. Only schema rows of type "TABLE" are requested, so views do not match. Returns
    ''' False when no name matches, including when the list is empty.
    ''' </summary>
    Public Function EsisteTabella(NomeTabella As String) As Boolean
        Dim dt As DataTable
        dt = MMain.NT.CNPRINTER.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        For CNT As Integer = 0 To dt.Rows.Count - 1
            If UCase(dt.Rows(CNT).Item("TABLE_NAME").ToString) = UCase(NomeTabella) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs a command on CNPRINTER and reports failure through errore instead of throwing. It sets
    ''' E153 for an empty string, E154 when the connection is Nothing, E155 when it is not open, and
    ''' E156 with the exception text when execution fails. errore is reset first, so each call
    ''' discards the previous error.
    ''' </summary>
    Public Function EseguiSQL(StringaSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        If StringaSQL = "" Then
            errore.CodiceErrore = "E153"
            errore.MessaggioErrore = "Stringa SQL mancante"
            Return False
        End If
        If IsNothing(MMain.NT.CNPRINTER) Then
            errore.CodiceErrore = "E154"
            errore.MessaggioErrore = "Connessione database chiusa"
            Return False
        End If
        If Not MMain.NT.CNPRINTER.State = ConnectionState.Open Then
            errore.CodiceErrore = "E155"
            errore.MessaggioErrore = "Connessione database chiusa"
            Return False
        End If
        Try
            Dim cm As OleDbCommand
            cm = MMain.NT.CNPRINTER.CreateCommand()
            cm.CommandText = StringaSQL
            Dim r As OleDbDataReader
            Dim RecordCancellati As Integer
            r = cm.ExecuteReader()
            RecordCancellati = r.RecordsAffected
        Catch ex As Exception
            errore.CodiceErrore = "E156"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Prepares an empty print table on CNPRINTER named NomeTabella, whose columns copy the column
    ''' types of the table of the same name read through Sistema.Tabella. Returns False with errore
    ''' set when creation or an ALTER fails. It also returns False after a message box for an
    ''' unmapped type, leaving the table with only the columns added so far.
    ''' </summary>
    Public Function CreaTabellaStampa(Sistema As CSistema, NomeTabella As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' An existing table is emptied and dropped so it can be rebuilt with the current
            ' columns. The first DELETE's result is not checked, because the DROP decides the
            ' path.
            If EsisteTabella(NomeTabella) Then
                EseguiSQL("DELETE FROM " & NomeTabella, errore)
                ' When the DROP fails, the table is emptied again and kept as it is, and the
                ' function returns True without re-adding columns. A table that survives this way
                ' keeps its old column set.
                If Not EseguiSQL("DROP TABLE [" & NomeTabella & "]", errore) Then
                    EseguiSQL("DELETE FROM " & NomeTabella, errore)
                    Return True
                End If
            End If
            ' The table starts with no columns; each one is added by its own ALTER TABLE in the
            ' loop.
            If Not EseguiSQL("CREATE TABLE [" & NomeTabella & "]", errore) Then Return False
            ' The column list comes from Sistema.Tabella, not from CNPRINTER, so the source table
            ' must exist on the Sistema side under the same name. Only its schema is used; its
            ' rows are ignored.
            Dim Tabella As DataTable = Sistema.Tabella("SELECT * FROM [" & NomeTabella & "]")
            Dim SQL As String = ""
            For Each colonna As DataColumn In Tabella.Columns
                SQL = ""
                ' Type mapping: String becomes MEMO with default '', Double and Single become
                ' DOUBLE with default 0, Int32 and Boolean become INTEGER with default 0. DateTime
                ' becomes a nullable DATETIME and Byte[] an OLEOBJECT. The NOT NULL defaults let
                ' later INSERTs name only a few columns and still succeed.
                Select Case colonna.DataType.ToString
                    Case "System.String"
                        SQL = "ALTER TABLE " & NomeTabella & " ADD [" & colonna.ColumnName & "] MEMO NOT NULL DEFAULT ''"
                    Case "System.Double"
                        SQL = "ALTER TABLE " & NomeTabella & " ADD [" & colonna.ColumnName & "] DOUBLE NOT NULL DEFAULT 0"
                    Case "System.Single"
                        SQL = "ALTER TABLE " & NomeTabella & " ADD [" & colonna.ColumnName & "] DOUBLE NOT NULL DEFAULT 0"
                    Case "System.Int32"
                        SQL = "ALTER TABLE " & NomeTabella & " ADD [" & colonna.ColumnName & "] INTEGER NOT NULL DEFAULT 0"
                    Case "System.Boolean"
                        SQL = "ALTER TABLE " & NomeTabella & " ADD [" & colonna.ColumnName & "] INTEGER NOT NULL DEFAULT 0"
                    Case "System.DateTime"
                        SQL = "ALTER TABLE " & NomeTabella & " ADD [" & colonna.ColumnName & "] DATETIME"
                    Case "System.Byte[]"
                        SQL = "ALTER TABLE " & NomeTabella & " ADD [" & colonna.ColumnName & "] OLEOBJECT"
                    Case Else
                        ' Any other .NET type stops the build with a message box. The caller then
                        ' sees False, while errore holds whatever the last EseguiSQL left in it.
                        MMain.NT.CBOX("Tipo campo " & colonna.DataType.ToString & " non riconosciuto! (CreaTabellaStampa)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                        Return False
                End Select
                If SQL <> "" Then
                    If Not EseguiSQL(SQL, errore) Then Return False
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E157"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Prints a record that is open in a form, taking values from the Dettaglio fields and grids
    ''' rather than from the database. It rebuilds the print tables and writes the main row, images,
    ''' grid tables, splitter tables and extraction totals. It then copies the template's automatic
    ''' SQL sources and hands over to GeneraStampa or GeneraEtichetta. Returns the filled
    ''' TextControl, or Nothing with errore set; rows already written stay behind after a failure.
    ''' </summary>
    Public Function Stampa(Sistema As CSistema, GGUIDStampa As String, Dettaglio As IDettaglio, ByRef ParametriStampa As Dictionary(Of String, Object), TestStampa As Boolean, ByRef errore As CPocketSell.CErrore, Optional NumeriPagina As Boolean = True) As TextControl
        SistemaLocale = Sistema
        ' The result is the shared TFinale control, cleared here and replaced by whatever the
        ' generator returns.
        Dim TestoBase As TextControl = MMain.FM.TFinale
        TestoBase.ResetContents()
        errore.Reset()
        Try
            Dim TemplateStampa As Dictionary(Of String, Object)
            ' Currency cultures are loaded before generation because GiraCampi reads ElencoValute
            ' when it formats Valuta fields.
            CaricaValute(Sistema)
            ' Looks up the print definition by gguid among rows with eli = 0. Zero rows returns
            ' Nothing with only MessaggioErrore set, leaving CodiceErrore as reset.
            Dim dtStampa As DataTable = Sistema.Tabella("SELECT * FROM so_prints WHERE eli =0 and gguid='" & GGUIDStampa & "'")
            If dtStampa.Rows.Count = 0 Then
                errore.MessaggioErrore = "Impossibile trovare la stampa richiesta!"
                Return Nothing
            End If
            ' The "printwindows" column holds the whole template as JSON. Later steps read keys
            ' such as "stringhesql", "titolo", "blocchi", the page sizes and "larghezzapaginae".
            TemplateStampa = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(dtStampa.Rows(0).Item("printwindows"))
            ' Elaborate lists the lowercase names of print tables created in this run, so each is
            ' rebuilt once. TabelleScritte lists tables already filled, so two grids or splitters
            ' that point at one table do not write it twice.
            Dim Elaborate As New List(Of String)
            Dim TabelleScritte As New List(Of String)

            If Not CreaTabellaStampa(Sistema, Dettaglio.NomeTabella, errore) Then Return Nothing
            Elaborate.Add(LCase(Dettaglio.NomeTabella))
            'Creo le tabelle aggiuntive dei muldatos
            Dim ElencoNomiTabelle As New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
            ' Each grid's editor is closed and posted first, so a cell still being edited reaches
            ' TabellaDati before that table gets its print copy.
            For Each NomeTabella In ElencoNomiTabelle
                'Prima di salvare la tabella chiudo l'editor
                Dettaglio.TabelleAggiuntive(NomeTabella).VistaGriglia.CloseEditor()
                Dettaglio.TabelleAggiuntive(NomeTabella).VistaGriglia.PostEditor()
                If Not Elaborate.Contains(Dettaglio.TabelleAggiuntive(NomeTabella).NomeTabella) Then
                    If Not CreaTabellaStampa(Sistema, Dettaglio.TabelleAggiuntive(NomeTabella).NomeTabella, errore) Then Return Nothing
                    Elaborate.Add(LCase(Dettaglio.TabelleAggiuntive(NomeTabella).NomeTabella))
                End If
            Next
            'Tabelle di estrazione
            If Dettaglio.TabellaDB.Parametri.ContainsKey("extractions") Then
                ' Each extraction target, named by the entry's "TO", gets its own print table so
                ' the totals computed later have somewhere to go.
                For Each oExtraction As Newtonsoft.Json.Linq.JObject In Dettaglio.TabellaDB.Parametri("extractions")
                    If Not Elaborate.Contains(oExtraction.Item("TO").ToString) Then
                        If Not CreaTabellaStampa(Sistema, oExtraction.Item("TO").ToString, errore) Then Return Nothing
                        Elaborate.Add(LCase(oExtraction.Item("TO").ToString))
                    End If
                Next
            End If
            'Tabelle di suddivisione
            Dim oSplit As Newtonsoft.Json.Linq.JObject
            ' Splitter targets are read from each SPLIT entry's "DAT" object, under key "TAA".
            If Dettaglio.TabellaDB.Parametri.ContainsKey("SPLIT") Then
                For Each oExtraction As Newtonsoft.Json.Linq.JObject In Dettaglio.TabellaDB.Parametri("SPLIT")
                    oSplit = oExtraction("DAT")
                    If Not Elaborate.Contains(oSplit.Item("TAA").ToString) Then
                        If Not CreaTabellaStampa(Sistema, oSplit.Item("TAA").ToString, errore) Then Return Nothing
                        Elaborate.Add(LCase(oSplit.Item("TAA").ToString))
                    End If
                Next
            End If
            Dim ccc As String = ""
            Dim NuovoGuid As Guid
            ' ccc is the key of the printed row: a new Guid when the record has no gguid yet,
            ' otherwise the record's own gguid. Every child row written later uses ccc as gguidp,
            ' which is how the print SQL joins them.
            If Dettaglio.ElencoCampi("gguid").ValoreCampo = "" Then
                NuovoGuid = Guid.NewGuid
                ccc = NuovoGuid.ToString
            Else
                ccc = Dettaglio.ElencoCampi("gguid").ValoreCampo
            End If
            ' Only key and audit columns are inserted here. The NOT NULL defaults from
            ' CreaTabellaStampa cover every other column until the UPDATEs below fill them.
            If Not EseguiSQL("INSERT INTO " & Dettaglio.NomeTabella & "(gguid,utc,tidc,tid) VALUES ('" & ccc & "','" & MMain.NT.CONVAP(Sistema.NomeUtente) & "'," & MMain.NT.NTID & "," & MMain.NT.NTID & ")", errore) Then Return Nothing
            Dim SQL As String = "UPDATE " & Dettaglio.NomeTabella & " SET "
            Dim CampoDaSalvare As Boolean = False
            Dim Eseguicomando As Boolean = False
            'Tabella principale
            Dim ElencoCodiciCampi As New List(Of String)(Dettaglio.ElencoCampi.Keys)
            Dim nci As Integer = 0
            For Each tempChiaveCampo As String In ElencoCodiciCampi
                Dim campo As CDati.CCampoControllo = Dettaglio.ElencoCampi(tempChiaveCampo)
                'Skip di alcuni campi
                CampoDaSalvare = True
                If campo.NomeCampo = "gguid" Then CampoDaSalvare = False
                If campo.NomeCampo = "exp" Then CampoDaSalvare = False
                If campo.TipoCampo = CDati.TipoCampo.Separatore Then CampoDaSalvare = False
                If campo.TipoCampo = CDati.TipoCampo.Pulsante Then CampoDaSalvare = False
                If campo.TipoCampo = CDati.TipoCampo.File Then CampoDaSalvare = False

                If CampoDaSalvare Then
                    nci += 1

                    ' Dates are written as 'yyyy-MM-dd HH:mm:ss', or as NULL when the value is
                    ' Nothing or DBNull, since the DATETIME column is the only nullable one.
                    If campo.TipoCampo = CDati.TipoCampo.Data Then
                        Dim VCampo As String = ""
                        If IsNothing(campo.ValoreCampo) Then
                            VCampo = "NULL"
                        Else
                            If IsDBNull(campo.ValoreCampo) Then
                                VCampo = "NULL"
                            Else
                                VCampo = "'" & Format(CDate(campo.ValoreCampo), "yyyy-MM-dd HH:mm:ss") & "'"
                            End If
                        End If
                        SQL &= "[" & campo.NomeCampo & "]=" & VCampo & ","
                        Eseguicomando = True
                    ElseIf campo.TipoCampo = CDati.TipoCampo.Immagine Or campo.TipoCampo = CDati.TipoCampo.Firma Then
                        ' Image and signature fields keep their stored text, the JSON that names
                        ' the file, in their own column; the picture bytes go into the thumb_
                        ' column in the next loop.
                        SQL &= "[" & campo.NomeCampo & "]='" & MMain.NT.CONVAP(campo.ValoreCampo) & "',"
                        Eseguicomando = True
                    Else
                        SQL &= "[" & campo.NomeCampo & "]=" & MMain.DB.PreparaCampoXSQL(campo.TipoCampo, MMain.NT.Sistema.TipoDB, campo.ValoreCampo) & ","
                        Eseguicomando = True
                    End If
                End If
                ' Large forms are split into several UPDATEs. nci counts the fields in the pending
                ' statement and is checked after each field, so a statement is sent once it holds
                ' 51. With 120 savable fields that gives UPDATEs of 51, 51 and a final 18. Mid
                ' drops the trailing comma before the WHERE.
                If nci > 50 And Eseguicomando Then
                    SQL = Mid(SQL, 1, Len(SQL) - 1) & " WHERE gguid='" & ccc & "'"
                    If Not EseguiSQL(SQL, errore) Then Return Nothing
                    nci = 0
                    Eseguicomando = False
                    SQL = "UPDATE " & Dettaglio.NomeTabella & " SET "
                End If
            Next
            ' Sends the last partial batch. When the last batch was already sent inside the loop,
            ' Eseguicomando is False and nothing more runs.
            If Eseguicomando Then
                SQL = Mid(SQL, 1, Len(SQL) - 1) & " WHERE gguid='" & ccc & "'"
                If Not EseguiSQL(SQL, errore) Then Return Nothing
            End If
            'Salvataggio immagini
            For Each tempChiaveCampo As String In ElencoCodiciCampi
                ' For each image or signature field whose stored JSON is non-empty, the bytes are
                ' fetched by its "gguidfile" through RecuperaFile. They are written with a
                ' parameter into thumb_<field> of the printed row, so that column must exist in
                ' the source table's schema.
                If Dettaglio.ElencoCampi(tempChiaveCampo).TipoCampo = CDati.TipoCampo.Immagine Or Dettaglio.ElencoCampi(tempChiaveCampo).TipoCampo = CDati.TipoCampo.Firma Then
                    Dim CampoImmagine As String = Dettaglio.ElencoCampi(tempChiaveCampo).ValoreCampo
                    If CampoImmagine <> "" Then
                        Dim ImpostazioniImmagine As Dictionary(Of String, Object)
                        ImpostazioniImmagine = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CampoImmagine)
                        If Not IsNothing(ImpostazioniImmagine) Then
                            Dim gguidIMG As String = ImpostazioniImmagine("gguidfile").ToString
                            Dim imgT As Byte() = MMain.DB.RecuperaFile(Sistema, Dettaglio.NomeTabella, gguidIMG)
                            If Not IsNothing(imgT) Then
                                Dim sqlImmagine As String = "UPDATE " & Dettaglio.NomeTabella & " SET thumb_" & Dettaglio.ElencoCampi(tempChiaveCampo).NomeCampo & "=@immagine WHERE GGUID='" & ccc & "'"
                                Dim cmdImmagine As New OleDbCommand(sqlImmagine, MMain.NT.CNPRINTER)
                                Dim prmImmagine As New OleDbParameter("@immagine", SqlDbType.Image)
                                prmImmagine.Value = imgT
                                cmdImmagine.Parameters.Add(prmImmagine)
                                cmdImmagine.ExecuteNonQuery()
                            Else
                                ' With no stored file, the picture shown in the CImmagine or
                                ' CFirma control is used instead. It is copied to a new Bitmap and
                                ' saved in the format TipoImmagine returns. A control of another
                                ' type, or one with no image, leaves the thumb_ column empty.
                                If Not IsNothing(Dettaglio.ElencoCampi(tempChiaveCampo).Controllo) Then
                                    Dim Immagine As Drawing.Image = Nothing
                                    If TypeOf Dettaglio.ElencoCampi(tempChiaveCampo).Controllo Is CImmagine Then
                                        Immagine = CType(Dettaglio.ElencoCampi(tempChiaveCampo).Controllo, CImmagine).TextEdit1.Image
                                    End If
                                    If TypeOf Dettaglio.ElencoCampi(tempChiaveCampo).Controllo Is CFirma Then
                                        Immagine = CType(Dettaglio.ElencoCampi(tempChiaveCampo).Controllo, CFirma).TextEdit1.Image
                                    End If
                                    If Not IsNothing(Immagine) Then
                                        Dim sqlImmagine As String = "UPDATE " & Dettaglio.NomeTabella & " SET thumb_" & Dettaglio.ElencoCampi(tempChiaveCampo).NomeCampo & "=@immagine WHERE GGUID='" & ccc & "'"
                                        Dim cmdImmagine As New OleDbCommand(sqlImmagine, MMain.NT.CNPRINTER)
                                        Dim mstream As New IO.MemoryStream
                                        Dim myImage As Drawing.Image = New Bitmap(Immagine)
                                        myImage.Save(mstream, MMain.NT.TipoImmagine(myImage))
                                        Dim imgT1 As Byte() = mstream.ToArray
                                        Dim prmImmagine As New OleDbParameter("@immagine", SqlDbType.Image)
                                        prmImmagine.Value = imgT1
                                        cmdImmagine.Parameters.Add(prmImmagine)
                                        cmdImmagine.ExecuteNonQuery()
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Next

            'Tabelle aggiuntive di muldatos
            For Each NomeTabella In ElencoNomiTabelle
                ' Grid tables are written only when their print table was created in this run and
                ' has not been written yet. SalvaTabellaAggiuntiva gives every row gguidp = ccc
                ' and tap = the main table name.
                If Elaborate.Contains(Dettaglio.TabelleAggiuntive(NomeTabella).NomeTabella) And Not TabelleScritte.Contains(Dettaglio.TabelleAggiuntive(NomeTabella).NomeTabella) Then
                    If Not SalvaTabellaAggiuntiva(Sistema, Dettaglio.TabelleAggiuntive(NomeTabella).TabellaDati, Dettaglio.TabelleAggiuntive(NomeTabella).NomeTabella, ccc, Dettaglio.NomeTabella, errore) Then Return Nothing
                    TabelleScritte.Add(Dettaglio.TabelleAggiuntive(NomeTabella).NomeTabella)
                End If
            Next
            'Ripartitori
            For Each ripartitore As CLRipartitore In Dettaglio.Ripartitori
                ' A splitter's table is written only when its name is already in Elaborate, which
                ' happens only when that table was also created above as a grid, extraction or
                ' split target.
                If Elaborate.Contains(ripartitore.CTabella1.NomeTabella) And Not TabelleScritte.Contains(ripartitore.CTabella1.NomeTabella) Then
                    If Not SalvaTabellaAggiuntiva(Sistema, ripartitore.CTabella1.TabellaDati, ripartitore.CTabella1.NomeTabella, ccc, Dettaglio.NomeTabella, errore) Then Return Nothing
                    TabelleScritte.Add(ripartitore.CTabella1.NomeTabella)
                End If
            Next
            ' Extraction totals: for each entry whose "TO" exists in Sistema.ListaTabelle, rows of
            ' the grid named by "FROM" are grouped by the "GRUP" fields. Their "SUM" fields are
            ' added up and written to the "TO" print table. IndiceRiga is declared outside the
            ' loop, so ind keeps counting from one entry to the next.
            If Dettaglio.TabellaDB.Parametri.ContainsKey("extractions") Then
                Dim IndiceRiga As Integer = 0
                For Each oExtraction As Newtonsoft.Json.Linq.JObject In Dettaglio.TabellaDB.Parametri("extractions")
                    If Sistema.ListaTabelle.Contains(oExtraction.Item("TO").ToString) Then
                        ' With "R" = 1, the target rows of this record are deleted first and every
                        ' total becomes a new row. Otherwise totals are merged into matching rows
                        ' already present.
                        If CInt(oExtraction.Item("R")) = 1 Then
                            If Not EseguiSQL("DELETE FROM " & oExtraction.Item("TO").ToString & " WHERE gguidp='" & Dettaglio.ElencoCampi("gguid").ValoreCampo & "'", errore) Then Return Nothing
                        End If

                        Dim _GruppiDDT As New List(Of Object())
                        Dim _SommeDDT As New List(Of Object())
                        Dim _DaCreare As New List(Of Object())
                        ' Each "ABBI" entry maps a source column "FROM" to a target column "TO".
                        ' _SommeDDT keeps {source, target, source}, where index 2 names the column
                        ' summed in DTT. _GruppiDDT keeps {source, target}, and _DaCreare lists
                        ' every mapped pair in the order used by the INSERT.
                        For Each jcampo As Newtonsoft.Json.Linq.JObject In oExtraction.Item("ABBI")
                            Dim nc1 As String = MMain.NT.NPAR(jcampo.Item("FROM").ToString)
                            Dim nc2 As String = MMain.NT.NPAR(jcampo.Item("TO").ToString)
                            If jcampo.Item("f").ToString = "SUM" Then
                                _SommeDDT.Add(New Object() {nc1, nc2, nc1})
                                _DaCreare.Add(New Object() {nc1, nc2})
                            End If
                            If jcampo.Item("f").ToString = "GRUP" Then
                                _GruppiDDT.Add(New Object() {nc1, nc2})
                                _DaCreare.Add(New Object() {nc1, nc2})
                            End If
                        Next
                        ' Selecting with gguid='' returns the source table's columns; clearing
                        ' Rows then leaves an empty table with that schema to hold one row per
                        ' group.
                        Dim DTT As DataTable = Sistema.Tabella("SELECT * FROM " & oExtraction.Item("FROM").ToString & " WHERE gguid=''")
                        DTT.Rows.Clear()
                        Try
                            ' Only rows of a grid whose key equals the lowercase "FROM" are
                            ' aggregated, and deleted rows are skipped.
                            If Dettaglio.TabelleAggiuntive.ContainsKey(LCase(oExtraction.Item("FROM").ToString)) Then
                                For Each rDDT As DataRow In Dettaglio.TabelleAggiuntive(LCase(oExtraction.Item("FROM").ToString)).TabellaDati.Rows
                                    If rDDT.RowState = DataRowState.Deleted Then Continue For
                                    Dim rgIVA As DataRow = Nothing
                                    Dim Condizione As String = ""
                                    ' The group key is a DataTable.Select filter such as A='x' AND
                                    ' B='y'; removing the last four characters drops the trailing
                                    ' "AND ". With no "GRUP" fields the filter stays empty and no
                                    ' row is aggregated, so DTT stays empty and nothing is
                                    ' inserted for that entry.
                                    For Each ccp As Object() In _GruppiDDT
                                        Condizione &= ccp(0) & "='" & MMain.NT.CONVAP(rDDT.Item(ccp(0))) & "' AND "
                                    Next
                                    If Condizione <> "" Then
                                        Condizione = Mid(Condizione, 1, Len(Condizione) - 4)
                                        Dim ccrg As DataRow() = DTT.Select(Condizione)
                                        ' Example with GRUP A and SUM B: source rows (x,100),
                                        ' (x,50) and (y,30) give two DTT rows, (x,150) and (y,30).
                                        ' A new group row starts from the table defaults, with a
                                        ' new gguid, the group values and zero sums.
                                        If ccrg.Count > 0 Then
                                            rgIVA = ccrg(0)
                                        Else
                                            rgIVA = DTT.NewRow
                                            MMain.DB.RigaConValoriDefault(DTT.TableName, rgIVA, Sistema, errore)
                                            rgIVA.Item("gguid") = Guid.NewGuid.ToString
                                            For Each ccp As Object() In _GruppiDDT
                                                rgIVA.Item(ccp(0)) = rDDT.Item(ccp(0))
                                            Next
                                            For Each ccp As Object() In _SommeDDT
                                                rgIVA.Item(ccp(2)) = 0
                                            Next
                                            DTT.Rows.Add(rgIVA)
                                        End If
                                        If Not IsNothing(rgIVA) Then
                                            For Each ccp As Object() In _SommeDDT
                                                rgIVA.Item(ccp(2)) += rDDT.Item(ccp(2))
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception

                        End Try
                        ' The Catch above ignores errors while aggregating, so DTT keeps the
                        ' groups built before the error and those are still written.
                        Dim TabellaEsistente As Boolean = False
                        If Not IsNothing(DTT) Then
                            For Each rDTT As DataRow In DTT.Rows
                                If rDTT.RowState = DataRowState.Deleted Then Continue For
                                ' ind counts every written total across all entries: two entries
                                ' with three and two groups produce ind 1 to 5.
                                IndiceRiga += 1
                                TabellaEsistente = False
                                If CInt(oExtraction.Item("R")) = 1 Then
                                    TabellaEsistente = True
                                Else
                                    ' Without "R" = 1, a target row is looked up on CNPRINTER by
                                    ' the group values and gguidp. If none exists a new row is
                                    ' inserted; otherwise each "SUM" target column is increased by
                                    ' this group's total. TabellaStampa returns an empty table on
                                    ' error, which also leads to an insert.
                                    If _GruppiDDT.Count > 0 Then
                                        'Controllo esistenza riga iva 
                                        Dim SQLRIGA As String = "SELECT * FROM " & oExtraction.Item("TO").ToString & " WHERE "
                                        For Each ccp As Object() In _GruppiDDT
                                            SQLRIGA &= ccp(1) & "=" & MMain.DB.PreparaCampoXSQL(rDTT.Table.Columns(ccp(0)), rDTT.Item(ccp(0))) & " AND "
                                        Next
                                        Dim dtrigarigaV As DataTable = TabellaStampa(Mid(SQLRIGA, 1, Len(SQLRIGA) - 4) & " AND gguidp='" & Dettaglio.ElencoCampi("gguid").ValoreCampo & "'")
                                        If dtrigarigaV.Rows.Count = 0 Then
                                            'Creo il record
                                            TabellaEsistente = True
                                        Else
                                            For Each rgIvaT As DataRow In dtrigarigaV.Rows
                                                SQLRIGA = "UPDATE " & oExtraction.Item("TO").ToString & " SET "
                                                For Each ccp As Object() In _SommeDDT
                                                    SQLRIGA &= "[" & ccp(1) & "]=[" & ccp(1) & "] + " & MMain.DB.PreparaCampoXSQL(rDTT.Table.Columns(ccp(0)), rDTT.Item(ccp(0))) & ","
                                                Next
                                                ' Each matching row is updated by its own gguid.
                                                If Not EseguiSQL(Mid(SQLRIGA, 1, Len(SQLRIGA) - 1) & " WHERE gguid='" & rgIvaT.Item("gguid") & "'", errore) Then Return Nothing
                                            Next
                                        End If
                                    Else
                                        TabellaEsistente = True
                                    End If
                                End If
                                ' The INSERT names the fixed audit columns, then the mapped "TO"
                                ' columns in _DaCreare order, and VALUES follows the same order.
                                ' eli and arc are copied from the record, gguidp is the record's
                                ' gguid and tap the main table name.
                                If TabellaEsistente Then
                                    'elabora inserimento
                                    SQL = "INSERT INTO " & oExtraction.Item("TO").ToString & "("
                                    SQL &= "gguid,"
                                    SQL &= "tid,"
                                    SQL &= "eli,"
                                    SQL &= "arc,"
                                    SQL &= "ut,"
                                    SQL &= "uta,"
                                    SQL &= "exp,"
                                    SQL &= "gguidp,"
                                    SQL &= "ind,"
                                    SQL &= "utc,"
                                    SQL &= "tidc,"
                                    SQL &= "tap,"
                                    SQL &= "dsp,"
                                    SQL &= "dsc,"
                                    SQL &= "dsq1,"
                                    SQL &= "dsq2,"
                                    For Each ccp As Object() In _DaCreare
                                        SQL &= "[" & ccp(1) & "],"
                                    Next
                                    SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"
                                    SQL &= " VALUES('" & Guid.NewGuid.ToString & "',"
                                    SQL &= MMain.NT.NTID & ","
                                    SQL &= Dettaglio.ElencoCampi("eli").ValoreCampo & ","
                                    SQL &= Dettaglio.ElencoCampi("arc").ValoreCampo & ","
                                    SQL &= "'" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                    SQL &= "'" & Sistema.IDUtente & "',"
                                    SQL &= "'',"
                                    SQL &= "'" & Dettaglio.ElencoCampi("gguid").ValoreCampo & "',"
                                    SQL &= IndiceRiga.ToString & ","
                                    SQL &= "'" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                    SQL &= MMain.NT.NTID & ","
                                    SQL &= "'" & Dettaglio.NomeTabella & "',"
                                    SQL &= "'',"
                                    SQL &= "'',"
                                    SQL &= "0,"
                                    SQL &= "0,"
                                    For Each ccp As Object() In _DaCreare
                                        SQL &= MMain.DB.PreparaCampoXSQL(rDTT.Table.Columns(ccp(0)), rDTT.Item(ccp(0))) & ","
                                    Next
                                    SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"
                                    If Not EseguiSQL(SQL, errore) Then Return Nothing
                                End If
                            Next

                        End If
                        DTT.Dispose()
                        DTT = Nothing
                    End If
                Next
            End If
            'INIZIO LA SCRITTURA NELLE TABELLE DELLE STRINGHESQL NELLE TABELLE DI DESTINAZIONE
            For Each oStringhesql As Newtonsoft.Json.Linq.JObject In TemplateStampa("stringhesql")
                ' Template sources with "copy" = 1 whose table has no print copy yet are run on
                ' Sistema and saved into a new print table with gguidp = ccc, so the generator can
                ' read them from CNPRINTER. Tables already in Elaborate are skipped because their
                ' data came from the form.
                If Not Elaborate.Contains(LCase(oStringhesql.Item("tablename").ToString)) Then
                    'Se la copia è automatica crea e riempi la tabella di stampa
                    If oStringhesql.Item("copy").ToObject(Of Integer) = 1 Then
                        If Not CreaTabellaStampa(Sistema, oStringhesql.Item("tablename").ToString, errore) Then Return Nothing
                        Dim StringaSQL As String = oStringhesql.Item("stringasql").ToString
                        ' Every placeholder found by EstraiListaCondizioni is replaced with the
                        ' value of the Dettaglio field that NPAR maps it to, with single quotes
                        ' doubled.
                        Dim ListaCondizioni As List(Of String) = MMain.NT.EstraiListaCondizioni(StringaSQL)
                        'Elaboro la condizione per sostituire il gguidp
                        'Modifica del 2016 10 07
                        For Each Condizione As String In ListaCondizioni
                            StringaSQL = Replace(StringaSQL, Condizione, Replace(Dettaglio.ElencoCampi(MMain.NT.NPAR(Condizione)).ValoreCampo, "'", "''", 1, -1, CompareMethod.Binary), 1, -1, CompareMethod.Binary)
                        Next
                        Dim dtTemp As DataTable = Sistema.Tabella(StringaSQL)
                        If Not SalvaTabellaAggiuntiva(Sistema, dtTemp, oStringhesql.Item("tablename").ToString, ccc, Dettaglio.NomeTabella, errore) Then Return Nothing
                    End If
                End If
            Next
            'FINE SCRITTURA TABELLE STRINGHESQL NELLLE TABELLE DI DESTINAZIONE
            If Not TemplateStampa.ContainsKey("larghezzapaginae") Then
                ' A template with "larghezzapaginae" is a label sheet; any other is a banded
                ' report. NumeriPagina reaches only GeneraStampa, since GeneraEtichetta does not
                ' take it.
                TestoBase = GeneraStampa(Sistema, TemplateStampa, Dettaglio.NomeTabella, ccc, ParametriStampa, TestStampa, errore, NumeriPagina)
            Else
                TestoBase = GeneraEtichetta(Sistema, TemplateStampa, Dettaglio.NomeTabella, ccc, ParametriStampa, TestStampa, errore)
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E158"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
        Return TestoBase
    End Function

    ''' <summary>
    ''' Runs a query on CNPRINTER and returns the rows, with key information loaded through
    ''' AddWithKey. On failure it shows the message with VisualizzaErrore and returns the empty
    ''' table, so callers see zero rows rather than an exception.
    ''' </summary>
    Public Function TabellaStampa(StringaSQL As String) As DataTable
        Dim Tabella As New DataTable

        Try
            Dim Comando As New OleDbCommand
            Comando = New OleDbCommand(StringaSQL, MMain.NT.CNPRINTER)
            Comando.CommandType = CommandType.Text
            Dim MyAdapter As New OleDbDataAdapter(Comando)
            MyAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            MyAdapter.Fill(Tabella)
        Catch ex As Exception
            MMain.FM.VisualizzaErrore(ex.Message)
        End Try
        Return Tabella
    End Function


    ''' <summary>
    ''' Lays out one label per row of the first template source as TextFrames on TFinale. It
    ''' prepares StringheSQL as GeneraStampa does and computes how many labels fit across and down
    ''' the page. For each row it fills the template body "corpo" with GiraCampi inside
    ''' TInizioReport, then copies it into the frame. Returns TFinale, or Nothing with errore set
    ''' (E159A on an exception).
    ''' </summary>
    Public Function GeneraEtichetta(Sistema As CSistema, Template As Dictionary(Of String, Object), NomeTabella As String, GGUIDRiferimento As String, ByRef ParametriStampa As Dictionary(Of String, Object), TestStampa As Boolean, ByRef errore As CPocketSell.CErrore) As TextControl
        MMain.FM.Cursor = Cursors.WaitCursor
        Dim TestoBase As TextControl = MMain.FM.TFinale
        TestoBase.ResetContents()
        ParametriStampa.Clear()
        NumeroPagine = 1
        errore.Reset()
        Dim oStringhesql As Newtonsoft.Json.Linq.JObject
        Try
            Dim TabellaBase As String = ""
            StringheSQL.Clear()
            TabelleStringheSQL.Clear()
            ' Each source is added to StringheSQL and TabelleStringheSQL by "id", so a duplicate
            ' id throws and ends the run with E159A.
            For Each oStringhesql In Template("stringhesql")
                TabelleStringheSQL.Add(oStringhesql.Item("id").ToString, MMain.DB.CreaCTabellaDB(Sistema, oStringhesql.Item("tablename").ToString))
                ' The whole SQL text is lowercased first, so Binary Replace finds the placeholders
                ' whatever their case in the template; literals in the statement are lowercased
                ' too.
                Dim StringaSQL As String = LCase(oStringhesql.Item("stringasql").ToString)
                ' The reference gguid replaces "[gguid]", "[gguidp]" and "{gguidp}" before the
                ' general placeholder pass; any other square-bracket placeholder left after this
                ' is rejected.
                StringaSQL = Replace(StringaSQL, "[gguid]", GGUIDRiferimento, 1, -1, CompareMethod.Binary)
                StringaSQL = Replace(StringaSQL, "[gguidp]", GGUIDRiferimento, 1, -1, CompareMethod.Binary)
                StringaSQL = Replace(StringaSQL, "{gguidp}", GGUIDRiferimento, 1, -1, CompareMethod.Binary)
                Dim ListaCondizioni As List(Of String) = MMain.NT.EstraiListaCondizioni(StringaSQL)
                Dim CampoEstratto As String = ""
                Dim TipoEstrazione As String = ""
                ' Placeholders are told apart by their first character: "$" names a constant or
                ' parameter, "{" a column of the base source's first row, and "[" is an error. For
                ' "{name}", CampoEstratto is "name": Mid starts at the second character and drops
                ' the closing brace.
                For Each Condizione As String In ListaCondizioni
                    TipoEstrazione = Mid(Condizione, 1, 1)
                    If TipoEstrazione = "$" Then
                        CampoEstratto = Mid(Condizione, 2, Len(Condizione) - 1)
                    Else
                        CampoEstratto = Mid(Condizione, 2, Len(Condizione) - 2)
                    End If
                    If TipoEstrazione = "[" Then
                        errore.MessaggioErrore = MMain.NT.TR("")
                        Return Nothing
                    End If
                    If TipoEstrazione = "{" Then
                        ' A "{...}" placeholder needs a base source already loaded with rows. The
                        ' first entry becomes the base source, so only later entries can use one,
                        ' and an empty base source stops the print.
                        If TabellaBase <> "" And StringheSQL(TabellaBase).Rows.Count > 0 Then
                            StringaSQL = Replace(StringaSQL, Condizione, Replace(MMain.DB.ConvertiValoreRigaInStringa(Sistema, StringheSQL(TabellaBase).Columns.Item(CampoEstratto), StringheSQL(TabellaBase).Rows(0).Item(CampoEstratto), True), "'", "''", 1, -1, CompareMethod.Binary), 1, -1, CompareMethod.Binary)
                        Else
                            errore.MessaggioErrore = MMain.NT.TR("")
                            Return Nothing
                        End If

                    End If
                    If TipoEstrazione = "$" Then
                        ' A "$" placeholder is looked up whole in Costanti first; when it is not
                        ' there, CPARAMETRO supplies the value.
                        If MMain.DB.Costanti.ContainsKey(Condizione) Then
                            StringaSQL = Replace(StringaSQL, Condizione, MMain.DB.Costanti(Condizione), 1, -1, CompareMethod.Binary)
                        Else
                            StringaSQL = Replace(StringaSQL, Condizione, MMain.NT.CPARAMETRO(Condizione), 1, -1, CompareMethod.Binary)
                        End If
                    End If
                Next
                ' After substitution the statement may contain no "[", "]", "{", "}" or "$". A
                ' template therefore cannot use bracketed identifiers or those characters in
                ' literals; any left over returns Nothing.
                If InStr(StringaSQL, "[", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "]", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "{", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "}", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "$", CompareMethod.Binary) > 0 Then
                    errore.MessaggioErrore = MMain.NT.TR("")
                    MMain.FM.Cursor = Cursors.Default
                    Return Nothing
                End If
                'Adesso ho la stringha sql finalmente corretta!
                Dim TemporaneoC As New DataTable
                ' Sources with "copy" = 1 are read from the CNPRINTER print tables that Stampa
                ' filled; all others run directly through Sistema.Tabella.
                If oStringhesql.Item("copy").ToObject(Of Integer) = 1 Then
                    Dim Comando As New OleDbCommand
                    Comando = New OleDbCommand(StringaSQL, MMain.NT.CNPRINTER)
                    Comando.CommandType = CommandType.Text
                    Dim MyAdapter As New OleDbDataAdapter(Comando)
                    MyAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    MyAdapter.Fill(TemporaneoC)
                Else
                    TemporaneoC = Sistema.Tabella(StringaSQL)
                End If
                StringheSQL.Add(oStringhesql.Item("id").ToString, TemporaneoC)
                If TabellaBase = "" Then
                    TabellaBase = oStringhesql.Item("id").ToString
                End If
            Next
            'Elaboro gli elementi di base del template
            '-PAGINE D'INIZIO
            Dim Titolo As String
            ' Title placeholders are replaced with columns of the base source's first row. An
            ' empty base source throws here and ends the run with E159A.
            Titolo = Template("titolo").ToString
            Dim c As List(Of String) = MMain.NT.EstraiListaCondizioni(Titolo)
            For Each condizione As String In c
                Titolo = Replace(Titolo, condizione, StringheSQL(TabellaBase).Rows(0)(MMain.NT.NPAR(condizione)), 1, -1, CompareMethod.Binary)
            Next
            ' ParametriStampa is cleared at the start, so on return it holds only "TITOLO".
            ParametriStampa.Add("TITOLO", Titolo)
            AltezzaPagina = Template("altezzapagina")
            LarghezzaPagina = Template("larghezzapagina")
            MargineSuperiore = Template("marginesuperiore")
            MargineInferiore = Template("margineinferiore")
            MargineDestro = Template("marginedestro")
            MargineSinistro = Template("marginesinistro")
            InOrizzontale = Template("inorizzontale")
            ' Label size and inner margins come from the template keys ending in "e", in the same
            ' units as the page sizes before scaling.
            Dim AltezzaEtichette As Long = Template("altezzapaginae")
            Dim LarghezzaEtichette As Long = Template("larghezzapaginae")
            Dim MargineSuperioreEtichette As Long = Template("marginesuperioree")
            Dim MargineInferioreEtichette As Long = Template("margineinferioree")
            Dim MargineDestroEtichette As Long = Template("marginedestroe")
            Dim MargineSinistroEtichette As Long = Template("marginesinistroe")
            TestoBase.UseWaitCursor = False
            Dim Corpo As Byte() = System.Convert.FromBase64String(Template("corpo").ToString)
            ' Page size and margins are given to TestoBase in millimetres through PageUnit; in
            ' landscape the stored height and width are swapped.
            TestoBase.PageUnit = MeasuringUnit.Millimeter
            TestoBase.PageMargins.Top = MargineSuperiore
            TestoBase.PageMargins.Left = MargineSinistro
            TestoBase.PageMargins.Right = MargineDestro
            TestoBase.PageMargins.Bottom = MargineInferiore
            If Not InOrizzontale Then
                TestoBase.PageSize.Height = AltezzaPagina
                TestoBase.PageSize.Width = LarghezzaPagina
            Else
                TestoBase.PageSize.Height = LarghezzaPagina
                TestoBase.PageSize.Width = AltezzaPagina
            End If
            ' Labels per row: a 210 width with margins 10 and 10 gives an AreaUtile of 190. A 60
            ' label gives Int(190/60) = 3 columns, and the spare 10 is shared by 2 gaps of 5 each,
            ' scaled by 56.692913386 to 283.46. A label as wide as the area or wider gives 1
            ' column and no gap.
            Dim AreaUtile As Long = LarghezzaPagina - MargineSinistro - MargineDestro
            Dim H As Long = AltezzaPagina - MargineSuperiore - MargineInferiore
            Dim EtXPagina As Integer = 0
            Dim MargineX As Single = 0
            Dim EtYPagina As Integer = 0
            Dim MargineY As Single = 0
            If AreaUtile <= LarghezzaEtichette Then
                EtXPagina = 1
            Else
                EtXPagina = CInt(Int(AreaUtile / LarghezzaEtichette))
                If EtXPagina > 1 Then
                    MargineX = (CDbl((AreaUtile - LarghezzaEtichette * EtXPagina) / (EtXPagina - 1))) * 56.692913386
                End If
            End If
            ' Rows per page work the same way: H = 297 - 10 - 10 = 277, and a 35 label gives
            ' Int(277/35) = 7 rows. The gap between rows is (277 - 245) / 6 ≈ 5.33, scaled to
            ' about 302.36.
            If H <= AltezzaEtichette Then
                EtYPagina = 1
            Else
                EtYPagina = CInt(Int(H / AltezzaEtichette))
                If EtYPagina > 1 Then
                    MargineY = (CDbl((H - AltezzaEtichette * EtYPagina) / (EtYPagina - 1))) * 56.692913386
                End If
            End If
            ' From here on, label width and height are in the scaled units used for TextFrame
            ' sizes and positions: a 60 width becomes CLng(3401.57) = 3402.
            LarghezzaEtichette = CLng(LarghezzaEtichette * 56.692913386)
            AltezzaEtichette = CLng(AltezzaEtichette * 56.692913386)
            Dim XAttuale As Single = 0
            Dim YAttuale As Single = 0
            Dim NumeroRecordStampati As Integer = 0
            'Solo la prima tabella di stampa nelle stringhe sql genera etichette!
            Dim ElencoChiaviStringheSQL As New List(Of String)(StringheSQL.Keys)
            ' Only the first source in StringheSQL produces labels. The other sources remain
            ' available to fields that name them with a fixed row.
            Dim TabellaConIDSuCuiNavigare As String = ElencoChiaviStringheSQL(0)
            Dim Continuo As Boolean = True
            If StringheSQL(TabellaConIDSuCuiNavigare).Rows.Count > 0 Then
                ' Each pass of the While fills one page with up to EtYPagina rows of EtXPagina
                ' labels. NumeroRecordStampati indexes the data row across pages and ends both
                ' loops once it passes the last row.
                While Continuo
                    Continuo = False
                    'Estrazione informazioni tabella Stampa
                    For NumeroRecordStampatini As Integer = 1 To EtYPagina
                        If NumeroRecordStampati > StringheSQL(TabellaConIDSuCuiNavigare).Rows.Count - 1 Then Exit For
                        XAttuale = 0
                        For NumeroRecordStampatiniNeLaRiga As Integer = 1 To EtXPagina
                            Dim DatoLetto As DataRow = StringheSQL(TabellaConIDSuCuiNavigare).Rows(NumeroRecordStampati)
                            ' Each label is a TextFrame of the scaled size, placed at the current
                            ' X and Y above the text. Template("bordo") = 1 gives it a border of
                            ' width 1.
                            Dim TexBoxEtichetta As New TextFrame(New Size(LarghezzaEtichette, AltezzaEtichette))
                            If Template("bordo") = 1 Then
                                TexBoxEtichetta.BorderWidth = 1
                            Else
                                TexBoxEtichetta.BorderWidth = 0
                            End If
                            TestoBase.TextFrames.Add(TexBoxEtichetta, New Point(CInt(XAttuale), CInt(YAttuale)), -1, TextFrameInsertionMode.AboveTheText)
                            ' TInizioReport serves as a scratch control: the body is loaded,
                            ' filled for this row index, saved and loaded into the frame, so
                            ' anything it held before is lost.
                            MMain.FM.TInizioReport.Load(Corpo, BinaryStreamType.XMLFormat)
                            ' Fields with "IR" = -1 take their value from row NumeroRecordStampati
                            ' of their source; fields with a fixed "IR" show the same row on every
                            ' label.
                            GiraCampi(MMain.FM.TInizioReport, NumeroRecordStampati, errore, False)
                            Dim buffer As Byte() = New Byte(0) {}
                            MMain.FM.TInizioReport.Save(buffer, BinaryStreamType.XMLFormat)
                            TexBoxEtichetta.Selection.Load(buffer, BinaryStreamType.XMLFormat)
                            ' The label's inner margins come from the "e" margin keys, scaled by
                            ' the same factor as the label size.
                            TexBoxEtichetta.InternalMargins = New Integer() {CInt(MargineSuperioreEtichette * 56.692913386), CInt(MargineInferioreEtichette * 56.692913386), CInt(MargineDestroEtichette * 56.692913386), CInt(MargineSinistroEtichette * 56.692913386)}
                            ' X moves by one label plus the horizontal gap. After a row, X returns
                            ' to 0 and Y moves by one label height plus the vertical gap.
                            XAttuale = XAttuale + LarghezzaEtichette + MargineX
                            NumeroRecordStampati += 1
                            If NumeroRecordStampati > StringheSQL(TabellaConIDSuCuiNavigare).Rows.Count - 1 Then Exit For
                        Next
                        YAttuale = YAttuale + AltezzaEtichette + MargineY
                    Next
                    ' At the end of a page, Y drops the last gap and adds three times the top
                    ' margin, scaled: with MargineSuperiore 10 that is 30 × 56.692913386 ≈
                    ' 1700.79. Y is never reset to 0, so later frames are placed by this running
                    ' value.
                    YAttuale = YAttuale - MargineY + (MargineSuperiore * 3) * 56.692913386
                    If NumeroRecordStampati <= StringheSQL(TabellaConIDSuCuiNavigare).Rows.Count - 1 Then
                        Continuo = True
                        ' A form feed starts the next page only when unprinted rows remain, so the
                        ' last page is not followed by an empty one.
                        TestoBase.Selection.Text = vbFormFeed
                    End If
                End While
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E159A"
            errore.MessaggioErrore = ex.Message
            MMain.FM.Cursor = Cursors.Default
            Return Nothing
        End Try
        MMain.FM.Cursor = Cursors.Default
        Return TestoBase
    End Function


    ''' <summary>
    ''' Builds a banded report in TFinale. It loads the template's SQL sources into StringheSQL and
    ''' the five "blocchi" bodies into the band controls, then fills the fixed bands with the first
    ''' data row to learn their heights. It appends the report header and either pages the detail
    ''' rows with ElaboraDettagli or, in "mcontinuo" mode, writes them on one growing page with
    ''' ElaboraDettagliContinuo. A final pass turns date, time and page fields into text. Returns
    ''' TFinale, or Nothing with errore set.
    ''' </summary>
    Public Function GeneraStampa(Sistema As CSistema, Template As Dictionary(Of String, Object), NomeTabella As String, GGUIDRiferimento As String, ByRef ParametriStampa As Dictionary(Of String, Object), TestStampa As Boolean, ByRef errore As CPocketSell.CErrore, Optional NumeroPagina As Boolean = True) As TextControl
        MMain.FM.Cursor = Cursors.WaitCursor
        Dim TestoBase As TextControl = MMain.FM.TFinale
        TestoBase.ResetContents()
        ParametriStampa.Clear()
        ' Continuous mode comes from the optional "mcontinuo" key; it skips page breaks and blanks
        ' page number fields.
        Dim ModalitaContinua As Boolean = False
        If Template.ContainsKey("mcontinuo") Then
            ModalitaContinua = Template("mcontinuo")
        End If
        NumeroPagine = 1
        errore.Reset()
        Dim oStringhesql As Newtonsoft.Json.Linq.JObject
        Try
            ' The colours are instance fields overwritten only when their key is present, so a
            ' template lacking a key keeps the colour from an earlier run on this instance.
            If Template.ContainsKey("colors") Then ColoreS = MMain.NT.COLORE(Template("colors"))
            If Template.ContainsKey("color1") Then Colore1 = MMain.NT.COLORE(Template("color1"))
            If Template.ContainsKey("color2") Then Colore2 = MMain.NT.COLORE(Template("color2"))
            Dim TabellaBase As String = ""
            StringheSQL.Clear()
            TabelleStringheSQL.Clear()
            ' Sources are prepared as in GeneraEtichetta: lowercased, the reference gguid
            ' substituted, then "$" and "{...}" placeholders resolved in template order. A
            ' duplicate "id" throws on Add and ends the run with E159.
            For Each oStringhesql In Template("stringhesql")
                TabelleStringheSQL.Add(oStringhesql.Item("id").ToString, MMain.DB.CreaCTabellaDB(Sistema, oStringhesql.Item("tablename").ToString))
                Dim StringaSQL As String = LCase(oStringhesql.Item("stringasql").ToString)
                StringaSQL = Replace(StringaSQL, "[gguid]", GGUIDRiferimento, 1, -1, CompareMethod.Binary)
                StringaSQL = Replace(StringaSQL, "[gguidp]", GGUIDRiferimento, 1, -1, CompareMethod.Binary)
                StringaSQL = Replace(StringaSQL, "{gguidp}", GGUIDRiferimento, 1, -1, CompareMethod.Binary)
                Dim ListaCondizioni As List(Of String) = MMain.NT.EstraiListaCondizioni(StringaSQL)
                Dim CampoEstratto As String = ""
                Dim TipoEstrazione As String = ""
                For Each Condizione As String In ListaCondizioni
                    TipoEstrazione = Mid(Condizione, 1, 1)
                    If TipoEstrazione = "$" Then
                        CampoEstratto = Mid(Condizione, 2, Len(Condizione) - 1)
                    Else
                        CampoEstratto = Mid(Condizione, 2, Len(Condizione) - 2)
                    End If
                    If TipoEstrazione = "[" Then
                        errore.MessaggioErrore = MMain.NT.TR("")
                        Return Nothing
                    End If
                    If TipoEstrazione = "{" Then
                        If TabellaBase <> "" And StringheSQL(TabellaBase).Rows.Count > 0 Then
                            StringaSQL = Replace(StringaSQL, Condizione, Replace(MMain.DB.ConvertiValoreRigaInStringa(Sistema, StringheSQL(TabellaBase).Columns.Item(CampoEstratto), StringheSQL(TabellaBase).Rows(0).Item(CampoEstratto), True), "'", "''", 1, -1, CompareMethod.Binary), 1, -1, CompareMethod.Binary)
                        Else
                            errore.MessaggioErrore = MMain.NT.TR("")
                            Return Nothing
                        End If

                    End If
                    If TipoEstrazione = "$" Then
                        If MMain.DB.Costanti.ContainsKey(Condizione) Then
                            StringaSQL = Replace(StringaSQL, Condizione, MMain.DB.Costanti(Condizione), 1, -1, CompareMethod.Binary)
                        Else
                            StringaSQL = Replace(StringaSQL, Condizione, MMain.NT.CPARAMETRO(Condizione), 1, -1, CompareMethod.Binary)
                        End If
                    End If
                Next
                If InStr(StringaSQL, "[", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "]", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "{", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "}", CompareMethod.Binary) > 0 Or InStr(StringaSQL, "$", CompareMethod.Binary) > 0 Then
                    errore.MessaggioErrore = MMain.NT.TR("")
                    MMain.FM.Cursor = Cursors.Default
                    Return Nothing
                End If
                'Adesso ho la stringha sql finalmente corretta!
                Dim TemporaneoC As New DataTable
                If oStringhesql.Item("copy").ToObject(Of Integer) = 1 Then
                    Dim Comando As New OleDbCommand
                    Comando = New OleDbCommand(StringaSQL, MMain.NT.CNPRINTER)
                    Comando.CommandType = CommandType.Text
                    Dim MyAdapter As New OleDbDataAdapter(Comando)
                    MyAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    MyAdapter.Fill(TemporaneoC)
                Else
                    TemporaneoC = Sistema.Tabella(StringaSQL)
                End If
                StringheSQL.Add(oStringhesql.Item("id").ToString, TemporaneoC)
                If TabellaBase = "" Then
                    TabellaBase = oStringhesql.Item("id").ToString
                End If
            Next
            'Elaboro gli elementi di base del template
            '-PAGINE D'INIZIO
            Dim Titolo As String
            Titolo = Template("titolo").ToString
            Dim c As List(Of String) = MMain.NT.EstraiListaCondizioni(Titolo)
            For Each condizione As String In c
                Titolo = Replace(Titolo, condizione, StringheSQL(TabellaBase).Rows(0)(MMain.NT.NPAR(condizione)), 1, -1, CompareMethod.Binary)
            Next
            ParametriStampa.Add("TITOLO", Titolo)
            ' Fresh band objects are made each run. Each is bound to two form TextControls:
            ' TestoBase for the loaded template, and TestoElaborato for the filled copy that gets
            ' appended.
            BloccoInizioReport = New CBLoccoStampa
            BloccoInizioPagina = New CBLoccoStampa
            BloccoDettaglio = New CBLoccoStampa
            BloccoFinePagina = New CBLoccoStampa
            BloccoFineReport = New CBLoccoStampa

            MMain.FM.TInizioReport.UseWaitCursor = False
            MMain.FM.TInizioReportC.UseWaitCursor = False
            MMain.FM.TInizioPagina.UseWaitCursor = False
            MMain.FM.TInizioPaginaC.UseWaitCursor = False
            MMain.FM.TDettaglio.UseWaitCursor = False
            MMain.FM.TDettaglioC.UseWaitCursor = False
            MMain.FM.TFinePagina.UseWaitCursor = False
            MMain.FM.TFinePaginaC.UseWaitCursor = False
            MMain.FM.TFineReport.UseWaitCursor = False
            MMain.FM.TFineReportC.UseWaitCursor = False

            BloccoInizioReport.TestoBase = MMain.FM.TInizioReport
            BloccoInizioPagina.TestoBase = MMain.FM.TInizioPagina
            BloccoDettaglio.TestoBase = MMain.FM.TDettaglio
            BloccoFinePagina.TestoBase = MMain.FM.TFinePagina
            BloccoFineReport.TestoBase = MMain.FM.TFineReport
            BloccoInizioReport.TestoElaborato = MMain.FM.TInizioReportC
            BloccoInizioPagina.TestoElaborato = MMain.FM.TInizioPaginaC
            BloccoDettaglio.TestoElaborato = MMain.FM.TDettaglioC
            BloccoFinePagina.TestoElaborato = MMain.FM.TFinePaginaC
            BloccoFineReport.TestoElaborato = MMain.FM.TFineReportC

            Dim i As Integer = 0
            ' Bodies in "blocchi" are taken in order as report header, page header, detail, page
            ' footer and report footer, and entries after the fifth are ignored. A body whose Load
            ' throws shows the error without advancing i, so the next body is loaded into the same
            ' band.
            For Each oBlocco As Newtonsoft.Json.Linq.JObject In Template("blocchi")
                Dim Corpo As Byte() = System.Convert.FromBase64String(oBlocco("corpo").ToString)

                Try
                    Select Case i
                        Case 0
                            BloccoInizioReport.TestoBase.Load(Corpo, BinaryStreamType.XMLFormat)
                        Case 1
                            BloccoInizioPagina.TestoBase.Load(Corpo, BinaryStreamType.XMLFormat)
                        Case 2
                            BloccoDettaglio.TestoBase.Load(Corpo, BinaryStreamType.XMLFormat)
                        Case 3
                            BloccoFinePagina.TestoBase.Load(Corpo, BinaryStreamType.XMLFormat)
                        Case 4
                            BloccoFineReport.TestoBase.Load(Corpo, BinaryStreamType.XMLFormat)
                    End Select
                    i += 1
                Catch ex As Exception
                    MMain.FM.VisualizzaErrore(ex.Message)
                End Try
            Next

            ' The fixed bands are filled once, with the first data row, and their heights are
            ' measured; the detail band is filled per row later. Any failure here returns Nothing.
            If Not ElaboraBlocco(BloccoInizioReport, errore) Then
                MMain.FM.Cursor = Cursors.Default
                Return Nothing
            End If
            If Not ElaboraBlocco(BloccoInizioPagina, errore) Then
                MMain.FM.Cursor = Cursors.Default
                Return Nothing
            End If
            If Not ElaboraBlocco(BloccoFinePagina, errore) Then
                MMain.FM.Cursor = Cursors.Default
                Return Nothing
            End If
            If Not ElaboraBlocco(BloccoFineReport, errore) Then
                MMain.FM.Cursor = Cursors.Default
                Return Nothing
            End If
            ' Both footer heights get an extra 144 before any fit test, so every page-break
            ' decision leaves that much more room above the footers.
            BloccoFineReport.Altezza += 144
            BloccoFinePagina.Altezza += 144
            AltezzaPagina = Template("altezzapagina")
            LarghezzaPagina = Template("larghezzapagina")
            MargineSuperiore = Template("marginesuperiore")
            MargineInferiore = Template("margineinferiore")
            MargineDestro = Template("marginedestro")
            MargineSinistro = Template("marginesinistro")
            InOrizzontale = Template("inorizzontale")
            TestoBase.UseWaitCursor = False

            TestoBase.PageMargins.Top = MargineSuperiore
            TestoBase.PageMargins.Left = MargineSinistro
            TestoBase.PageMargins.Right = MargineDestro
            TestoBase.PageMargins.Bottom = MargineInferiore
            TestoBase.PageSize.Height = AltezzaPagina
            TestoBase.PageSize.Width = LarghezzaPagina

            BloccoInizioReport.TestoBase.Landscape = InOrizzontale
            BloccoInizioPagina.TestoBase.Landscape = InOrizzontale
            BloccoDettaglio.TestoBase.Landscape = InOrizzontale
            BloccoFinePagina.TestoBase.Landscape = InOrizzontale
            BloccoFineReport.TestoBase.Landscape = InOrizzontale
            TestoBase.Landscape = InOrizzontale
            ' TestoBase keeps the template's height and width as given, and Landscape carries the
            ' orientation, so HPagina and HReale use the width in landscape. Portrait example:
            ' height 297 with margins 10 and 10 gives HReale = CLng(277 × 56.6925562674) = 15704
            ' and HPagina = 16838.
            If Not InOrizzontale Then
                HPagina = CLng(TestoBase.PageSize.Height * 56.6925562674)
                HReale = CLng((TestoBase.PageSize.Height - TestoBase.PageMargins.Bottom - TestoBase.PageMargins.Top) * 56.6925562674)
            Else
                HPagina = CLng(TestoBase.PageSize.Width * 56.6925562674)
                HReale = CLng((TestoBase.PageSize.Width - TestoBase.PageMargins.Bottom - TestoBase.PageMargins.Top) * 56.6925562674)
            End If

            ' Layout starts with an empty height on page 1, and the report header is the first
            ' content, so its height counts against the first page.
            HAttuale = 0
            NumeroPagine = 1
            If Not AggiungiBlocco(TestoBase, BloccoInizioReport.TestoElaborato, BloccoInizioReport.Altezza, errore) Then
                MMain.FM.Cursor = Cursors.Default
                Return Nothing
            End If

            ' In paged mode, FissaNumeriPagine runs once more after the details, so any "<p>"
            ' field still unnumbered gets the last page number.
            If Not ModalitaContinua Then
                If Not ElaboraDettagli(BloccoDettaglio, TestoBase, errore) Then
                    MMain.FM.Cursor = Cursors.Default
                    Return Nothing
                End If
                FissaNumeriPagine(TestoBase)
            Else
                If Not ElaboraDettagliContinuo(BloccoDettaglio, TestoBase, errore) Then
                    MMain.FM.Cursor = Cursors.Default
                    Return Nothing
                End If
            End If
            ' Final pass over the fields GiraCampi kept, whose names start with "<": "<D>" gets
            ' today's short date, "<DH>" date and time, "<H>" the short time. "<P>" gets the page
            ' counter, now the last page reached, and "<pN>" the number N. Each handled field is
            ' removed, and since that changes the collection the scan restarts; it ends when a
            ' full pass finds nothing to handle.
            Dim ContinuoPag As Boolean = True
            While ContinuoPag
                ContinuoPag = False
                For CiP As Integer = 0 To TestoBase.TextFields.Count - 1
                    Dim campo As TextField = TestoBase.TextFields(CiP)
                    If Mid(campo.Name, 1, 1) = "<" Then
                        If campo.Name = "<D>" Then
                            campo.Text = FormatDateTime(Now, DateFormat.ShortDate)
                            TestoBase.TextFields.Remove(campo, True)
                            ContinuoPag = True
                            Exit For
                        End If
                        If campo.Name = "<DH>" Then
                            campo.Text = Now.ToString
                            TestoBase.TextFields.Remove(campo, True)
                            ContinuoPag = True
                            Exit For
                        End If
                        If campo.Name = "<H>" Then
                            campo.Text = FormatDateTime(Now, DateFormat.ShortTime)
                            TestoBase.TextFields.Remove(campo, True)
                            ContinuoPag = True
                            Exit For
                        End If
                        ' With NumeroPagina False, page fields are not touched and stay in the
                        ' document as fields.
                        If NumeroPagina Then
                            If campo.Name = "<P>" Then
                                If Not ModalitaContinua Then
                                    campo.Text = NumeroPagine.ToString
                                Else
                                    campo.Text = ""
                                End If

                                TestoBase.TextFields.Remove(campo, True)
                                ContinuoPag = True
                                Exit For
                            End If
                            ' Str keeps a leading space for positive numbers, so "<p2" shows " 2".
                            ' In continuous mode both kinds of page field become empty.
                            If Mid(campo.Name, 1, 2) = "<p" Then
                                If Not ModalitaContinua Then
                                    campo.Text = Str(Val(Mid(campo.Name, 3)))
                                Else
                                    campo.Text = ""
                                End If
                                TestoBase.TextFields.Remove(campo, True)
                                ContinuoPag = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End While


        Catch ex As Exception
            errore.CodiceErrore = "E159"
            errore.MessaggioErrore = ex.Message
            MMain.FM.Cursor = Cursors.Default
            Return Nothing
        End Try
        MMain.FM.Cursor = Cursors.Default
        Return TestoBase
    End Function

    ''' <summary>
    ''' Copies a text by saving it in XML format and loading it into TestoArrivo, after setting the
    ''' target's top and bottom margins to 0.
    ''' </summary>
    Private Sub CopiaTesto(TestoPartenza As TextControl, ByRef TestoArrivo As TextControl)
        TestoArrivo.PageMargins.Bottom = 0
        TestoArrivo.PageMargins.Top = 0
        Dim bytes As Byte() = New Byte(0) {}
        TestoPartenza.Save(bytes, BinaryStreamType.XMLFormat)
        TestoArrivo.Load(bytes, BinaryStreamType.XMLFormat)
    End Sub

    ''' <summary>
    ''' Returns the shared TestoCopia control loaded with a copy of Testo. Every call reuses that
    ''' same control, so one call's result is replaced by the next; a reference kept in
    ''' Blocco.TestoElaborato stays current only until CopiaTesto runs again.
    ''' </summary>
    Private Function CopiaTesto(Testo As TextControl) As TextControl
        Dim bytes As Byte() = New Byte(0) {}
        Testo.Save(bytes, BinaryStreamType.XMLFormat)
        MMain.FM.TestoCopia.ResetContents()
        MMain.FM.TestoCopia.Load(bytes, BinaryStreamType.XMLFormat)
        Return MMain.FM.TestoCopia
    End Function
    ''' <summary>
    ''' Writes every data row of the detail band one after another with no page breaks, then the
    ''' report footer. It then shrinks the page height so the single page ends just after the
    ''' content. With no data rows only the report footer is added. Returns False with errore set on
    ''' failure (E160 on an exception).
    ''' </summary>
    Private Function ElaboraDettagliContinuo(Blocco As CStampa.CBLoccoStampa, ByRef TestoFinale As TextControl, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Dim TestoRigaV As TextControl = MMain.FM.TRigaVuota

        TestoRigaV.ResetContents()
        CopiaTesto(Blocco.TestoBase, TestoRigaV)
        Dim TestoRigaV2 As TextControl = MMain.FM.TRigaVuota2
        TestoRigaV2.ResetContents()
        CopiaTesto(Blocco.TestoBase, TestoRigaV2)
        Try
            Blocco.TestoElaborato = CopiaTesto(Blocco.TestoBase)
            If Not GiraCampi(TestoRigaV, 0, errore, True) Then Return False
            If Not GiraCampi(TestoRigaV2, 0, errore, True) Then Return False
            If Not ColoreS.IsEmpty And Not Colore1.IsEmpty And Not Colore2.IsEmpty Then
                For Each TabellaP1 As Table In TestoRigaV.Tables
                    For Each Cella1 As TableCell In TabellaP1.Cells
                        If Cella1.CellFormat.BackColor = ColoreS Then Cella1.CellFormat.BackColor = Colore1
                    Next
                Next
                For Each TabellaP2 As Table In TestoRigaV2.Tables
                    For Each Cella2 As TableCell In TabellaP2.Cells
                        If Cella2.CellFormat.BackColor = ColoreS Then Cella2.CellFormat.BackColor = Colore2
                    Next
                Next
            End If
            Dim AltezzaRiga As Long = AltezzaTesto(TestoRigaV)
            Dim VuotaORiempita As Boolean = True 'True=Vuota False=Riempita
            Dim CodiceTabellaBase As String = "0"
            ' The detail band's data source is the "ID" of its first text field whose "NC" does
            ' not start with "$" or "<". Every field name in BloccoDettaglio must be JSON, or
            ' parsing throws. CodiceTabellaBase stays "0" when no such field exists.
            For kField As Integer = 0 To Blocco.TestoBase.TextFields.Count - 1
                Dim AttributiCampo As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(BloccoDettaglio.TestoBase.TextFields(kField).Name)
                If Mid(AttributiCampo("NC").ToString, 1, 1) <> "$" And Mid(AttributiCampo("NC").ToString, 1, 1) <> "<" Then
                    CodiceTabellaBase = AttributiCampo("ID").ToString
                    Exit For
                End If
            Next
            ' The band counts as empty when there is no data field, when its source was not
            ' loaded, or when the source has no rows.
            If CodiceTabellaBase <> "0" Then
                If StringheSQL.ContainsKey(CodiceTabellaBase) Then
                    If StringheSQL(CodiceTabellaBase).Rows.Count > 0 Then VuotaORiempita = False
                End If
            End If
            Dim NumeroElementiScritti As Integer = 0
            Dim IndiceTabella As Integer = 0
            If VuotaORiempita Then
                'Riga vuota
                If Not AggiungiBlocco(TestoFinale, BloccoFineReport.TestoElaborato, BloccoFineReport.Altezza, errore) Then Return False
                ' With no rows the page is still shrunk, by the same formula, to the height
                ' already used by the header and footer.
                TestoFinale.PageSize.Height = TestoFinale.PageSize.Height * HAttuale / HReale + TestoFinale.PageMargins.Bottom + TestoFinale.PageMargins.Top
                Return True
            Else
                NumeroElementiScritti = 0
                IndiceTabella = 0
                Dim TestoRigaDati As TextControl = MMain.FM.TDettaglioC
                ' Each non-deleted row gets a fresh copy of the band template in TDettaglioC,
                ' filled by GiraCampi for index NumeroElementiScritti and measured. AggiungiBlocco
                ' adds its height to HAttuale, which sets the final page height.
                For Each rTabellaDati As DataRow In StringheSQL(CodiceTabellaBase).Rows
                    If rTabellaDati.RowState <> DataRowState.Deleted Then
                        TestoRigaDati.ResetContents()
                        CopiaTesto(Blocco.TestoBase, TestoRigaDati)

                        If Not GiraCampi(TestoRigaDati, NumeroElementiScritti, errore) Then Return False
                        If Not ColoreS.IsEmpty And Not Colore1.IsEmpty And Not Colore2.IsEmpty Then
                            Dim ColoreScelto As Drawing.Color = Drawing.Color.White
                            ' Rows 0, 2 and 4 take Colore1 and rows 1 and 3 take Colore2, in every
                            ' cell painted ColoreS in the template.
                            If IndiceTabella Mod 2 = 0 Then
                                ColoreScelto = Colore1
                            Else
                                ColoreScelto = Colore2
                            End If
                            For Each Tabella1 As Table In TestoRigaDati.Tables
                                For Each Cella1 As TableCell In Tabella1.Cells
                                    If Cella1.CellFormat.BackColor = ColoreS Then Cella1.CellFormat.BackColor = ColoreScelto
                                Next
                            Next
                        End If
                        Dim AltezzaRigaDati As Long = AltezzaTesto(TestoRigaDati)
                        If Not AggiungiBlocco(TestoFinale, TestoRigaDati, AltezzaRigaDati, errore) Then Return False
                        NumeroElementiScritti += 1
                        IndiceTabella += 1
                    End If
                Next

            End If

            ' The report footer follows the last row without a fit test, since this single page
            ' grows to hold everything.
            If Not AggiungiBlocco(TestoFinale, BloccoFineReport.TestoElaborato, BloccoFineReport.Altezza, errore) Then Return False

            ' The page height is scaled by the share of HReale used, plus the margins: height 297,
            ' HAttuale 7852 of HReale 15704 and margins 10 and 10 give 297 × 0.5 + 20 = 168.5.
            TestoFinale.PageSize.Height = TestoFinale.PageSize.Height * HAttuale / HReale + TestoFinale.PageMargins.Bottom + TestoFinale.PageMargins.Top
        Catch ex As Exception
            errore.CodiceErrore = "E160"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Pages the detail band. Before each data row it checks that the row and the page footer still
    ''' fit; otherwise it closes the page with the footer, a form feed and a new page header. After
    ''' the data it fills the rest of the page with blank rows and places the report footer, moving
    ''' to a new page when the footer does not fit. Blank rows alternate the two colours like data
    ''' rows. Returns False with errore set on failure.
    ''' </summary>
    Private Function ElaboraDettagli(Blocco As CStampa.CBLoccoStampa, ByRef TestoFinale As TextControl, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()

        'Creo 2 testi vuoti e li riempio con i dati di una riga vuota
        Dim TestoRigaV As TextControl = MMain.FM.TRigaVuota

        ' TestoRigaV and TestoRigaV2 hold the band filled with Sbianca = True, so every field is
        ' empty. They are coloured Colore1 and Colore2 and used as padding rows, and AltezzaRiga
        ' is measured from the first one.
        TestoRigaV.ResetContents()
        CopiaTesto(Blocco.TestoBase, TestoRigaV)
        Dim TestoRigaV2 As TextControl = MMain.FM.TRigaVuota2
        TestoRigaV2.ResetContents()
        CopiaTesto(Blocco.TestoBase, TestoRigaV2)
        Try

            ' Blocco.TestoElaborato is pointed at the shared TestoCopia here. The rows themselves
            ' are built in TDettaglioC.
            Blocco.TestoElaborato = CopiaTesto(Blocco.TestoBase)
            If Not GiraCampi(TestoRigaV, 0, errore, True) Then Return False
            If Not GiraCampi(TestoRigaV2, 0, errore, True) Then Return False
            If Not ColoreS.IsEmpty And Not Colore1.IsEmpty And Not Colore2.IsEmpty Then
                For Each TabellaP1 As Table In TestoRigaV.Tables
                    For Each Cella1 As TableCell In TabellaP1.Cells
                        If Cella1.CellFormat.BackColor = ColoreS Then Cella1.CellFormat.BackColor = Colore1
                    Next
                Next
                For Each TabellaP2 As Table In TestoRigaV2.Tables
                    For Each Cella2 As TableCell In TabellaP2.Cells
                        If Cella2.CellFormat.BackColor = ColoreS Then Cella2.CellFormat.BackColor = Colore2
                    Next
                Next
            End If
            Dim AltezzaRiga As Long = AltezzaTesto(TestoRigaV)
            Dim VuotaORiempita As Boolean = True 'True=Vuota False=Riempita
            Dim CodiceTabellaBase As String = "0"
            For kField As Integer = 0 To Blocco.TestoBase.TextFields.Count - 1
                Dim AttributiCampo As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(BloccoDettaglio.TestoBase.TextFields(kField).Name)
                If Mid(AttributiCampo("NC").ToString, 1, 1) <> "$" And Mid(AttributiCampo("NC").ToString, 1, 1) <> "<" Then
                    CodiceTabellaBase = AttributiCampo("ID").ToString
                    Exit For
                End If
            Next
            If CodiceTabellaBase <> "0" Then
                If StringheSQL.ContainsKey(CodiceTabellaBase) Then
                    If StringheSQL(CodiceTabellaBase).Rows.Count > 0 Then VuotaORiempita = False
                End If
            End If
            Dim NumeroElementiScritti As Integer = 0
            Dim IndiceTabella As Integer = 0
            ' With no data, the page is padded with blank rows while a row and the report footer
            ' still fit, then the report footer closes it. Example: HReale 15704, HAttuale 9000,
            ' footer 1200 and row 300 allow 18 rows, reaching 14400, and the footer brings it to
            ' 15600.
            If VuotaORiempita Then
                'riempio fino alla fine senza aver processato neanche un elemento
                While (HAttuale + BloccoFineReport.Altezza + AltezzaRiga) <= HReale
                    If IndiceTabella Mod 2 = 0 Then
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV, AltezzaRiga, errore) Then Return False
                    Else
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV2, AltezzaRiga, errore) Then Return False
                    End If
                    IndiceTabella += 1
                End While
                If Not AggiungiBlocco(TestoFinale, BloccoFineReport.TestoElaborato, BloccoFineReport.Altezza, errore) Then Return False
                Return True
            Else
                NumeroElementiScritti = 0
                IndiceTabella = 0
                ' TDettaglioC is reset for every row, loaded with the template and filled before
                ' being appended.
                Dim TestoRigaDati As TextControl = MMain.FM.TDettaglioC
                For Each rTabellaDati As DataRow In StringheSQL(CodiceTabellaBase).Rows
                    If rTabellaDati.RowState <> DataRowState.Deleted Then
                        TestoRigaDati.ResetContents()
                        CopiaTesto(Blocco.TestoBase, TestoRigaDati)

                        If Not GiraCampi(TestoRigaDati, NumeroElementiScritti, errore) Then Return False
                        If Not ColoreS.IsEmpty And Not Colore1.IsEmpty And Not Colore2.IsEmpty Then
                            Dim ColoreScelto As Drawing.Color = Drawing.Color.White
                            If IndiceTabella Mod 2 = 0 Then
                                ColoreScelto = Colore1
                            Else
                                ColoreScelto = Colore2
                            End If
                            For Each Tabella1 As Table In TestoRigaDati.Tables
                                For Each Cella1 As TableCell In Tabella1.Cells
                                    If Cella1.CellFormat.BackColor = ColoreS Then Cella1.CellFormat.BackColor = ColoreScelto
                                Next
                            Next
                        End If
                        ' This row's height drives the break test. A row moves to a new page when
                        ' the row plus the page footer would reach HReale: HAttuale 14900, a
                        ' footer of 600 and a row of 300 give 15800 ≥ 15704. The footer is
                        ' written, a form feed added, "<p>" fields numbered with the finishing
                        ' page, the counter raised and the page header written. HAttuale is then
                        ' set to the header height, discarding the previous page's total.
                        Dim AltezzaRigaDati As Long = AltezzaTesto(TestoRigaDati)
                        ' Controllo se supero l'altezza massima
                        If (HAttuale + BloccoFinePagina.Altezza + AltezzaRigaDati) >= HReale Then
                            If Not AggiungiBlocco(TestoFinale, BloccoFinePagina.TestoElaborato, BloccoFinePagina.Altezza, errore) Then Return False
                            TestoFinale.Selection.Text = vbFormFeed
                            FissaNumeriPagine(TestoFinale)
                            NumeroPagine += 1
                            If Not AggiungiBlocco(TestoFinale, BloccoInizioPagina.TestoElaborato, BloccoInizioPagina.Altezza, errore) Then Return False
                            HAttuale = BloccoInizioPagina.Altezza
                        End If
                        If Not AggiungiBlocco(TestoFinale, TestoRigaDati, AltezzaRigaDati, errore) Then Return False
                        NumeroElementiScritti += 1
                        IndiceTabella += 1
                    End If
                Next

                ' After the data, blank rows pad the page while a row and the report footer still
                ' fit. IndiceTabella continues from the data rows, so the colour alternation does
                ' not restart.
                While (HAttuale + BloccoFineReport.Altezza + AltezzaRiga) <= HReale
                    If IndiceTabella Mod 2 = 0 Then
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV, AltezzaRiga, errore) Then Return False
                    Else
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV2, AltezzaRiga, errore) Then Return False
                    End If
                    IndiceTabella += 1
                End While
            End If

            ' When padding leaves less room than the report footer, the page is closed with blank
            ' rows up to the page footer, the page footer and a form feed. A new page with its
            ' header is then padded and ended by the report footer. Otherwise the report footer
            ' goes on the current page.
            If (HReale - HAttuale) < BloccoFineReport.Altezza Then
                While (HAttuale + BloccoFinePagina.Altezza + AltezzaRiga) <= HReale 'Riempi
                    If IndiceTabella Mod 2 = 0 Then
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV, AltezzaRiga, errore) Then Return False
                    Else
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV2, AltezzaRiga, errore) Then Return False
                    End If
                    IndiceTabella += 1
                End While
                'Inserisco il Footer di pagina
                If Not AggiungiBlocco(TestoFinale, BloccoFinePagina.TestoElaborato, BloccoFinePagina.Altezza, errore) Then Return False
                TestoFinale.Selection.Text = vbFormFeed
                FissaNumeriPagine(TestoFinale)
                NumeroPagine += 1
                ' Blank rows on the new page restart the alternation with Colore1.
                IndiceTabella = 0
                'Scrivo l'header di pagina
                If Not AggiungiBlocco(TestoFinale, BloccoInizioPagina.TestoElaborato, BloccoInizioPagina.Altezza, errore) Then Return False
                HAttuale = BloccoInizioPagina.Altezza
                While (HAttuale + BloccoFineReport.Altezza + AltezzaRiga) <= HReale 'Riempi
                    If IndiceTabella Mod 2 = 0 Then
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV, AltezzaRiga, errore) Then Return False
                    Else
                        If Not AggiungiBlocco(TestoFinale, TestoRigaV2, AltezzaRiga, errore) Then Return False
                    End If
                    IndiceTabella += 1
                End While
                If Not AggiungiBlocco(TestoFinale, BloccoFineReport.TestoElaborato, BloccoFineReport.Altezza, errore) Then Return False
            Else
                If Not AggiungiBlocco(TestoFinale, BloccoFineReport.TestoElaborato, BloccoFineReport.Altezza, errore) Then Return False
            End If

            ' Numbers the page-number fields on the last page.
            FissaNumeriPagine(TestoFinale)

        Catch ex As Exception
            errore.CodiceErrore = "E160"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Gives every field still named "&lt;p&gt;" the current page, as "&lt;p" followed by
    ''' NumeroPagine. It runs at each page break before the counter grows, so renamed fields keep
    ''' the page they were placed on: at the first break footer fields become "&lt;p1", at the
    ''' second "&lt;p2".
    ''' </summary>
    Private Sub FissaNumeriPagine(ByRef TestoFinale As TextControl)
        'Fisso i Numeri delle Pagine
        For KNP = 0 To TestoFinale.TextFields.Count - 1
            Dim campo As TextField = TestoFinale.TextFields(KNP)
            If campo.Name = "<p>" Then
                campo.Name = "<p" & NumeroPagine
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends a saved copy of TestoDaInserire to TestoFinale as a new paragraph and adds the
    ''' caller's AltezzaTesto to HAttuale. The height is not measured here, so callers must pass the
    ''' height of what they append. On an exception HAttuale is unchanged and E161 is set.
    ''' </summary>
    Private Function AggiungiBlocco(ByRef TestoFinale As TextControl, TestoDaInserire As TextControl, AltezzaTesto As Long, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim buffer As Byte() = New Byte(0) {}
            TestoDaInserire.Save(buffer, BinaryStreamType.XMLFormat)
            TestoFinale.Append(buffer, BinaryStreamType.XMLFormat, AppendSettings.StartWithNewParagraph)
            HAttuale += AltezzaTesto
        Catch ex As Exception
            errore.CodiceErrore = "E161"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Function SbiancaBlocco(ByRef Blocco As CStampa.CBLoccoStampa, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Blocco.TestoElaborato = CopiaTesto(Blocco.TestoBase)
            If Not GiraCampi(Blocco.TestoElaborato, 0, errore, True) Then Return False
        Catch ex As Exception
            errore.CodiceErrore = "E162"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fills a fixed band once. TestoBase is copied into TestoElaborato with top and bottom margins
    ''' 0, and its fields are filled with data row 0. The measured height is stored in Altezza for
    ''' the page-fit tests.
    ''' </summary>
    Private Function ElaboraBlocco(ByRef Blocco As CStampa.CBLoccoStampa, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Blocco.TestoElaborato.PageMargins.Bottom = 0
            Blocco.TestoElaborato.PageMargins.Top = 0

            Dim buffer As Byte() = New Byte(0) {}
            Blocco.TestoBase.Save(buffer, BinaryStreamType.XMLFormat)
            Blocco.TestoElaborato.Load(buffer, BinaryStreamType.XMLFormat)

            If Not GiraCampi(Blocco.TestoElaborato, 0, errore) Then Return False
            Blocco.Altezza = AltezzaTesto(Blocco.TestoElaborato)
        Catch ex As Exception
            errore.CodiceErrore = "E163"
            errore.MessaggioErrore = ex.Message
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Measures a text by loading a copy into TestoMisura and reading the line indexed by Testo's
    ''' Lines count, returning the smaller of that line's Bottom and Y in the copy. Any exception
    ''' returns 0, so a text that cannot be measured adds no height to the layout.
    ''' </summary>
    Public Function AltezzaTesto(ByRef Testo As TextControl) As Long
        Try
            Dim buffer As Byte() = New Byte(0) {}
            Testo.Save(buffer, BinaryStreamType.XMLFormat)
            MMain.FM.TestoMisura.Load(buffer, BinaryStreamType.XMLFormat)
            Dim Altezza1 As Long = CLng(Testo.Lines(Testo.Lines.Count).TextBounds.Bottom)
            Dim Altezza2 As Long = MMain.FM.TestoMisura.Lines(Testo.Lines.Count).TextBounds.Bottom
            Dim Altezza3 As Long = MMain.FM.TestoMisura.Lines(Testo.Lines.Count).TextBounds.Y
            If Altezza2 < Altezza3 Then
                Return Altezza2
            Else
                Return Altezza3
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Fills ElencoValute from so_fields rows with fieldtype 5 whose "param" JSON has "CU1", keyed
    ''' by lowercase "tablename|fieldname". Any error, such as a duplicate key passed to Add, ends
    ''' the loading silently and keeps the entries read before it.
    ''' </summary>
    Private Sub CaricaValute(Sistema As CSistema)
        ElencoValute.Clear()
        Try
            Dim dtc As DataTable = Sistema.Tabella("SELECT tablename,fieldname,param FROM so_fields WHERE fieldtype=5")
            For Each dr As DataRow In dtc.Rows
                Dim param As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(dr.Item("param"))
                If Not IsNothing(param) Then
                    If param.ContainsKey("CU1") Then
                        ElencoValute.Add(LCase(dr.Item("tablename") & "|" & dr.Item("fieldname")), param("CU1"))
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Sets up the shared barcode control once per instance, before GiraCampi draws any barcode.
    ''' </summary>
    Public Sub New()
        CodiceBarre.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        CodiceBarre.BackColor = System.Drawing.Color.White
    End Sub

    ''' <summary>
    ''' Fills the TX fields and images of Testo from StringheSQL. Text field names hold JSON: "NC"
    ''' field, "ID" source, "IR" row, "NT" table, "TC" type, "MS" mask, "QV" blank for zero. "IR" =
    ''' -1 uses row IndiceRigaDati; other values are 1-based rows. Names starting "&lt;" are kept
    ''' for the page and date pass; every other field is removed at the end, leaving its text.
    ''' Sbianca empties all values.
    ''' </summary>
    Private Function GiraCampi(ByRef Testo As TextControl, IndiceRigaDati As Integer, ByRef errore As CPocketSell.CErrore, Optional Sbianca As Boolean = False) As Boolean
        errore.Reset()
        Dim TestoCampo As TextField = Nothing
        Try
            For ii As Integer = 0 To Testo.TextFields.Count - 1
                TestoCampo = Testo.TextFields(ii)
                Dim AttributiCampo As Dictionary(Of String, Object) = Nothing
                If Not IsNothing(TestoCampo) Then
                    ' Only names containing "{" are parsed as JSON. Other fields get no value and
                    ' are removed by the final loop.
                    If TestoCampo.Name.Contains("{") Then
                        AttributiCampo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(TestoCampo.Name)
                    End If
                End If

                If Not IsNothing(AttributiCampo) Then
                    ' An "NC" starting with "$" is neither filled nor renamed here, so the field
                    ' is removed at the end with its template text.
                    If Mid(AttributiCampo("NC").ToString, 1, 1) <> "$" Then
                        If Mid(AttributiCampo("NC").ToString, 1, 1) = "<" Then
                            TestoCampo.Name = AttributiCampo("NC").ToString
                        Else

                            Dim Valore As Object = Nothing
                            Dim ValoreCampo As String = ""

                            Dim IndiceRiga As Integer = AttributiCampo("IR")
                            Dim CodiceT As String = AttributiCampo("ID").ToString
                            Dim NomeCampo As String = AttributiCampo("NC").ToString
                            Dim NomeTabella As String = AttributiCampo("NT").ToString
                            Dim CampoD As CDati.TipoCampo = AttributiCampo("TC")
                            Dim Maschera As String = AttributiCampo("MS").ToString
                            Dim QuantitaVuota As Boolean = AttributiCampo("QV")

                            ' A field whose "ID" has no entry in TabelleStringheSQL, or whose "NC"
                            ' is not among its Campi, gets no value and keeps its JSON name, so
                            ' the final loop removes it with its template text.
                            If TabelleStringheSQL.ContainsKey(CodiceT) Then
                                Dim CampoB As CDati.CCampo = Nothing
                                If TabelleStringheSQL(CodiceT).Campi.ContainsKey(NomeCampo) Then
                                    CampoB = TabelleStringheSQL(CodiceT).Campi(NomeCampo)
                                End If
                                ' "ind" has no entry in Campi, so an integer field definition is
                                ' built for it; it also skips the visibility check further down.
                                If NomeCampo = "ind" Then
                                    CampoB = New CDati.CCampo("ind", TabelleStringheSQL(CodiceT).NomeTabella, CDati.TipoCampo.NumeroIntero)
                                    CampoB.EtichettaCampo = "ind"
                                End If
                                If Not IsNothing(CampoB) Then
                                    If StringheSQL.ContainsKey(CodiceT) Then
                                        If StringheSQL(CodiceT).Rows.Count > 0 Then
                                            If IndiceRiga = -1 Then
                                                Try
                                                    Valore = StringheSQL(CodiceT).Rows(IndiceRigaDati).Item(NomeCampo)
                                                Catch ex As Exception

                                                End Try
                                            Else
                                                ' A fixed row must exist: "IR" = 2 reads the second
                                                ' row, and when the source has fewer rows Valore
                                                ' stays Nothing. Lookup errors, such as a missing
                                                ' column, are swallowed and also leave Valore
                                                ' Nothing.
                                                If StringheSQL(CodiceT).Rows.Count >= IndiceRiga Then
                                                    Try
                                                        Valore = StringheSQL(CodiceT).Rows(IndiceRiga - 1).Item(NomeCampo)
                                                    Catch ex As Exception

                                                    End Try
                                                Else
                                                    Valore = Nothing
                                                End If
                                            End If
                                        End If
                                    End If
                                    If Sbianca Then Valore = Nothing

                                    ' Without a value, text-like types get "", integers "0" (or ""
                                    ' with "QV") and decimals and percentages a formatted zero.
                                    ' Currency gets the zero in the chosen culture, checks get "p"
                                    ' and dates "".
                                    If IsNothing(Valore) OrElse IsDBNull(Valore) Then
                                        Select Case CampoD
                                            'Campo testo
                                            Case CDati.TipoCampo.Elenco,
                                                CDati.TipoCampo.Email,
                                                CDati.TipoCampo.Nota,
                                                CDati.TipoCampo.ContatoreGlobale,
                                                CDati.TipoCampo.SottoTabella,
                                                CDati.TipoCampo.RipartitoreValore,
                                                CDati.TipoCampo.Testo,
                                                CDati.TipoCampo.ElencoCheck,
                                                CDati.TipoCampo.ElencoUtenti
                                                ValoreCampo = ""
                                            Case CDati.TipoCampo.Albero,
                                                CDati.TipoCampo.ElencoStati,
                                                CDati.TipoCampo.Link,
                                                CDati.TipoCampo.PosizioneGeografica,
                                                CDati.TipoCampo.StatoDocumento,
                                                CDati.TipoCampo.Telefono,
                                                CDati.TipoCampo.File
                                                ValoreCampo = ""
                                            Case CDati.TipoCampo.NumeroIntero,
                                                CDati.TipoCampo.NumeroInteroBIG
                                                If QuantitaVuota Then
                                                    ValoreCampo = ""
                                                Else
                                                    ValoreCampo = "0"
                                                End If
                                            ' For an empty percentage the default "P0" turns into
                                            ' "n", so 0 shows as 0.00% under the en-US culture; a
                                            ' mask has its lowercase "p" replaced by "n".
                                            Case CDati.TipoCampo.Percentuale
                                                Dim Formato As String = "P0"
                                                If Maschera <> "" Then
                                                    Formato = Maschera
                                                    Formato = Replace(Formato, "p", "n", 1, -1, CompareMethod.Binary)
                                                End If
                                                Dim sFormato As String = Formato
                                                If sFormato = "P0" Then sFormato = "n"
                                                Dim Valorecifra As Single = 0
                                                If Valorecifra = 0 And QuantitaVuota Then
                                                    ValoreCampo = ""
                                                Else
                                                    ValoreCampo = (Valorecifra).ToString(sFormato) & "%"
                                                End If
                                            Case CDati.TipoCampo.NumeroVirgola
                                                Dim Formato As String = "n2"
                                                If Maschera <> "" Then
                                                    Formato = Maschera
                                                End If
                                                Dim sFormato As String = Formato
                                                Dim Valorecifra As Single = 0
                                                If Valorecifra = 0 And QuantitaVuota Then
                                                    ValoreCampo = ""
                                                Else
                                                    ValoreCampo = (Valorecifra).ToString(sFormato)
                                                End If
                                            ' Empty currency with "QV" is blank. With a mask, the
                                            ' JSON gives the format "ND" and the culture "CU1",
                                            ' falling back to ElencoValute for "NT|NC" and then to
                                            ' the current culture. Without a mask it shows "0".
                                            Case CDati.TipoCampo.Valuta
                                                If Not QuantitaVuota Then
                                                    If Maschera <> "" Then
                                                        Dim oMaschera As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Maschera)
                                                        Dim Formato As String = "c2"
                                                        Dim ValutaRiferimento As String = ""
                                                        Dim Valorecifra As Single = 0
                                                        If Not IsNothing(oMaschera) Then
                                                            Formato = oMaschera("ND").ToString
                                                            ValutaRiferimento = oMaschera("CU1").ToString
                                                            If ValutaRiferimento = "" Then
                                                                If ElencoValute.ContainsKey(LCase(NomeTabella & "|" & NomeCampo)) Then
                                                                    ValutaRiferimento = ElencoValute(LCase(NomeTabella & "|" & NomeCampo))
                                                                Else
                                                                    ValutaRiferimento = CultureInfo.CurrentCulture.Name
                                                                End If
                                                            End If
                                                        End If
                                                        If Valorecifra = 0 And QuantitaVuota Then
                                                            ValoreCampo = ""
                                                        Else
                                                            ValoreCampo = (Valorecifra).ToString(Formato, New CultureInfo(ValutaRiferimento))
                                                        End If
                                                    Else
                                                        ValoreCampo = "0"
                                                    End If
                                                Else
                                                    ValoreCampo = ""
                                                End If
                                            Case CDati.TipoCampo.Check
                                                ValoreCampo = "p"

                                            Case CDati.TipoCampo.Data,
                                                CDati.TipoCampo.Pulsante,
                                                CDati.TipoCampo.Separatore
                                                ValoreCampo = ""
                                            Case Else
                                                MMain.NT.CBOX("Tipo campo " & CampoD.ToString & " non gestito (ConvertiValoreCampoInStringa)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                                                Return ""
                                        End Select
                                    Else
                                        Select Case CampoD
                                            Case CDati.TipoCampo.NumeroIntero,
                                                CDati.TipoCampo.NumeroInteroBIG
                                                ' Integers are shown as their text, and with "QV" a
                                                ' zero prints blank.
                                                If QuantitaVuota And Valore = 0 Then
                                                    ValoreCampo = ""
                                                Else
                                                    ValoreCampo = Valore.ToString
                                                End If
                                            Case CDati.TipoCampo.Data
                                                If IsDBNull(Valore) Then
                                                    ValoreCampo = ""
                                                Else
                                                    Dim DataDC As Date = CDate(Valore)
                                                    ' Date masks "data" or "date" give the short date,
                                                    ' "ora" or "time" the short time, and "dataora" the
                                                    ' date with the time. Any other non-empty mask
                                                    ' leaves the text empty, and no mask prints the
                                                    ' value's default string.
                                                    If Maschera <> "" Then
                                                        If Maschera = "data" Or Maschera = "date" Then ValoreCampo = DataDC.ToShortDateString
                                                        If Maschera = "ora" Or Maschera = "time" Then ValoreCampo = DataDC.ToShortTimeString
                                                        If Maschera = "dataora" Then ValoreCampo = DataDC.ToString
                                                    Else
                                                        ValoreCampo = Valore.ToString
                                                    End If
                                                End If
                                            Case CDati.TipoCampo.NumeroVirgola
                                                ' The mask is a .NET numeric format string, default
                                                ' "n2": 1234.5 shows as 1,234.50 under en-US. Zero
                                                ' with "QV" prints blank.
                                                Dim Formato As String = "n2"
                                                If Maschera <> "" Then
                                                    Formato = Maschera
                                                End If
                                                Dim Valorecifra As Double = CDbl(Valore)
                                                If Valorecifra = 0 And QuantitaVuota Then
                                                    ValoreCampo = ""
                                                Else
                                                    ValoreCampo = (Valorecifra).ToString(Formato)
                                                End If
                                            ' Percentages are not multiplied by 100: every "p" or
                                            ' "P" in the mask becomes "n" and "%" is appended. So
                                            ' 22 with no mask shows 22%, and with mask "p1" shows
                                            ' 22.0%.
                                            Case CDati.TipoCampo.Percentuale
                                                Dim Formato As String = "P0"
                                                If Maschera <> "" Then
                                                    Formato = Maschera
                                                    Formato = Replace(Formato, "p", "n", 1, -1, CompareMethod.Binary)
                                                    Formato = Replace(Formato, "P", "n", 1, -1, CompareMethod.Binary)
                                                End If
                                                Dim sFormato As String = Formato
                                                If sFormato = "P0" Or sFormato = "P" Then sFormato = "n0"
                                                Dim Valorecifra As Double = CDbl(Valore)
                                                If Valorecifra = 0 And QuantitaVuota Then
                                                    ValoreCampo = ""
                                                Else
                                                    ValoreCampo = (Valorecifra).ToString(sFormato) & "%"
                                                End If
                                            ' Currency defaults to format "c2" in it-IT, so 10.5
                                            ' shows as 10,50 €. A mask's JSON replaces the format
                                            ' with "ND" and the culture with "CU1", or with the
                                            ' ElencoValute entry or the current culture when "CU1"
                                            ' is empty.
                                            Case CDati.TipoCampo.Valuta
                                                Dim Formato As String = "c2"
                                                Dim ValutaRiferimento As String = "it-IT"
                                                Dim Valorecifra As Double = CDbl(Valore)
                                                If Maschera <> "" Then
                                                    Dim oMaschera As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Maschera)
                                                    If Not IsNothing(oMaschera) Then
                                                        Formato = oMaschera("ND").ToString
                                                        ValutaRiferimento = oMaschera("CU1").ToString
                                                        If ValutaRiferimento = "" Then
                                                            If ElencoValute.ContainsKey(LCase(NomeTabella & "|" & NomeCampo)) Then
                                                                ValutaRiferimento = ElencoValute(LCase(NomeTabella & "|" & NomeCampo))
                                                            Else
                                                                ValutaRiferimento = CultureInfo.CurrentCulture.Name
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                If Valorecifra = 0 And QuantitaVuota Then
                                                    ValoreCampo = ""
                                                Else
                                                    ValoreCampo = (Valorecifra).ToString(Formato, New CultureInfo(ValutaRiferimento))
                                                End If

                                            ' Checks write their own text: Chr(254) for True and
                                            ' "p" otherwise. They then set the Wingdings font on a
                                            ' selection that starts one position before the field
                                            ' and spans its length; ValoreCampo is not used for
                                            ' them.
                                            Case CDati.TipoCampo.Check
                                                If CBool(Valore) Then
                                                    TestoCampo.Text = Chr(254)
                                                Else
                                                    TestoCampo.Text = "p"
                                                End If
                                                Testo.Selection.Start = TestoCampo.Start - 1
                                                Testo.Selection.Length = TestoCampo.Length
                                                Dim TCT As String = Testo.Selection.Text
                                                Testo.Selection.FontName = "Wingdings"
                                            Case Else
                                                ValoreCampo = Valore
                                        End Select
                                    End If
                                    ' A field whose definition fails NPER on Visualizzabile prints
                                    ' blank, whatever its value.
                                    If CampoB.NomeCampo <> "ind" Then
                                        If Not MMain.NT.NPER(CampoB.Visualizzabile) Then
                                            ValoreCampo = ""
                                        End If
                                    End If
                                    If CampoD <> CDati.TipoCampo.Check Then
                                        TestoCampo.Text = ValoreCampo
                                    End If
                                    ' Clearing the name marks the field for removal by the final
                                    ' loop.
                                    TestoCampo.Name = ""
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            'Provo con le immagini
            For IMG As Integer = 0 To Testo.Images.Count - 1
                ' Images are matched through their Name JSON with the same "NC", "ID" and "NT"
                ' keys, but here a fixed "IR" is a 0-based row: "IR" = 1 reads the second row.
                ' RecuperaImmagine supplies the value; Nothing, DBNull or Sbianca give the blank
                ' picture.
                Dim oImage As TXTextControl.Image = Testo.Images(IMG)
                Dim ssic As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(oImage.Name)
                If Not IsNothing(ssic) Then
                    If ssic.ContainsKey("NC") Then
                        If ssic.Item("NC").ToString <> "" Then
                            Dim NomeCampoT As String = ssic("NC").ToString
                            Dim IndiceRigaT As Integer = ssic("IR")
                            Dim CodicetabellaT As String = ssic("ID").ToString
                            Dim imgT As Object = System.DBNull.Value
                            If StringheSQL.ContainsKey(CodicetabellaT) Then
                                If StringheSQL(CodicetabellaT).Rows.Count > 0 Then
                                    If IndiceRigaT = -1 Then
                                        Try
                                            imgT = RecuperaImmagine(StringheSQL(CodicetabellaT).Rows(IndiceRigaDati), ssic("NT").ToString, NomeCampoT, errore)
                                        Catch ex As Exception

                                        End Try
                                    Else
                                        If StringheSQL(CodicetabellaT).Rows.Count - 1 >= IndiceRigaT Then
                                            Try
                                                imgT = RecuperaImmagine(StringheSQL(CodicetabellaT).Rows(IndiceRigaT), ssic("NT").ToString, NomeCampoT, errore)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                            If Sbianca Then imgT = DBNull.Value
                            Dim ImmagineVuota As Boolean = False
                            If IsDBNull(imgT) Then ImmagineVuota = True
                            If IsNothing(imgT) Then ImmagineVuota = True
                            If ImmagineVuota Then
                                ImmagineBianca(Testo, oImage)
                            Else
                                'controllo se è di tipo barcode
                                If Not ssic.ContainsKey("BARCODE") Then
                                    ' Picture bytes are decoded and passed to ScalaImmagine at
                                    ' twice the size computed from Size and scaling. The result is
                                    ' inserted at 50% scaling in the same place and insertion
                                    ' mode. Example: width 3000 at 100% scaling gives WS = 3000 /
                                    ' 15 / 100 × 100 = 200, so ScalaImmagine is asked for 400.
                                    Dim b As Byte() = CType(imgT, Byte())

                                    'creo il memory stream e salvo il file
                                    Dim ms As New System.IO.MemoryStream(b, 0, b.Length)
                                    ms.Write(b, 0, b.Length)
                                    ms.Position = 0

                                    Dim img1 As Drawing.Image = Drawing.Image.FromStream(ms, True)
                                    Dim HS As Integer = CInt(oImage.Size.Height / 15 / 100 * oImage.VerticalScaling)
                                    Dim WS As Integer = CInt(oImage.Size.Width / 15 / 100 * oImage.HorizontalScaling)
                                    Dim imgScalata As Drawing.Image = MMain.NT.ScalaImmagine(img1, WS * 2, HS * 2, True)
                                    Dim NewSize As New System.Drawing.Size(oImage.Size.Width, oImage.Size.Height)

                                    Dim XT, YT, PT As Integer
                                    XT = oImage.Location.X
                                    YT = oImage.Location.Y
                                    PT = oImage.TextPosition
                                    Dim TipoI As TXTextControl.ImageInsertionMode = oImage.InsertionMode
                                    Testo.Images.Remove(oImage)
                                    Dim imgaa As New TXTextControl.Image(imgScalata)
                                    imgaa.HorizontalScaling = 50
                                    imgaa.VerticalScaling = 50
                                    If TipoI = TXTextControl.ImageInsertionMode.AsCharacter Then
                                        Testo.Images.Add(imgaa, PT)
                                    Else
                                        Testo.Images.Add(imgaa, New Point(XT, YT), TipoI)
                                    End If
                                Else
                                    'Gestione del barcode
                                    CodiceBarre.Width = CInt((oImage.Size.Width / 15) * oImage.HorizontalScaling / 100)
                                    ' Barcode images render the value as text. The control takes
                                    ' the image's scaled size, and the stored "BARCODE" value plus
                                    ' one is cast to BarCodeSymbology; a value matching no case
                                    ' keeps the previous symbology. An empty value gives the blank
                                    ' picture; otherwise the control is drawn to a bitmap that
                                    ' replaces the image in the same place.
                                    CodiceBarre.Height = CInt((oImage.Size.Height / 15) * oImage.VerticalScaling / 100)
                                    Select Case CType(ssic.Item("BARCODE") + 1, BarCodeSymbology)
                                        Case BarCodeSymbology.Codabar
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.CodabarGenerator
                                        Case BarCodeSymbology.Code11
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Code11Generator
                                        Case BarCodeSymbology.Code128
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Code128Generator
                                        Case BarCodeSymbology.Code39
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Code39Generator
                                        Case BarCodeSymbology.Code39Extended
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Code39ExtendedGenerator
                                        Case BarCodeSymbology.Code93
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Code93Generator
                                        Case BarCodeSymbology.Code93Extended
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Code93ExtendedGenerator
                                        Case BarCodeSymbology.CodeMSI
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.CodeMSIGenerator
                                        Case BarCodeSymbology.DataBar
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.DataBarGenerator
                                        Case BarCodeSymbology.DataMatrix
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.DataMatrixGenerator
                                        Case BarCodeSymbology.DataMatrixGS1
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.DataMatrixGS1Generator
                                        Case BarCodeSymbology.EAN128
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.EAN128Generator
                                        Case BarCodeSymbology.EAN13
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.EAN13Generator
                                        Case BarCodeSymbology.EAN8
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.EAN8Generator
                                        Case BarCodeSymbology.Industrial2of5
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Industrial2of5Generator
                                        Case BarCodeSymbology.IntelligentMail
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.IntelligentMailGenerator
                                        Case BarCodeSymbology.IntelligentMailPackage
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.IntelligentMailPackageGenerator
                                        Case BarCodeSymbology.Interleaved2of5
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Interleaved2of5Generator
                                        Case BarCodeSymbology.ITF14
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.ITF14Generator
                                        Case BarCodeSymbology.Matrix2of5
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.Matrix2of5Generator
                                        Case BarCodeSymbology.PDF417
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.PDF417Generator
                                        Case BarCodeSymbology.PostNet
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.PostNetGenerator
                                        Case BarCodeSymbology.QRCode
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.QRCodeGenerator
                                        Case BarCodeSymbology.UPCA
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.UPCAGenerator
                                        Case BarCodeSymbology.UPCE0
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.UPCE0Generator
                                        Case BarCodeSymbology.UPCE1
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.UPCE1Generator
                                        Case BarCodeSymbology.UPCSupplemental2
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.UPCSupplemental2Generator
                                        Case BarCodeSymbology.UPCSupplemental5
                                            CodiceBarre.Symbology = New DevExpress.XtraPrinting.BarCode.UPCSupplemental5Generator
                                    End Select
                                    CodiceBarre.Text = imgT
                                    If imgT = "" Then
                                        ImmagineBianca(Testo, oImage)
                                    Else
                                        Dim TipoI As TXTextControl.ImageInsertionMode = oImage.InsertionMode
                                        Dim XT, YT, PT As Integer
                                        Dim bm As New Bitmap(CodiceBarre.Width, CodiceBarre.Height)
                                        CodiceBarre.DrawToBitmap(bm, CodiceBarre.ClientRectangle)
                                        XT = oImage.Location.X
                                        YT = oImage.Location.Y
                                        PT = oImage.TextPosition
                                        Testo.Images.Remove(oImage)
                                        Dim imgaa As New TXTextControl.Image(bm)
                                        If TipoI = TXTextControl.ImageInsertionMode.AsCharacter Then
                                            Testo.Images.Add(imgaa, PT)
                                        Else
                                            Testo.Images.Add(imgaa, New Point(XT, YT), TipoI)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Removes every field whose name does not start with "<": filled fields (their name
            ' now empty), "$" fields and non-JSON names. Each removal restarts the scan because
            ' the collection changes, and the loop ends when a pass finds none.
            Dim ContinuoCampo As Boolean = True
            While ContinuoCampo
                ContinuoCampo = False
                For ii As Integer = 0 To Testo.TextFields.Count - 1
                    Dim CampoDaRimuovere As TextField = Testo.TextFields(ii)
                    If Mid(CampoDaRimuovere.Name, 1, 1) <> "<" Then
                        Testo.TextFields.Remove(CampoDaRimuovere, True)
                        ContinuoCampo = True
                        Exit For
                    End If
                Next
            End While
        Catch ex As Exception
            ' The failing field's name is added to the message so the template entry can be
            ' traced.
            errore.CodiceErrore = "E164"
            If Not IsNothing(TestoCampo) Then
                errore.MessaggioErrore = ex.Message & " (" & TestoCampo.Name & ")"
            Else
                errore.MessaggioErrore = ex.Message
            End If

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the value for an image column. For a "thumb_X" column, when both X and thumb_X exist
    ''' and X holds file JSON, the file is fetched by "gguidfile". When the file is missing and
    ''' Sistema is on the cloud, it may be downloaded, stored locally with InserisciFile and
    ''' returned. Any other column, or a blank X, returns the stored column value. Exceptions give
    ''' Nothing with E164A.
    ''' </summary>
    Public Function RecuperaImmagine(RigaDati As DataRow, Nometabella As String, NomeCampo As String, ByRef errore As CPocketSell.CErrore) As Object
        errore.Reset()
        Try
            If Mid(NomeCampo, 1, 6) = "thumb_" Then
                Dim NomeCampoOriginale As String = Mid(NomeCampo, 7)
                If RigaDati.Table.Columns.Contains(NomeCampoOriginale) And RigaDati.Table.Columns.Contains(NomeCampo) Then
                    If MMain.NT.CheckStringDBNull(RigaDati.Item(NomeCampoOriginale)) <> "" Then
                        Dim ImpostazioniImmagine As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(RigaDati.Item(NomeCampoOriginale))
                        If Not IsNothing(ImpostazioniImmagine) Then
                            Dim imgT As Byte() = MMain.DB.RecuperaFile(SistemaLocale, "", ImpostazioniImmagine("gguidfile"))
                            If IsNothing(imgT) Then
                                ' Off the cloud, a missing file returns Nothing, so the blank
                                ' picture is shown instead of the stored thumb_ bytes.
                                If SistemaLocale.Cloud Then
                                    'Messaggio per sapere se l'immagine va scaricata!
                                    If ScaricaImmagine = 0 Then
                                        ' The user is asked only once per instance. Answering No
                                        ' sets 2, and from then on missing cloud images return
                                        ' Nothing without asking.
                                        Dim risposta As FMessaggio.TipoMessaggio
                                        risposta = MMain.NT.CBOX(MMain.NT.TR(""), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda)
                                        If risposta = FMessaggio.TipoMessaggio.No Then
                                            ScaricaImmagine = 2
                                        Else
                                            ScaricaImmagine = 1
                                        End If
                                    End If
                                    If ScaricaImmagine <> 1 Then Return Nothing
                                    Dim S As New CSincro
                                    imgT = S.ScaricaFile(MMain.NT.AccountMCP(MMain.NT.AccountAttuale), SistemaLocale, Nometabella, ImpostazioniImmagine("gguidfile").ToString, False, errore)
                                    ' When the download fails with an error code other than E000,
                                    ' the stored thumb_ column value is returned instead.
                                    If IsNothing(imgT) And errore.CodiceErrore <> "E000" Then
                                        Return RigaDati(NomeCampo)
                                    End If
                                    Dim IMGT1 As Drawing.Image = Drawing.Image.FromStream(New IO.MemoryStream(imgT))
                                    MMain.DB.InserisciFile(MMain.NT.Sistema, Nometabella, ImpostazioniImmagine("gguidfile").ToString, ImpostazioniImmagine("nomefile").ToString, IMGT1, CDati.CTEMPFile.TipoFile.Immagine, errore)
                                    'avendolo scaricato l'immagine lo carico direttamente in memoria
                                    Return imgT
                                Else
                                    Return imgT
                                End If
                            Else
                                Return imgT
                            End If
                        Else
                            Return RigaDati(NomeCampo)
                        End If
                    Else
                        Return RigaDati(NomeCampo)
                    End If
                Else
                    Return RigaDati(NomeCampo)
                End If
            Else
                Return RigaDati(NomeCampo)
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E164A"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces an image with the vuoto32 resource, scaled to the frame's computed size, in the
    ''' same place and insertion mode. Unlike data pictures it is scaled to that size itself, not
    ''' twice it, and its scaling is not set.
    ''' </summary>
    Private Sub ImmagineBianca(ByRef Testo As TextControl, ByRef CampoImmagine As TXTextControl.Image)
        Dim ImmagineTOF1 As Drawing.Image = My.Resources.Resources.vuoto32
        Dim HS As Integer = CInt(CampoImmagine.Size.Height / 15 / 100 * CampoImmagine.VerticalScaling)
        Dim WS As Integer = CInt(CampoImmagine.Size.Width / 15 / 100 * CampoImmagine.HorizontalScaling)
        Dim ImmagineTOF As Drawing.Image = MMain.NT.ScalaImmagine(ImmagineTOF1, WS, HS, True)
        Dim NewSize As New System.Drawing.Size(CampoImmagine.Size.Width, CampoImmagine.Size.Height)
        Dim XT, YT, PT As Integer
        XT = CampoImmagine.Location.X
        YT = CampoImmagine.Location.Y
        PT = CampoImmagine.TextPosition
        Dim TipoI As TXTextControl.ImageInsertionMode = CampoImmagine.InsertionMode
        Testo.Images.Remove(CampoImmagine)
        Dim imgaa As New TXTextControl.Image(ImmagineTOF)
        If TipoI = TXTextControl.ImageInsertionMode.AsCharacter Then
            Testo.Images.Add(imgaa, PT)
        Else
            Testo.Images.Add(imgaa, New Point(XT, YT), TipoI)
        End If
    End Sub

    ''' <summary>
    ''' Copies the non-deleted rows of Tabella into the print table NomeTabella on CNPRINTER. Each
    ''' row is inserted with key and audit columns, gguidp = GGUIDP, tap = TAP and ind = its 1-based
    ''' position among non-deleted rows. The other columns follow as UPDATEs keyed by the row's
    ''' gguid, in batches of 51 fields as for the main row. Returns False with errore set at the
    ''' first failing statement, and E165 on an exception.
    ''' </summary>
    Public Function SalvaTabellaAggiuntiva(Sistema As CSistema, Tabella As DataTable, NomeTabella As String, GGUIDP As String, TAP As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim SQL As String = ""
            Dim GGUID As String = ""
            Dim EseguiComando As Boolean = False
            Dim IndiceRiga As Integer = 0
            For Each rigaTabella As DataRow In Tabella.Rows
                If rigaTabella.RowState = DataRowState.Deleted Then Continue For

                IndiceRiga += 1
                ' A row keeps its gguid unless it is empty or exactly 6 characters long; then a
                ' new Guid is used, and it is not written back to Tabella.
                If rigaTabella.Item("gguid") = "" Or Len(rigaTabella.Item("gguid")) = 6 Then
                    Dim NuovoGuid As Guid = Guid.NewGuid
                    GGUID = NuovoGuid.ToString
                Else
                    GGUID = rigaTabella.Item("gguid")
                End If
                If Not EseguiSQL("INSERT INTO " & NomeTabella & "(gguid,gguidp,tap,tid,ut,ind,dsp,dsc,dsq1,dsq2,utc,tidc) VALUES ('" & GGUID & "','" & GGUIDP & "','" & TAP & "'," & MMain.NT.NTID & ",'" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "'," & IndiceRiga.ToString & ",'','',0,0,'" & MMain.NT.CONVAP(Sistema.NomeUtente) & "'," & MMain.NT.NTID & ")", errore) Then Return False
                SQL = "UPDATE " & NomeTabella & " SET "
                EseguiComando = False
                Dim nci As Integer = 0
                For Each colonnadati As DataColumn In Tabella.Columns
                    ' gguid, gguidp, tid, ut, ind and tap are already set by the INSERT, and "NN"
                    ' and "CC" are never copied.
                    If colonnadati.ColumnName <> "gguid" And colonnadati.ColumnName <> "NN" And colonnadati.ColumnName <> "CC" And colonnadati.ColumnName <> "gguidp" And colonnadati.ColumnName <> "tid" And colonnadati.ColumnName <> "ut" And colonnadati.ColumnName <> "ind" And colonnadati.ColumnName <> "tap" Then
                        EseguiComando = True
                        Select Case colonnadati.DataType.ToString
                            Case "System.String"
                                ' Strings are quoted with single quotes doubled, so l'uno is
                                ' written as 'l''uno'.
                                SQL &= " [" & colonnadati.ColumnName & "]='" & Replace(rigaTabella.Item(colonnadati.ColumnName), "'", "''") & "',"
                            Case "System.Double", "System.Int32", "System.Single"
                                ' A DBNull in a numeric column is set to 0 in the source row
                                ' itself before writing, so the caller's table changes. The text
                                ' form has its commas replaced by dots, so 12,5 becomes 12.5.
                                If IsDBNull(rigaTabella.Item(colonnadati.ColumnName)) Then
                                    rigaTabella.Item(colonnadati.ColumnName) = 0
                                End If
                                SQL &= " [" & colonnadati.ColumnName & "]=" & Replace(rigaTabella.Item(colonnadati.ColumnName).ToString, ",", ".") & ","
                            Case "System.Boolean"
                                SQL &= " [" & colonnadati.ColumnName & "]=" & MMain.NT.CONVBO(rigaTabella.Item(colonnadati.ColumnName)) & ","
                            Case "System.DateTime"
                                If Not IsDBNull(rigaTabella.Item(colonnadati.ColumnName)) Then
                                    SQL &= " [" & colonnadati.ColumnName & "]='" & Format(CDate(rigaTabella.Item(colonnadati.ColumnName)), "yyyy-MM-dd HH:mm:ss") & "',"
                                Else
                                    SQL &= " [" & colonnadati.ColumnName & "]=NULL,"
                                End If
                            ' Byte[] columns are written only when named "thumb_X". The file named
                            ' by X's JSON is fetched and written with a parameter; when no file is
                            ' found, the bytes already in the row are written. These columns add
                            ' nothing to the UPDATE text.
                            Case "System.Byte[]"
                                '2015 07 28 Procedura per contornare l'errore nella scrittura delle immagini
                                If Mid(colonnadati.ColumnName, 1, 6) = "thumb_" Then
                                    Dim NomeCampoOriginale As String = Mid(colonnadati.ColumnName, 7)
                                    Dim ImpostazioniImmagine1 As String = rigaTabella.Item(NomeCampoOriginale)
                                    If ImpostazioniImmagine1 <> "" Then
                                        Dim ImpostazioniImmagine As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(ImpostazioniImmagine1)
                                        If Not IsNothing(ImpostazioniImmagine) Then
                                            Dim gguidIMG As String = ImpostazioniImmagine("gguidfile").ToString
                                            Dim imgT As Byte() = MMain.DB.RecuperaFile(Sistema, NomeTabella, gguidIMG)
                                            If Not IsNothing(imgT) Then
                                                Dim sqlImmagine As String = "UPDATE " & NomeTabella & " SET thumb_" & NomeCampoOriginale & "=@immagine WHERE GGUID='" & GGUID & "'"
                                                Dim cmdImmagine As New OleDbCommand(sqlImmagine, MMain.NT.CNPRINTER)
                                                Dim prmImmagine As New OleDbParameter("@immagine", SqlDbType.Image)
                                                prmImmagine.Value = imgT
                                                cmdImmagine.Parameters.Add(prmImmagine)
                                                cmdImmagine.ExecuteNonQuery()
                                            Else
                                                If Not IsDBNull(rigaTabella.Item(colonnadati.ColumnName)) Then
                                                    Dim b As Byte() = CType(rigaTabella.Item(colonnadati.ColumnName), Byte())
                                                    Dim sqlImmagine As String = "UPDATE " & NomeTabella & " SET thumb_" & NomeCampoOriginale & "=@immagine WHERE GGUID='" & GGUID & "'"
                                                    Dim cmdImmagine As New OleDbCommand(sqlImmagine, MMain.NT.CNPRINTER)
                                                    Dim prmImmagine As New OleDbParameter("@immagine", SqlDbType.Image)
                                                    prmImmagine.Value = b
                                                    cmdImmagine.Parameters.Add(prmImmagine)
                                                    cmdImmagine.ExecuteNonQuery()
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            ' Other types show a message and are skipped; the rest of the row is
                            ' still written.
                            Case Else
                                MMain.NT.CBOX("Tipo di dati " & colonnadati.DataType.ToString & " non gestito! (SalvaTabellaAggiuntiva)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                        End Select
                        nci += 1
                    End If
                    ' The batch check runs for every column, copied or skipped, but nci grows only
                    ' for copied columns, so a statement is sent after its 51st copied column.
                    If nci > 50 And EseguiComando Then
                        SQL = Mid(SQL, 1, Len(SQL) - 1) & " WHERE " & "gguid='" & GGUID & "'"
                        If Not EseguiSQL(SQL, errore) Then Return False
                        nci = 0
                        EseguiComando = False
                        SQL = "UPDATE " & NomeTabella & " SET "
                    End If
                Next
                If EseguiComando Then
                    SQL = Mid(SQL, 1, Len(SQL) - 1) & " WHERE " & "gguid='" & GGUID & "'"
                    If Not EseguiSQL(SQL, errore) Then Return False
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E165"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Prints a stored record by print gguid: it loads the template from so_prints (eli = 0) and
    ''' passes it to the overload that takes the template, table name and record gguid. A missing
    ''' print returns Nothing with only MessaggioErrore set; exceptions give E306.
    ''' </summary>
    Public Function Stampa(Sistema As CSistema, GGUIDStampa As String, NomeTabella As String, GGUIDRiferimento As String, ByRef ParametriStampa As Dictionary(Of String, Object), TestStampa As Boolean, ByRef errore As CPocketSell.CErrore, Optional NumeroPagina As Boolean = True) As TextControl
        Try
            SistemaLocale = Sistema
            CaricaValute(Sistema)
            Dim dtStampa As DataTable = Sistema.Tabella("SELECT * FROM so_prints WHERE eli =0 and gguid='" & GGUIDStampa & "'")
            If dtStampa.Rows.Count = 0 Then
                errore.MessaggioErrore = "Impossibile trovare la stampa richiesta!"
                Return Nothing
            End If
            Dim TemplateStampa As Dictionary(Of String, Object)
            TemplateStampa = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(dtStampa.Rows(0).Item("printwindows"))
            Return Stampa(Sistema, TemplateStampa, NomeTabella, GGUIDRiferimento, ParametriStampa, TestStampa, errore, NumeroPagina)
        Catch ex As Exception
            errore.CodiceErrore = "E306"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prints from a template alone, with no reference record. For each "copy" = 1 source it
    ''' creates a print table, plus tables for its "additionals_tables" and "extractions". It copies
    ''' the source SQL's rows without placeholder substitution, then for each copied row copies its
    ''' child rows, selected by gguidp. Generation runs with an empty table name and gguid, so
    ''' "[gguid]"-style placeholders become empty text. Exceptions give E166A.
    ''' </summary>
    Public Function Stampa(Sistema As CSistema, TemplateStampa As Dictionary(Of String, Object), ByRef ParametriStampa As Dictionary(Of String, Object), TestStampa As Boolean, ByRef errore As CPocketSell.CErrore) As TextControl
        SistemaLocale = Sistema
        Dim TestoBase As TextControl = MMain.FM.TFinale
        TestoBase.ResetContents()
        Dim Elaborate As New List(Of String)
        errore.Reset()
        Dim oStringhesql As Newtonsoft.Json.Linq.JObject

        Try
            CaricaValute(Sistema)
            'Crea le tabelle dove copiare se stesso delle tabelle di base dello stringhesql templatestampa
            For Each oStringhesql In TemplateStampa("stringhesql")
                ' Each print table is created once and tracked in Elaborate by its lowercase name.
                If oStringhesql.Item("copy").ToObject(Of Integer) = 1 And Not Elaborate.Contains(LCase(oStringhesql.Item("tablename").ToString)) Then
                    If Not CreaTabellaStampa(Sistema, oStringhesql.Item("tablename").ToString, errore) Then Return Nothing
                    Elaborate.Add(LCase(oStringhesql.Item("tablename").ToString))
                    Dim CTD As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(Sistema, oStringhesql.Item("tablename").ToString)
                    If CTD.Parametri.ContainsKey("additionals_tables") Then
                        Dim OO As Newtonsoft.Json.Linq.JArray
                        OO = CTD.Parametri("additionals_tables")
                        For Each oTAT As Newtonsoft.Json.Linq.JValue In OO
                            If Not Elaborate.Contains(oTAT.ToString) Then
                                If Not CreaTabellaStampa(Sistema, oTAT.ToString, errore) Then Return Nothing
                                Elaborate.Add(oTAT.ToString)
                            End If

                        Next
                    End If
                    'Tabelle di estrazione
                    If CTD.Parametri.ContainsKey("extractions") Then
                        For Each oExtraction As Newtonsoft.Json.Linq.JObject In CTD.Parametri("extractions")
                            If Not Elaborate.Contains(oExtraction.Item("TO").ToString) Then
                                If Not CreaTabellaStampa(Sistema, oExtraction.Item("TO").ToString, errore) Then Return Nothing
                                Elaborate.Add(LCase(oExtraction.Item("TO").ToString))
                            End If
                        Next
                    End If
                End If
            Next
            'Ciclo per caricare la stringhesql delle tabelle di base
            For Each oStringhesql In TemplateStampa("stringhesql")
                If oStringhesql.Item("copy").ToObject(Of Integer) = 1 Then
                    Dim dtTemp As DataTable = Sistema.Tabella(oStringhesql.Item("stringasql").ToString)
                    ' A source with no rows copies nothing, and its child tables are not copied
                    ' either.
                    If dtTemp.Rows.Count > 0 Then
                        If Not SalvaTabellaAggiuntiva(Sistema, dtTemp, oStringhesql.Item("tablename").ToString, "", "", errore) Then Return Nothing
                        Dim CTD As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(Sistema, oStringhesql.Item("tablename").ToString)

                        If CTD.Parametri.ContainsKey("additionals_tables") Then
                            Dim OO As Newtonsoft.Json.Linq.JArray = CTD.Parametri("additionals_tables")
                            For Each oTAT As Newtonsoft.Json.Linq.JValue In OO
                                If Elaborate.Contains(oTAT.ToString) Then
                                    'Devo caricare le tabelle aggiuntive nella tabella di stampa
                                    For Each rDD As DataRow In dtTemp.Rows
                                        ' Child rows are read on the Sistema side by the parent
                                        ' row's gguid and saved with that gguid as gguidp and the
                                        ' source's table name as tap.
                                        Dim dtTab As DataTable = Sistema.Tabella("SELECT * FROM " & oTAT.ToString & " WHERE gguidp='" & rDD.Item("gguid") & "'")
                                        If Not SalvaTabellaAggiuntiva(Sistema, dtTab, oTAT.ToString, rDD.Item("gguid"), oStringhesql.Item("tablename").ToString, errore) Then Return Nothing
                                    Next
                                End If
                            Next
                        End If
                        'Estrazioni devono essere caricate nella stampa
                        If CTD.Parametri.ContainsKey("extractions") Then
                            For Each oExtraction As Newtonsoft.Json.Linq.JObject In CTD.Parametri("extractions")
                                If Elaborate.Contains(oExtraction.Item("TO").ToString) Then
                                    'Devo caricare le tabelle di estrazione nella tabella di stampa
                                    For Each rDD As DataRow In dtTemp.Rows
                                        Dim dtTab As DataTable = Sistema.Tabella("SELECT * FROM " & oExtraction.Item("TO").ToString & " WHERE gguidp='" & rDD.Item("gguid") & "'")
                                        If Not SalvaTabellaAggiuntiva(Sistema, dtTab, oExtraction.Item("TO").ToString, rDD.Item("gguid"), oStringhesql.Item("tablename").ToString, errore) Then Return Nothing
                                    Next
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            If Not TemplateStampa.ContainsKey("larghezzapaginae") Then
                TestoBase = GeneraStampa(Sistema, TemplateStampa, "", "", ParametriStampa, TestStampa, errore, True)
            Else
                TestoBase = GeneraEtichetta(Sistema, TemplateStampa, "", "", ParametriStampa, TestStampa, errore)
            End If
            Return TestoBase
        Catch ex As Exception
            errore.CodiceErrore = "E166A"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prints a stored record. The row of NomeTabella with gguid GGUIDRiferimento is copied to a
    ''' rebuilt print table, followed by its "additionals_tables" rows ordered by IND and its
    ''' "extractions" rows, both selected by gguidp. The "copy" = 1 template sources not already
    ''' created come next, with placeholders filled from the record. TFinale is cleared with zero
    ''' margins first. Returns the generator's result, or Nothing with errore set (E166 on an
    ''' exception).
    ''' </summary>
    Public Function Stampa(Sistema As CSistema, TemplateStampa As Dictionary(Of String, Object), NomeTabella As String, GGUIDRiferimento As String, ByRef ParametriStampa As Dictionary(Of String, Object), TestStampa As Boolean, ByRef errore As CPocketSell.CErrore, Optional NumeroPagina As Boolean = True) As TextControl
        SistemaLocale = Sistema

        MMain.FM.TFinale.Clear()
        MMain.FM.TFinale.PageMargins.Top = 0
        MMain.FM.TFinale.PageMargins.Left = 0
        MMain.FM.TFinale.PageMargins.Bottom = 0
        MMain.FM.TFinale.PageMargins.Right = 0

        MMain.FM.TFinale.ResetContents()
        Dim TestoBase As TextControl = MMain.FM.TFinale
        errore.Reset()
        Try
            CaricaValute(Sistema)
            'Estraggo il DataTable del record richiesto
            Dim TabellaTemp As DataTable = Sistema.Tabella("SELECT * FROM " & NomeTabella & " WHERE gguid='" & GGUIDRiferimento & "'")

            Dim CTD As CDati.CTabellaDB = MMain.DB.CreaCTabellaDB(Sistema, NomeTabella)
            Dim Elaborate As New List(Of String)
            If Not CreaTabellaStampa(Sistema, NomeTabella, errore) Then Return Nothing
            Elaborate.Add(LCase(NomeTabella))
            If CTD.Parametri.ContainsKey("additionals_tables") Then
                Dim OO As Newtonsoft.Json.Linq.JArray
                OO = CTD.Parametri("additionals_tables")
                For Each oTAT As Newtonsoft.Json.Linq.JValue In OO
                    If Not Elaborate.Contains(oTAT.ToString) Then
                        If Not CreaTabellaStampa(Sistema, oTAT.ToString, errore) Then Return Nothing
                        Elaborate.Add(oTAT.ToString)
                    End If
                Next
            End If
            'Tabelle di estrazione
            If CTD.Parametri.ContainsKey("extractions") Then
                For Each oExtraction As Newtonsoft.Json.Linq.JObject In CTD.Parametri("extractions")
                    If Not Elaborate.Contains(oExtraction.Item("TO").ToString) Then
                        If Not CreaTabellaStampa(Sistema, oExtraction.Item("TO").ToString, errore) Then Return Nothing
                        Elaborate.Add(LCase(oExtraction.Item("TO").ToString))
                    End If
                Next
            End If
            Dim DatoRiferimento As DataTable = Sistema.Tabella("SELECT * FROM " & NomeTabella & " WHERE gguid='" & GGUIDRiferimento & "'")
            Dim TabelleGiaScritte As New List(Of String)
            ' A missing record leaves the main and child print tables empty, but the template
            ' sources are still copied and generation still runs.
            If DatoRiferimento.Rows.Count > 0 Then
                'Trasferisco la tabella principale
                If Elaborate.Contains(NomeTabella) Then
                    ' Elaborate holds the lowercased name and Contains compares exactly, so the
                    ' main row is copied only when NomeTabella is passed in lowercase.
                    If Not SalvaTabellaAggiuntiva(Sistema, DatoRiferimento, NomeTabella, "", "", errore) Then Return Nothing
                End If
                If CTD.Parametri.ContainsKey("additionals_tables") Then
                    Dim OO As Newtonsoft.Json.Linq.JArray
                    OO = CTD.Parametri("additionals_tables")
                    For Each oTAT As Newtonsoft.Json.Linq.JValue In OO
                        ' TabelleGiaScritte keeps a table listed both as an additional table and
                        ' as an extraction target from being copied twice.
                        If Elaborate.Contains(oTAT.ToString) And Not TabelleGiaScritte.Contains(oTAT.ToString) Then
                            Dim DatoRiferimentoE As DataTable = Sistema.Tabella("SELECT * FROM " & oTAT.ToString & " WHERE gguidp='" & GGUIDRiferimento & "' ORDER BY IND")
                            If Not SalvaTabellaAggiuntiva(Sistema, DatoRiferimentoE, oTAT.ToString, GGUIDRiferimento, NomeTabella, errore) Then Return Nothing
                            TabelleGiaScritte.Add(oTAT.ToString)
                        End If
                    Next
                End If
                'Tabelle di estrazione
                If CTD.Parametri.ContainsKey("extractions") Then
                    For Each oExtraction As Newtonsoft.Json.Linq.JObject In CTD.Parametri("extractions")
                        If Elaborate.Contains(oExtraction.Item("TO").ToString) And Not TabelleGiaScritte.Contains(oExtraction.Item("TO").ToString) Then
                            Dim DatoRiferimentoE As DataTable = Sistema.Tabella("SELECT * FROM " & oExtraction.Item("TO").ToString & " WHERE gguidp='" & GGUIDRiferimento & "'")
                            If Not SalvaTabellaAggiuntiva(Sistema, DatoRiferimentoE, oExtraction.Item("TO").ToString, GGUIDRiferimento, NomeTabella, errore) Then Return Nothing
                            TabelleGiaScritte.Add(oExtraction.Item("TO").ToString)
                        End If
                    Next
                End If
            End If
            'Vado a scrivere le tabelle aggiuntive delle stringhesql dalla principale in poi
            For Each oStringhesql As Newtonsoft.Json.Linq.JObject In TemplateStampa("stringhesql")
                If Not Elaborate.Contains(LCase(oStringhesql.Item("tablename").ToString)) Then
                    'Se la copia è automatica crea e riempi la tabella di stampa
                    If oStringhesql.Item("copy").ToObject(Of Integer) = 1 Then
                        If Not CreaTabellaStampa(Sistema, oStringhesql.Item("tablename").ToString, errore) Then Return Nothing
                        Dim StringaSQL As String = oStringhesql.Item("stringasql").ToString
                        'Elaboro la condizione per sostituire il gguidp
                        If TabellaTemp.Rows.Count > 0 Then
                            ' Placeholders are replaced from the first row of TabellaTemp, the
                            ' record read at the start, with single quotes doubled; after one pass
                            ' none remain, so later rows change nothing. With no record, the SQL
                            ' runs with its placeholders unchanged.
                            For Each rDatoRiferimento As DataRow In TabellaTemp.Rows
                                If rDatoRiferimento.RowState = DataRowState.Deleted Then Continue For
                                Dim ListaCondizioni As List(Of String) = MMain.NT.EstraiListaCondizioni(StringaSQL)
                                For Each Condizione As String In ListaCondizioni
                                    StringaSQL = Replace(StringaSQL, Condizione, Replace(TabellaTemp.Rows(0).Item(MMain.NT.NPAR(Condizione)), "'", "''", 1, -1, CompareMethod.Binary), 1, -1, CompareMethod.Binary)
                                Next
                            Next
                        End If
                        Dim dtTemp As DataTable = Sistema.Tabella(StringaSQL)
                        If Not SalvaTabellaAggiuntiva(Sistema, dtTemp, oStringhesql.Item("tablename").ToString, GGUIDRiferimento, NomeTabella, errore) Then Return Nothing
                    End If
                End If
            Next
            If Not TemplateStampa.ContainsKey("larghezzapaginae") Then
                TestoBase = GeneraStampa(Sistema, TemplateStampa, NomeTabella, GGUIDRiferimento, ParametriStampa, TestStampa, errore, NumeroPagina)
            Else
                TestoBase = GeneraEtichetta(Sistema, TemplateStampa, NomeTabella, GGUIDRiferimento, ParametriStampa, TestStampa, errore)
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E166"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
        Return TestoBase
    End Function

    ''' <summary>
    ''' One report band: TestoBase holds the template loaded from "blocchi", TestoElaborato the
    ''' filled copy that AggiungiBlocco appends, and Altezza the measured height used by every
    ''' page-fit test, with 144 added for the two footers.
    ''' </summary>
    Private Class CBLoccoStampa
        Public TestoBase As TextControl
        Public TestoElaborato As TextControl
        Public Altezza As Long = 0
    End Class
End Class
