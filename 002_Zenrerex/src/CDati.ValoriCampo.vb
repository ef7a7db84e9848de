' Decides whether a required value counts as filled in and what default a new field or row cell
' gets, builds display titles from a "list_layout" template, adds standard bookkeeping columns to
' a DataTable, and checks the database schema for tables and columns. Field checks and defaults
' are chosen by the TipoCampo of a field, while row checks and defaults are chosen by the .NET
' type of a DataColumn. Titles come from the "title" text in the table's parameters, where each
' placeholder found by NT.EstraiListaCondizioni is replaced with a field value. The schema checks
' use Sistema.CN as it is and return False when it is closed.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.OleDb

Partial Friend Class CDati

#Region "Funzioni private"

    ''' <summary>
    ''' Returns False when a required field counts as empty for its type. Text-like types are empty
    ''' on DBNull or "". Numeric types are also empty when the text is "0", so a required number
    ''' equal to zero fails. Check always passes because False is a real answer. Data only rejects
    ''' Nothing and DBNull. An unlisted type shows an error box and then falls through to True, so
    ''' it never blocks the caller.
    ''' </summary>
    Public Function ObbligatorioCompilatoCampo(Campo As CCampoControllo) As Boolean

        Select Case Campo.TipoCampo
            Case TipoCampo.Pulsante
                If IsDBNull(Campo.ValoreCampo) Then Return False
                If Campo.ValoreCampo = "" Then Return False
            Case TipoCampo.Testo,
                 TipoCampo.Nota,
                 TipoCampo.Immagine,
                 TipoCampo.Separatore,
                 TipoCampo.Elenco,
                 TipoCampo.Email,
                 TipoCampo.ContatoreGlobale,
                 TipoCampo.SottoTabella,
                 TipoCampo.StatoDocumento,
                 TipoCampo.Albero,
                 TipoCampo.PosizioneGeografica,
                 TipoCampo.Link,
                 TipoCampo.Telefono,
                 TipoCampo.ElencoStati,
                 TipoCampo.File,
                 TipoCampo.RipartitoreValore,
                 TipoCampo.Firma,
                 TipoCampo.ElencoCheck,
                 TipoCampo.ElencoUtenti
                If IsDBNull(Campo.ValoreCampo) Then Return False
                If Campo.ValoreCampo = "" Then Return False
            Case TipoCampo.Check
                Return True
            Case TipoCampo.Percentuale,
                 TipoCampo.Valuta,
                 TipoCampo.Colore,
                 TipoCampo.NumeroIntero,
                 TipoCampo.NumeroVirgola,
                 TipoCampo.NumeroInteroBIG
                If IsDBNull(Campo.ValoreCampo) Then Return False
                ' Compares the text form, so 0 gives "0" and is empty, while 0.5 passes. A Colore
                ' default of -1 gives "-1" and counts as filled.
                If Campo.ValoreCampo.ToString = "0" Or Campo.ValoreCampo.ToString = "" Then Return False
            Case TipoCampo.Data
                If IsNothing(Campo.ValoreCampo) Then Return False
                If IsDBNull(Campo.ValoreCampo) Then Return False
                Return True
            Case Else
                NT.CBOX("Tipo campo " & Campo.TipoCampo.ToString & " non gestito! (ObbligatorioCompilatoCampo)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Same rule as ObbligatorioCompilatoCampo, applied to a DataRow cell and chosen by the full
    ''' name of the column's DataType. DBNull is rejected first for every type. Types not listed,
    ''' such as Int64 or Decimal, show an error box and return True.
    ''' </summary>
    Public Function ObbligatorioCompilatoRiga(Colonna As DataColumn, ValoreCampo As Object) As Boolean

        If IsDBNull(ValoreCampo) Then Return False

        Select Case Colonna.DataType.ToString
            Case "System.String"
                If ValoreCampo.ToString = "" Then Return False
            Case "System.Double",
                 "System.Int32",
                 "System.Single"
                If ValoreCampo.ToString = "0" Or ValoreCampo.ToString = "" Then Return False
            Case "System.Boolean"
                Return True
            Case "System.DateTime"
                If IsDBNull(ValoreCampo) Then Return False
            Case Else
                NT.CBOX("Tipo di dati " & Colonna.DataType.ToString & " non gestito! (ObbligatorioCompilatoRiga)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Value a new row cell starts with. A string column named "gguid" gets a fresh value from
    ''' GGUIDCORTO, and any other string gets "". Numbers start at 0, a Boolean named "NN" starts
    ''' True and any other Boolean starts False. Dates and byte arrays start as DBNull. An unlisted
    ''' type returns Nothing after the error box.
    ''' </summary>
    Public Function ValoreDefaultRiga(Colonna As DataColumn) As Object

        Select Case Colonna.DataType.ToString
            Case "System.String"
                If Colonna.ColumnName = "gguid" Then
                    Return GGUIDCORTO()
                Else
                    Return ""
                End If
            Case "System.Double",
                 "System.Int32",
                 "System.Single"
                Return 0
            Case "System.Boolean"
                If Colonna.ColumnName = "NN" Then Return True
                Return False
            Case "System.DateTime"
                Return DBNull.Value
            Case "System.Byte[]"
                Return DBNull.Value
            Case Else
                NT.CBOX("Tipo di dati " & Colonna.DataType.ToString & " non gestito! (ValoreDefaultRiga)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Default for a field by its TipoCampo. Colore starts at -1 while the other numeric types
    ''' start at 0. Data starts as DBNull, so ObbligatorioCompilatoCampo reports it as not filled.
    ''' An unlisted type returns 0 after the error box.
    ''' </summary>
    Public Function ValoreDefaultCampo(ByVal Tipo As TipoCampo) As Object

        Select Case Tipo
            Case TipoCampo.Pulsante
                Return ""
            Case TipoCampo.Testo,
                 TipoCampo.Nota,
                 TipoCampo.Immagine,
                 TipoCampo.Separatore,
                 TipoCampo.Elenco,
                 TipoCampo.Email,
                 TipoCampo.ContatoreGlobale,
                 TipoCampo.SottoTabella,
                 TipoCampo.StatoDocumento,
                 TipoCampo.Albero,
                 TipoCampo.PosizioneGeografica,
                 TipoCampo.Link,
                 TipoCampo.Telefono,
                 TipoCampo.ElencoStati,
                 TipoCampo.File,
                 TipoCampo.RipartitoreValore,
                 TipoCampo.Firma,
                 TipoCampo.ElencoCheck,
                 TipoCampo.ElencoUtenti
                Return ""
            Case TipoCampo.Check
                Return False
            Case TipoCampo.Percentuale,
                 TipoCampo.Valuta,
                 TipoCampo.NumeroIntero,
                 TipoCampo.NumeroVirgola,
                 TipoCampo.NumeroInteroBIG
                Return 0
            Case TipoCampo.Colore
                Return -1
            Case TipoCampo.Data
                Return DBNull.Value
            Case Else
                NT.CBOX("Tipo campo " & Tipo.ToString & " non gestito! (ValoreDefaultCampo)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' Title for an open detail, using the current values in Dettaglio.ElencoCampi. Without a
    ''' list_layout parameter, the title is the translated "CARD" followed by the table label. A
    ''' placeholder is replaced only when its name is both in ListaCampi and in ElencoCampi; any
    ''' other placeholder stays in the text unchanged.
    ''' </summary>
    Public Function CreaTitolo(Sistema As CSistema, Dettaglio As IDettaglio) As String

        If Not Dettaglio.TabellaDB.Parametri.ContainsKey("list_layout") Then Return NT.TR("CARD") & " " & Dettaglio.TabellaDB.EtichettaTabella

        Dim out As String = ""

        ' The parameter is read as a JObject, and its "title" property is taken as the template
        ' text.
        out = CType(Dettaglio.TabellaDB.Parametri("list_layout"), JObject).Item("title").ToString

        ' An empty template falls back to the same title used when list_layout is missing.
        If out = "" Then
            out = NT.TR("CARD") & " " & Dettaglio.TabellaDB.EtichettaTabella
        Else
            Dim lc As List(Of String) = NT.EstraiListaCondizioni(out)
            For Each condizione As String In lc
                Dim c As String = NT.NPAR(condizione)
                If Dettaglio.TabellaDB.ListaCampi.Contains(c) Then
                    If Dettaglio.ElencoCampi.ContainsKey(c) Then
                        ' A placeholder whose field holds DBNull becomes "-". A Data field is
                        ' shown as a short date, and anything else is converted to String.
                        If IsDBNull(Dettaglio.ElencoCampi(c).ValoreCampo) Then
                            out = Replace(out, condizione, "-")
                        Else
                            If Dettaglio.ElencoCampi(c).TipoCampo = TipoCampo.Data Then
                                out = Replace(out, condizione, CDate(Dettaglio.ElencoCampi(c).ValoreCampo).ToShortDateString)
                            Else
                                out = Replace(out, condizione, CType(Dettaglio.ElencoCampi(c).ValoreCampo, String))
                            End If
                        End If
                    End If
                End If
            Next
        End If

        Return out

    End Function

    ''' <summary>
    ''' Title for a plain DataRow of the named table. A new CTabellaDB is built on every call.
    ''' Unlike the Dettaglio overload, a missing list_layout gives only the table label with no
    ''' "CARD" prefix, and an empty template is not replaced. A placeholder is replaced only when
    ''' the row has a column with that name.
    ''' </summary>
    Public Function CreaTitolo(Sistema As CSistema, NomeTabella As String, Riga As DataRow) As String

        Dim TabellaDB As CTabellaDB = CreaCTabellaDB(Sistema, NomeTabella)
        If Not TabellaDB.Parametri.ContainsKey("list_layout") Then Return TabellaDB.EtichettaTabella

        Dim out As String = ""
        out = CType(TabellaDB.Parametri("list_layout"), JObject).Item("title").ToString
        Dim lc As List(Of String) = NT.EstraiListaCondizioni(out)
        For Each condizione As String In lc
            Dim c As String = NT.NPAR(condizione)
            If Riga.Table.Columns.Contains(c) Then
                ' Starts from the text NT.CheckStringDBNull gives for the cell. Only non-null Data
                ' fields with a "dtype" style are reformatted below.
                Dim col As String = NT.CheckStringDBNull(Riga(c))
                If TabellaDB.ListaCampi.Contains(c) Then
                    If TabellaDB.Campi(c).TipoCampo = TipoCampo.Data Then
                        If Not IsDBNull(Riga(c)) Then
                            If TabellaDB.Campi(c).Stile.ContainsKey("dtype") Then
                                Dim t As Object = TabellaDB.Campi(c).Stile.Item("dtype")
                                ' "data" or "date" gives a short date, "ora" or "time" gives a
                                ' short time, and "dataora" gives the full ToString. Any other
                                ' dtype keeps the text from NT.CheckStringDBNull.
                                If t = "data" OrElse t = "date" Then
                                    col = CDate(Riga(c)).ToShortDateString
                                ElseIf t = "ora" OrElse t = "time" Then
                                    col = CDate(Riga(c)).ToShortTimeString
                                ElseIf t = "dataora" Then
                                    col = CDate(Riga(c)).ToString
                                End If
                            End If
                        End If
                    End If
                End If
                out = Replace(out, condizione, col)
            End If
        Next

        Return out

    End Function

#End Region

    ''' <summary>
    ''' Makes sure the table has the six bookkeeping columns: gguid (String), ind, CC, arc and eli
    ''' (Int32), and NN (Boolean). A column is added only when missing, so calling this again leaves
    ''' existing columns and their data untouched. Existing rows get "" for gguid, 0 for the
    ''' integers and False for NN. ValoreDefaultRiga instead gives NN True for new rows. Any
    ''' exception is caught and discarded, so columns added before the failure stay in the table.
    ''' </summary>
    Public Sub CreaColonneBase(ByRef Tabella As DataTable)

        Try
            If Not Tabella.Columns.Contains("gguid") Then
                Dim o As New DataColumn
                o.ColumnName = "gguid"
                o.DataType = System.Type.GetType("System.String")
                Tabella.Columns.Add(o)
                For Each riga As DataRow In Tabella.Rows
                    ' Deleted rows are skipped because reading or writing a value on a deleted
                    ' DataRow throws an exception.
                    If Not riga.RowState = DataRowState.Deleted Then
                        riga.Item("gguid") = ""
                    End If
                Next
            End If

            If Not Tabella.Columns.Contains("ind") Then
                Dim o As New DataColumn
                o.ColumnName = "ind"
                o.DataType = System.Type.GetType("System.Int32")
                Tabella.Columns.Add(o)
                For Each riga As DataRow In Tabella.Rows
                    If Not riga.RowState = DataRowState.Deleted Then
                        riga.Item("ind") = 0
                    End If
                Next
            End If

            If Not Tabella.Columns.Contains("NN") Then
                Dim o As New DataColumn
                o.ColumnName = "NN"
                o.DataType = System.Type.GetType("System.Boolean")
                Tabella.Columns.Add(o)
                For Each riga As DataRow In Tabella.Rows
                    If Not riga.RowState = DataRowState.Deleted Then
                        riga.Item("NN") = False
                    End If
                Next
            End If

            If Not Tabella.Columns.Contains("CC") Then
                Dim o As New DataColumn
                o.ColumnName = "CC"
                o.DataType = System.Type.GetType("System.Int32")
                Tabella.Columns.Add(o)
                For Each riga As DataRow In Tabella.Rows
                    If Not riga.RowState = DataRowState.Deleted Then
                        riga.Item("CC") = 0
                    End If
                Next
            End If

            If Not Tabella.Columns.Contains("arc") Then
                Dim o As New DataColumn
                o.ColumnName = "arc"
                o.DataType = System.Type.GetType("System.Int32")
                Tabella.Columns.Add(o)
                For Each riga As DataRow In Tabella.Rows
                    If Not riga.RowState = DataRowState.Deleted Then
                        riga.Item("arc") = 0
                    End If
                Next
            End If
            If Not Tabella.Columns.Contains("eli") Then
                Dim o As New DataColumn
                o.ColumnName = "eli"
                o.DataType = System.Type.GetType("System.Int32")
                Tabella.Columns.Add(o)
                For Each riga As DataRow In Tabella.Rows
                    If Not riga.RowState = DataRowState.Deleted Then
                        riga.Item("eli") = 0
                    End If
                Next
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Looks for a table by name in the OLE DB schema, ignoring case through UCase. The restriction
    ''' array (catalog, schema, table name, table type) limits the rows to entries of type "TABLE",
    ''' so views are not matched. A closed connection returns False instead of being opened.
    ''' </summary>
    Public Function EsisteTabella(NomeTabella As String, Sistema As CSistema) As Boolean

        If Sistema.CN.State = ConnectionState.Closed Then Return False

        Dim Schema As DataTable
        Schema = Sistema.CN.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

        For i As Integer = 0 To Schema.Rows.Count - 1
            If UCase(Schema.Rows(i)("TABLE_NAME").ToString) = UCase(NomeTabella) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Asks the OLE DB Columns schema for the named table through the third restriction and then
    ''' compares each COLUMN_NAME ignoring case. If the table does not exist, the schema has no rows
    ''' and the result is False.
    ''' </summary>
    Public Function EsisteCampo(NomeTabella As String, NomeCampo As String, Sistema As CSistema) As Boolean

        If Sistema.CN.State = ConnectionState.Closed Then Return False

        Dim Schema As DataTable
        Schema = Sistema.CN.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NomeTabella, Nothing})

        For i As Integer = 0 To Schema.Rows.Count - 1
            If UCase(Schema.Rows(i)("COLUMN_NAME").ToString) = UCase(NomeCampo) Then
                Return True
            End If
        Next

        Return False

    End Function

End Class
