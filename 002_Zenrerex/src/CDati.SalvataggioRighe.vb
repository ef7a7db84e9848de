Imports DevExpress.Data.ExpressionEditor
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraExport.Implementation
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.WinExplorer
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraSpreadsheet.Commands
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TXTextControl

Partial Friend Class CDati
    ''' <summary>
    ''' Child rows are selected by their gguidp link and the parent by its own gguid, both with the
    ''' same GGUIDP. The parent's CampoPadre is set to 0 when any child holds 0 in CampoFiglio, and
    ''' to 1 otherwise.
    ''' </summary>
    Public Function ControllaRipartitori(Sistema As CSistema, TabellaPadre As String, CampoPadre As String, TabellaFiglio As String, CampoFiglio As String, GGUIDP As String, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim rp As DataTable
        Dim rd As DataTable

        errore.Reset()
        Try
            rp = Sistema.Tabella("SELECT " + CampoFiglio + " FROM " + TabellaFiglio + " WHERE gguidp='" + Replace(GGUIDP, "'", "''") + "'")
            rd = Sistema.Tabella("SELECT " + CampoPadre + " FROM " + TabellaPadre + " WHERE gguid='" + Replace(GGUIDP, "'", "''") + "'")
            ' A missing parent row means there is nothing to correct, and that counts as success.
            If rd.Rows.Count = 0 Then Return True

            ' Starts at 1 and drops to 0 as soon as one child holds 0. Children 1, 1, 0 give 0,
            ' and no children at all leave 1.
            Dim RipartitoreCorretto As Integer = 1

            For Each R As DataRow In rp.Rows
                ' Rows marked Deleted are skipped in both loops.
                If R.RowState = DataRowState.Deleted Then Continue For
                If R(CampoFiglio) = 0 Then RipartitoreCorretto = 0
            Next

            For Each D As DataRow In rd.Rows
                If D.RowState = DataRowState.Deleted Then Continue For
                ' Only a parent whose value differs is written, so an already consistent parent
                ' triggers neither the UPDATE nor the refresh below.
                If D(CampoPadre) <> RipartitoreCorretto Then
                    Dim SQL As String = "UPDATE " + TabellaPadre + " SET tid=" & NT.NTID & ","
                    SQL += "ut='" + Replace(Sistema.NomeUtente, "'", "''") + "',"
                    SQL += CampoPadre + "=" + RipartitoreCorretto.ToString + " WHERE gguid='" + Replace(GGUIDP, "'", "''") + "'"
                    If Not Sistema.EseguiSQL(SQL, errore, "130") Then Return False

                    ' The refresh of TabellaPadre runs only when FM is not Nothing, and its
                    ' failure makes the whole check return False.
                    If Not IsNothing(FM) Then
                        If Not FM.ForzaAggiornaAnagrafica(TabellaPadre, errore) Then Return False
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception, including one from the two queries, ends in E255 with the exception
            ' text.
            errore.CodiceErrore = "E255"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    Public Function AggiungiRigaVuota(Sistema As CSistema, ByRef Tabella As DataTable, ByRef errore As CPocketSell.CErrore) As DataRow
        Dim R As DataRow
        Dim c As DataColumn

        errore.Reset()
        Try
            ' The new row is filled column by column from ValoreDefaultRiga before it is added to
            ' the table.
            R = Tabella.NewRow
            Dim UTC As Boolean = False
            For Each c In Tabella.Columns
                R(c.ColumnName) = ValoreDefaultRiga(c)
                ' This only records that a uta column exists. It is filled after the loop so that
                ' it replaces the column default.
                If c.ColumnName = "uta" Then UTC = True
            Next
            If UTC Then
                ' Without a Sistema, uta keeps the value from ValoreDefaultRiga.
                If Not IsNothing(Sistema) Then R("uta") = Sistema.IDUtente
            End If
            ' The row is already in Tabella.Rows when it is returned.
            Tabella.Rows.Add(R)
            Return R
        Catch ex As Exception
            errore.CodiceErrore = "E038"
            errore.MessaggioErrore = ex.Message
            ' Callers must check for Nothing, and errore then carries E038.
            Return Nothing
        End Try
    End Function
    'Salva la Riga su database nella tabella originale NomeTabella (se gguid è vuoto fa un INSERT anche vuoto per recuperare il gguid)
    Function SalvaDatiRiga(NomeTabella As String, ByRef Riga As DataRow, Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim T As DataTable
        Dim Inserito As Boolean

        errore.Reset()
        Try
            T = Riga.Table
            Inserito = False
            ' Inserito decides whether the UPDATE runs. A table with an NN column saves only rows
            ' whose NN is True, and a table without one always saves.
            If T.Columns.Contains("NN") Then
                Inserito = Riga("NN")
            Else
                Inserito = True
            End If
            ' An empty gguid, or a six-character one like those from GGUIDCORTO, counts as not yet
            ' stored. A bare row with a new full GUID is inserted, and the UPDATE below fills its
            ' other columns.
            If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                Inserito = True
                Dim gguid As String = Guid.NewGuid.ToString
                If Not Sistema.EseguiSQL("INSERT INTO " + NomeTabella + "(gguid,utc,tidc) VALUES ('" + gguid + "','" + NT.CONVAP(Sistema.NomeUtente) + "'," & NT.NTID & ")", errore, "131") Then Return False
                ' The row takes the new GUID only after the INSERT succeeds, so the WHERE of the
                ' UPDATE finds the inserted row.
                Riga("gguid") = gguid
            End If
            If Inserito Then
                ' tid and ut are set on the row itself, so the loop writes them like any other
                ' column.
                Riga("tid") = NT.NTID()
                Riga("ut") = Sistema.NomeUtente
                Dim SQL As String = "UPDATE " + NomeTabella + " SET "
                For Each c As DataColumn In T.Columns
                    ' gguid is the key of the WHERE, NN and CC are reset after the save, and utc
                    ' and tidc are written only by the INSERT, so none of them enter the SET list.
                    If c.ColumnName <> "gguid" And c.ColumnName <> "NN" And c.ColumnName <> "CC" And c.ColumnName <> "utc" And c.ColumnName <> "tidc" Then
                        Select Case c.DataType.ToString
                            Case "System.String"
                                ' A DBNull string is written back to the row as "" before quoting,
                                ' so row and database hold the same value.
                                If IsDBNull(Riga(c.ColumnName)) Then Riga(c.ColumnName) = ""
                                SQL += " [" + c.ColumnName + "]='" + Replace(Riga(c.ColumnName), "'", "''") + "',"
                            Case "System.Double", "System.Int32", "System.Single"
                                If IsDBNull(Riga(c.ColumnName)) Then Riga(c.ColumnName) = 0
                                ' Commas become dots so that a decimal-comma culture still gives
                                ' SQL numbers. 3,5 is written as 3.5.
                                SQL += " [" + c.ColumnName + "]=" + Replace(Riga(c.ColumnName).ToString, ",", ".") + ","
                            Case "System.Boolean"
                                If IsDBNull(Riga(c.ColumnName)) Then Riga(c.ColumnName) = False
                                SQL += " [" + c.ColumnName + "]=" & NT.CONVBO(Riga(c.ColumnName)) & ","
                            Case "System.DateTime"
                                ' Dates are the only type written as NULL, and the row itself
                                ' keeps DBNull.
                                If Not IsDBNull(Riga(c.ColumnName)) Then
                                    SQL += " [" + c.ColumnName + "]=" + NT.NDATASQL(Riga(c.ColumnName), Sistema.TipoDB) + ","
                                Else
                                    SQL += " [" + c.ColumnName + "]=NULL,"
                                End If
                            ' Byte arrays are left out of the UPDATE.
                            Case "System.Byte[]"

                            Case Else
                                ' An unhandled type shows an error box, but the loop goes on and
                                ' that column is left out of the SQL.
                                NT.CBOX("Tipo di dati " + c.DataType.ToString + " non gestito! (SalvaDatiRiga)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
                        End Select
                    End If
                Next
                ' Mid drops the last character, the comma after the final assignment, before the
                ' WHERE is appended.
                SQL = Mid(SQL, 1, Len(SQL) - 1) + " WHERE gguid='" & Riga("gguid") & "'"
                If Not Sistema.EseguiSQL(SQL, errore, "132") Then Return False
                ' The flags are cleared only after a successful UPDATE, so a failed save leaves
                ' the row marked for saving.
                If T.Columns.Contains("NN") Then Riga("NN") = False
                If T.Columns.Contains("CC") Then Riga("CC") = 0
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E039"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function
    Function AggiornaQtaRigheDocumentoInSospeso(Sistema As CSistema, ElencoDSC As List(Of DataRow), ByRef tabellefatte As List(Of String), ByRef errore As CPocketSell.CErrore) As Boolean
        Dim R As DataRow
        Dim TVE, TVP As DataTable
        Dim ElencoRighe As New List(Of Object())
        errore.Reset()

        Try
            Dim InseritoRiga As Boolean = False
            For Each R In ElencoDSC
                ' Each dsc is JSON whose NT, C, ARC, LV and GU keys are read below. A dsc that
                ' parses to Nothing, or one without GU, is skipped.
                Dim DSCV As JObject = JsonConvert.DeserializeObject(Of JObject)(R("dsc"))

                If IsNothing(DSCV) Then Continue For
                Dim Inserimento As JArray = CType(DSCV("GU"), JArray)
                If IsNothing(Inserimento) Then Continue For


                For Each iObj As JObject In Inserimento
                    ' Reads the target row named by G from the table named by NT, with the
                    ' quantity column named by C. A row whose eli is not 0 is not found, and the
                    ' entry is skipped.
                    TVE = Sistema.Tabella("SELECT gguidp,tap,dsc,dsp,dsq1,dsq2," + NomeIdentificatoreSQL(DSCV("C").ToString) + " FROM " + NomeIdentificatoreSQL(DSCV("NT").ToString) + " WHERE gguid='" + Replace(iObj("G").ToString, "'", "''") + "' and eli=0")

                    If TVE.Rows.Count > 0 Then

                        ' tabellefatte gathers each distinct tap touched across all rows and is
                        ' returned to the caller by reference.
                        If Not tabellefatte.Contains(TVE.Rows(0)("tap")) Then tabellefatte.Add(TVE.Rows(0)("tap"))

                        Dim Campo As String = DSCV("C").ToString
                        '1) Correzione Q1 in inserimento originale non può essere maggiore della qta originale del documento
                        If CSng(iObj("Q1")) > TVE.Rows(0).Item(Campo) Then iObj("Q1") = CType(TVE.Rows(0).Item(Campo), Single)

                        '2) Correzione Q2 in inserimento originale non può essere maggiore della qta originale del documento
                        If CSng(iObj("Q2")) > TVE.Rows(0).Item(Campo) Then iObj("Q2") = CType(TVE.Rows(0).Item(Campo), Single)

                        ' With an original quantity of 0, both values become 1 whatever the clamps
                        ' above gave.
                        If CType(TVE.Rows(0).Item(Campo), Single) = 0 Then
                            iObj("Q1") = 1
                            iObj("Q2") = 1

                        End If

                        ' dsp on the target row keeps one GU entry per source row, keyed by that
                        ' row's gguid. A missing dsp is created with the source's C, NT, ARC and
                        ' LV.
                        Dim DSPV As JObject = JsonConvert.DeserializeObject(Of JObject)(TVE.Rows(0)("dsp"))
                        Dim RP As JArray = Nothing
                        If IsNothing(DSPV) Then
                            DSPV = New JObject
                            DSPV.Add("C", Campo)
                            DSPV.Add("NT", DSCV("NT").ToString)
                            DSPV.Add("ARC", CInt(DSCV("ARC")))
                            DSPV.Add("LV", DSCV("LV").ToObject(Of Integer))
                            RP = New JArray
                            DSPV.Add("GU", RP)
                        Else
                            RP = DSPV("GU")
                            If IsNothing(RP) Then
                                RP = New JArray
                                DSPV("GU") = RP
                            End If
                        End If
                        InseritoRiga = False
                        ' An existing entry for this source row is overwritten, so saving the same
                        ' row twice does not count its quantities twice.
                        For Each Z As JObject In RP
                            If Z("G").ToString = R("gguid") Then
                                Z("Q1") = CSng(iObj("Q1"))
                                Z("Q2") = CSng(iObj("Q2"))
                                InseritoRiga = True
                            End If
                        Next
                        If Not InseritoRiga Then
                            Dim Z As New JObject
                            Z.Add("G", CStr(R("gguid")))
                            Z.Add("Q1", CSng(iObj("Q1")))
                            Z.Add("Q2", CSng(iObj("Q2")))
                            RP.Add(Z)
                        End If

                        ' The totals add up the shares of every source row, not just this one.
                        ' Entries of 4 and 5 plus a new 3 give 12, which is cut to 10 when the
                        ' original quantity is 10.
                        Dim Qta1 As Single = 0
                        Dim Qta2 As Single = 0
                        For Each Z As JObject In RP
                            Qta1 += CSng(Z("Q1"))
                            Qta2 += CSng(Z("Q2"))
                        Next

                        If Qta1 > TVE.Rows(0).Item(Campo) Then Qta1 = TVE.Rows(0).Item(Campo)
                        If Qta2 > TVE.Rows(0).Item(Campo) Then Qta2 = TVE.Rows(0).Item(Campo)
                        ' A zero original quantity forces both totals to 1, the same rule as for a
                        ' single entry.
                        If TVE.Rows(0).Item(Campo) = 0 Then
                            Qta1 = 1
                            Qta2 = 1
                        End If

                        Dim SQL As String = "UPDATE " + NomeIdentificatoreSQL(DSCV("NT").ToString) + " SET tid=" & NT.NTID & ","
                        SQL += "ut='" + Replace(Sistema.NomeUtente, "'", "''") + "',"
                        SQL += "dsq1=" + NT.CONVI(Qta1) + ","
                        SQL += "dsq2=" + NT.CONVI(Qta2) + ","
                        ' The whole dsp is rewritten, and entries from other source rows are kept
                        ' as they were read.
                        SQL += "dsp='" + Replace(JsonConvert.SerializeObject(DSPV), "'", "''") + "'"
                        SQL += " WHERE gguid='" + Replace(iObj("G").ToString, "'", "''") + "'"
                        If Not Sistema.EseguiSQL(SQL, errore, "137") Then Return False
                        ' Each parent gguidp is queued once in DocumentiInSospesoDaControllare
                        ' with tap, the parent id, the table name, ARC and LV. Later hits on the
                        ' same parent add nothing.
                        If TVE.Rows(0)("gguidp") <> "" Then
                            If Not DocumentiInSospesoDaControllare.ContainsKey(TVE.Rows(0)("gguidp")) Then
                                DocumentiInSospesoDaControllare.Add(TVE.Rows(0)("gguidp"), {TVE.Rows(0)("tap"), TVE.Rows(0)("gguidp"), DSCV("NT").ToString, CInt(DSCV("ARC")), DSCV("LV").ToObject(Of Integer)})
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E040"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Brackets the name and doubles any closing bracket, so a]b becomes [a]]b] and stays a single
    ''' identifier.
    ''' </summary>
    Private Shared Function NomeIdentificatoreSQL(Nome As String) As String
        Return "[" + Replace(Nome, "]", "]]") + "]"
    End Function

    Function ConvertiValoreRigaInStringa(Sistema As CSistema, Colonna As DataColumn, ValoreCampo As Object, Optional FormattaValore As Boolean = True) As String
        Dim Tabella As CTabellaDB
        Try
            If FormattaValore Then
                ' With formatting on, a column described in the table metadata is converted by its
                ' field type, and that conversion is always asked to format.
                Tabella = CreaCTabellaDB(Sistema, Colonna.Table.TableName)
                If Not IsNothing(Tabella) Then
                    If Tabella.ListaCampi.Contains(Colonna.ColumnName) Then
                        Return ConvertiValoreCampoInStringa(Sistema, Tabella.Campi(Colonna.ColumnName).TipoCampo, Tabella.Campi(Colonna.ColumnName).Parametri, Tabella.Campi(Colonna.ColumnName).Stile, ValoreCampo, True)
                    End If
                End If
            End If

            ' Reached when formatting is off or the column has no field description. The result
            ' then depends only on the .NET type.
            Select Case Colonna.DataType.ToString
                Case "System.DateTime"
                    If IsDBNull(ValoreCampo) Then Return ""
                    ' The short date pattern follows the current culture.
                    Return CDate(ValoreCampo).ToShortDateString
                Case "System.String"
                    If IsDBNull(ValoreCampo) Then ValoreCampo = ""
                    Return ValoreCampo
                Case "System.Double", "System.Int32", "System.Single"
                    If IsDBNull(ValoreCampo) Then ValoreCampo = 0
                    ' Numbers always get a dot as the decimal separator. 2,5 under a decimal-comma
                    ' culture gives "2.5".
                    Return Replace(ValoreCampo.ToString, ",", ".")
                Case "System.Boolean"
                    If ValoreCampo = True Then
                        Return "1"
                    Else
                        Return "0"
                    End If
                Case Else
                    ' Unhandled types show an error box and fall through to the final "".
                    NT.CBOX("Tipo di dati " + Colonna.DataType.ToString + " non gestito! (ConvertiValoreRigaInStringa)", FMessaggio.TipoPulsanti.OK, FMessaggio.TipoIcona.Errore)
            End Select
        Catch
        End Try
        ' Exceptions are swallowed here, so a failure and an empty date both come back as "".
        Return ""
    End Function

End Class
