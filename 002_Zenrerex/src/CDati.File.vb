' Manages file attachments linked to table rows, and archives rows together with their dependent
' tables. InserisciFile replaces a row's attachment record in lo_file. RecuperaFile reads an
' attachment from the lo_file blob, or falls back to a zip archive named after the reference guid
' in Sistema.PercorsoSalvataggioFile. EliminaFileDaRiga reads a row's JSON attachment fields and
' calls EliminaFile for each one. EliminaFile queues the reference in lo_cleanfile before dropping
' the lo_file rows and the file on disk. InserisciInArchivio sets arc on a row and its related
' tables, with compiled and LUA scripts run before and after.
Imports System.Data.OleDb
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NCalc

Imports System.IO
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports Ionic.Zip
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports BCrypt.Net
Imports System.Dynamic

Partial Friend Class CDati

    ''' <summary>
    ''' Errors are reported through the ByRef errore, with the codes passed to EseguiSQL identifying
    ''' the failing step.
    ''' </summary>
    Public Function InserisciFile(Sistema As CSistema, NomeTabella As String, GGUIDRIferimento As String, NomeFile As String, File As Object, Tipo As CTEMPFile.TipoFile, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' A Nothing file leaves any existing attachment untouched and counts as success,
            ' because the DELETE below is never reached.
            If IsNothing(File) Then Return True

            ' Removing earlier records for the same table and reference means a successful call
            ' leaves only the new lo_file row for that pair.
            If Not Sistema.EseguiSQL("DELETE FROM lo_file WHERE tablename='" & MMain.NT.CONVAP(NomeTabella) & "' AND gguidrif='" & MMain.NT.CONVAP(GGUIDRIferimento) & "'", errore, "38", False) Then
                Return False
            End If

            ' The new row's own guid is needed later, because the blob is written by an UPDATE
            ' that finds the row by this value.
            Dim GGUID_file As String = Guid.NewGuid.ToString

            Dim querystringLo As String = "INSERT INTO lo_file("


            querystringLo &= "gguid,"
            querystringLo &= "tid,"
            querystringLo &= "arc,"
            querystringLo &= "ut,"
            querystringLo &= "uta,"
            querystringLo &= "tablename,"
            querystringLo &= "gguidrif,"
            querystringLo &= "[type],"
            querystringLo &= "filename,"

            ' Drops the trailing comma and closes the column list, e.g. "...filename," becomes
            ' "...filename)".
            querystringLo = Mid(querystringLo, 1, Len(querystringLo) - 1) & ")"


            querystringLo += " VALUES('" & GGUID_file & "',"
            querystringLo += MMain.NT.NTID & ","
            querystringLo += "0,"
            querystringLo += "'" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
            querystringLo += "'',"


            querystringLo += "'" & MMain.NT.CONVAP(NomeTabella) & "',"                          'table
            querystringLo += "'" & MMain.NT.CONVAP(GGUIDRIferimento) & "',"                     'GGUIDRIFERIMENTO
            ' The enum is concatenated as its numeric value, so the type column gets an unquoted
            ' number.
            querystringLo += Tipo & ","                                         'typeInputObject
            querystringLo += "'" & MMain.NT.CONVAP(NomeFile) & "',"                                       'Filename


            ' Same trim as for the column list: the comma after the filename literal becomes the
            ' closing parenthesis.
            querystringLo = Mid(querystringLo, 1, Len(querystringLo) - 1) & ")"


            ' The row is inserted without content first, so the INSERT must succeed before the
            ' UPDATE handed to Sistema.SalvaFile below can find it.
            If Not Sistema.EseguiSQL(querystringLo, errore, "37", False) Then
                Return False
            End If


            'salva il file
            If Not Sistema.SalvaFile("UPDATE lo_file SET [file]=@f WHERE gguid='" & GGUID_file & "'", Tipo, File, GGUIDRIferimento, Sistema.SalvaFileInDB, errore) Then
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including one from SalvaFile, is turned into E002 and a False result.
            errore.CodiceErrore = "E002"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Drops the pending load GGUIDFile from Elenco and returns the guid that a new load replaces: the one
    ''' that pending load had replaced, if any, so that the saved original is still removed by the save.
    ''' </summary>
    Public Function TogliFileInSospeso(Elenco As Dictionary(Of String, CTEMPFile), GGUIDFile As String) As String
        If Not Elenco.ContainsKey(GGUIDFile) Then Return GGUIDFile
        Dim Precedente As String = Elenco(GGUIDFile).GGUIDRifOLD
        Elenco.Remove(GGUIDFile)
        Return If(Precedente <> "", Precedente, GGUIDFile)
    End Function

    ''' <summary>
    ''' Failures go to MMain.Errore rather than to a parameter, and every failure path returns
    ''' Nothing. Callers must therefore check MMain.Errore to tell an error from an attachment that
    ''' is simply absent.
    ''' </summary>
    Public Function RecuperaFile(Sistema As CSistema, NomeTabella As String, GGUIDRiferimento As String) As Byte()
        MMain.Errore.Reset()

        ' The guid is trimmed because it is used both in the SQL filter and in the file name on
        ' disk.
        GGUIDRiferimento = Trim(GGUIDRiferimento)

        Try
            ' Only gguidrif filters the query. The first non-deleted row whose file is not NULL is
            ' returned.
            Dim tf2 As DataTable = Sistema.Tabella("SELECT [file] FROM lo_file WHERE gguidrif='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'")
            For Each ggg2 As DataRow In tf2.Rows
                If ggg2.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(ggg2("file")) Then
                    Return ggg2("file")
                End If
            Next

            ' With no blob in the database, the disk folder is the only remaining source.
            If Sistema.PercorsoSalvataggioFile = "" Then
                ' An error is set only when files are not kept in the database. Otherwise a
                ' missing blob just means no attachment.
                If Not Sistema.SalvaFileInDB Then
                    MMain.Errore.CodiceErrore = "E152PP"
                    MMain.Errore.MessaggioErrore = MMain.NT.TR("NOPATHFILE")
                End If

                Return Nothing
            End If

            ' A configured but missing folder is treated like an empty path.
            If Not System.IO.Directory.Exists(Sistema.PercorsoSalvataggioFile) Then
                If Not Sistema.SalvaFileInDB Then
                    MMain.Errore.CodiceErrore = "E152PP"
                    MMain.Errore.MessaggioErrore = MMain.NT.TR("NOPATHFILE")
                End If

                Return Nothing
            End If

            ' The disk copy is a zip named "<guid>.filenios4" inside the save folder.
            If System.IO.File.Exists(Sistema.PercorsoSalvataggioFile & "\" & GGUIDRiferimento & ".filenios4") Then
                Using zip1 = ZipFile.Read(Sistema.PercorsoSalvataggioFile & "\" & GGUIDRiferimento & ".filenios4")
                    zip1.Password = "dif33"

                    Dim stream As New System.IO.MemoryStream()
                    ' Only the first entry of the archive is extracted, into memory, and its bytes
                    ' are returned.
                    zip1.Entries(0).Extract(stream)

                    Return stream.ToArray
                End Using
            End If



            ' No blob and no archive on disk gives Nothing with no error code set.
            Return Nothing
        Catch ex As Exception
            ' Exceptions, such as a damaged archive, become E003.
            MMain.Errore.CodiceErrore = "E003"
            MMain.Errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For each attachment column of the row, the stored file is removed and the column is cleared.
    ''' The method stops at the first failure.
    ''' </summary>
    Public Function EliminaFileDaRiga(Sistema As CSistema, NomeTabella As String, GGUIDRiferimento As String, errore As CPocketSell.CErrore) As Boolean
        errore.Reset()

        Try
            'legge tutti i campi blob che contengono immagini
            Dim ElencoCampi As List(Of Object()) = Sistema.ElencoCampiFileImmaginiTabella(NomeTabella)
            ' A table without attachment columns needs no work.
            If ElencoCampi.Count = 0 Then Return True

            'legge la riga iniziale
            Dim TabellaRiga As DataTable = Sistema.Tabella("SELECT * FROM " & NomeTabella & " WHERE gguid='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'")
            For Each RigaRiga As DataRow In TabellaRiga.Rows
                If RigaRiga.RowState <> DataRowState.Deleted Then
                    For Each CampoS In ElencoCampi
                        ' NULL or empty fields hold no attachment and are skipped.
                        If Not IsDBNull(RigaRiga(CampoS(0))) AndAlso RigaRiga(CampoS(0)) <> "" Then
                            ' The field content is parsed as a JSON object. A non-object value
                            ' throws, and the exception ends up as E004.
                            Dim Ggguidentry As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(RigaRiga(CampoS(0)))

                            If Not IsNothing(Ggguidentry) Then
                                ' Entries carrying a "link" key are left alone: neither the file
                                ' nor the column is touched.
                                If Not Ggguidentry.ContainsKey("link") Then
                                    ' Codes other than 2 and 28 keep Nessuno. EliminaFile still
                                    ' runs for them, but no column is cleared.
                                    Dim type As CTEMPFile.TipoFile = CTEMPFile.TipoFile.Nessuno

                                    If CampoS(1) = 2 Then
                                        type = CTEMPFile.TipoFile.Immagine
                                    End If

                                    If CampoS(1) = 28 Then
                                        type = CTEMPFile.TipoFile.File
                                    End If

                                    ' The entry must contain "gguidfile". A missing key throws and
                                    ' becomes E004.
                                    If Not EliminaFile(Sistema, NomeTabella, Ggguidentry("gguidfile").ToString, type, errore) Then
                                        Return False
                                    Else
                                        If type = CTEMPFile.TipoFile.Immagine Then
                                            ' For image columns, the JSON column is emptied and
                                            ' its thumb_ companion is set to NULL in the same
                                            ' UPDATE.
                                            Dim SQLContenutoCampiJson As String = "UPDATE " & NomeTabella & " SET tid=" & MMain.NT.NTID & ","
                                            SQLContenutoCampiJson += "ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                            SQLContenutoCampiJson += CampoS(0) & "='',"
                                            SQLContenutoCampiJson += "thumb_" & CampoS(0) & "=NULL WHERE gguid='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'"

                                            If Not Sistema.EseguiSQL(SQLContenutoCampiJson, errore, "39", False) Then
                                                Return False
                                            End If
                                        Else
                                            If type = CTEMPFile.TipoFile.File Then
                                                ' For file columns, the companion file_ column is
                                                ' emptied instead of being set to NULL.
                                                Dim SQLContenutoCampiJson As String = "UPDATE " & NomeTabella & " SET tid=" & MMain.NT.NTID & ","
                                                SQLContenutoCampiJson += "ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                                SQLContenutoCampiJson += CampoS(0) & "='',"
                                                SQLContenutoCampiJson += "file_" & CampoS(0) & "='' WHERE gguid='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'"

                                                If Not Sistema.EseguiSQL(SQLContenutoCampiJson, errore, "40", False) Then
                                                    Return False
                                                End If
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            errore.CodiceErrore = "E004"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The steps are: queue the reference in lo_cleanfile, delete the lo_file rows, then delete the
    ''' disk archive. A failed step stops the later ones.
    ''' </summary>
    Public Function EliminaFile(Sistema As CSistema, NomeTabella As String, GGUIDRiferimento As String, Tipo As CTEMPFile.TipoFile, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()

        Try
            Dim SQL As String = "INSERT INTO lo_cleanfile("

            SQL &= "gguid,"
            SQL &= "tid,"
            SQL &= "arc,"
            SQL &= "ut,"
            SQL &= "uta,"
            SQL &= "tablename,"
            SQL &= "gguidrif,"
            SQL &= "type,"
            ' Same trailing-comma trim as in InserisciFile, turning "type," into "type)".
            SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"

            SQL += " VALUES('" & Guid.NewGuid().ToString & "',"
            SQL += MMain.NT.NTID & ","
            SQL += "0,"
            SQL += "'" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
            SQL += "'',"
            SQL += "'" & MMain.NT.CONVAP(NomeTabella) & "',"                          'table
            SQL += "'" & MMain.NT.CONVAP(GGUIDRiferimento) & "',"                     'GGUIDDOCUMENTO
            SQL += Tipo & ","                               'type
            SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"


            ' If queuing fails, nothing has been deleted yet.
            If Not Sistema.EseguiSQL(SQL, errore, "62", False) Then
                Return False
            End If

            ' This removes every lo_file row for the table and reference, matching the
            ' delete-before-insert in InserisciFile.
            If Not Sistema.EseguiSQL("DELETE FROM lo_file WHERE tablename='" & MMain.NT.CONVAP(NomeTabella) & "' AND gguidrif='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'", errore, "45", False) Then
                Return False
            End If

            ' Without a save folder there is no disk copy to remove.
            If Sistema.PercorsoSalvataggioFile <> "" Then
                ' Errors while deleting the disk file are swallowed, so the method can return True
                ' while the archive still exists.
                Try
                    If System.IO.File.Exists(Sistema.PercorsoSalvataggioFile & "\" & GGUIDRiferimento & ".filenios4") Then
                        System.IO.File.Delete(Sistema.PercorsoSalvataggioFile & "\" & GGUIDRiferimento & ".filenios4")
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Failures outside the disk step become E005.
            errore.CodiceErrore = "E005"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Run order: pre-archive scripts, the main row, the row table for documents,
    ''' "additionals_tables", "extractions" targets, then post-archive scripts. This method does not
    ''' undo updates made before a later failure.
    ''' </summary>
    Public Function InserisciInArchivio(Sistema As CSistema, NomeTabella As String, GGUIDRiferimento As String, NumeroArchivio As Integer, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()

        Try
            ' Scripts are indexed by table name, "-" and the script type, e.g. "orders-" followed
            ' by the PreArchiviazioneRiga value.
            If Sistema.IndiceScript.ContainsKey(NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneRiga) Then
                Dim sc As IScript = Sistema.IndiceScript(NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneRiga)
                ' A compiled script returning False stops archiving before any UPDATE.
                If sc.Execute(MMain.FM, MMain.NT, MMain.DB, NomeTabella, GGUIDRiferimento, errore) = False Then
                    Return False
                End If
            End If

            If Sistema.IndiceScriptLUA.ContainsKey(NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneRiga) Then
                ' Each LUA script for the key receives gguidrow, tablename and arc as globals
                ' before it runs.
                For Each sc As CLUA.CScriptLUA In Sistema.IndiceScriptLUA(NomeTabella & "-" & CEditorScript.TipoScript.PreArchiviazioneRiga)
                    sc.Script.Globals.Item("gguidrow") = GGUIDRiferimento
                    sc.Script.Globals.Item("tablename") = NomeTabella
                    sc.Script.Globals.Item("arc") = NumeroArchivio

                    If MMain.LUA.Esegui(sc, errore, False) = False Then
                        Return False
                    End If
                Next
            End If


            ' The table definition supplies the table type and the Parametri used below.
            Dim Modulo As CTabellaDB = CreaCTabellaDB(Sistema, NomeTabella)

            ' The main row is matched by gguid. Dependent tables below are matched by gguidp.
            If Not Sistema.EseguiSQL("UPDATE " & NomeTabella & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',arc=" & NumeroArchivio.ToString & " WHERE gguid='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'", errore, "41", False) Then
                Return False
            End If

            ' Only document tables have a row table, named from the table name plus
            ' MMain.NT.SuffissoRighe. It is updated only if it exists.
            If Modulo.TipoTabella = CDati.TipoModulo.Documento Then
                If MMain.DB.EsisteTabella(NomeTabella & MMain.NT.SuffissoRighe, MMain.NT.Sistema) Then
                    If Not Sistema.EseguiSQL("UPDATE " & NomeTabella & MMain.NT.SuffissoRighe & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',arc=" & NumeroArchivio.ToString & " WHERE gguidp='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'", errore, "42", False) Then
                        Return False
                    End If
                End If
            End If

            ' "additionals_tables" is read as a JSON array of table names. Each name is used
            ' directly as the UPDATE target.
            If Modulo.Parametri.ContainsKey("additionals_tables") Then
                Dim at As JArray = Modulo.Parametri("additionals_tables")
                For Each v As JValue In at
                    If Not Sistema.EseguiSQL("UPDATE " & v.ToString & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',arc=" & NumeroArchivio.ToString & " WHERE gguidp='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'", errore, "43", False) Then
                        Return False
                    End If
                Next
            End If

            ' Each "extractions" object names its target table in "TO". Targets absent from
            ' Sistema.ListaTabelle are skipped.
            If Modulo.Parametri.ContainsKey("extractions") Then
                For Each j As JObject In Modulo.Parametri("extractions")
                    If Sistema.ListaTabelle.Contains(j("TO").ToString) Then
                        If Not Sistema.EseguiSQL("UPDATE " & j("TO").ToString & " SET tid=" & MMain.NT.NTID & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',arc=" & NumeroArchivio.ToString & " WHERE gguidp='" & MMain.NT.CONVAP(GGUIDRiferimento) & "'", errore, "44", False) Then
                            Return False
                        End If
                    End If
                Next
            End If


            ' Post scripts run only after every UPDATE has succeeded.
            If Sistema.IndiceScript.ContainsKey(NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneRiga) Then
                Dim sc As IScript = Sistema.IndiceScript(NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneRiga)
                If sc.Execute(MMain.FM, MMain.NT, MMain.DB, NomeTabella, GGUIDRiferimento, errore) = False Then
                    Return False
                End If
            End If

            ' As with the pre scripts, each LUA script receives gguidrow, tablename and arc. A
            ' False result makes the method return False after all updates are done.
            If Sistema.IndiceScriptLUA.ContainsKey(NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneRiga) Then
                For Each sc As CLUA.CScriptLUA In Sistema.IndiceScriptLUA(NomeTabella & "-" & CEditorScript.TipoScript.PostArchiviazioneRiga)
                    sc.Script.Globals.Item("gguidrow") = GGUIDRiferimento
                    sc.Script.Globals.Item("tablename") = NomeTabella
                    sc.Script.Globals.Item("arc") = NumeroArchivio

                    If MMain.LUA.Esegui(sc, errore, False) = False Then
                        Return False
                    End If
                Next
            End If
        Catch ex As Exception
            ' Exceptions, for example an "extractions" item that is not an object, become E006.
            errore.CodiceErrore = "E006"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function
End Class
