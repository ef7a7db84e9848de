Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports DevExpress.XtraGrid
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net

Partial Friend Class CPocketSell

    ''' <summary>Numbers ind 1, 2, ... in the order the rows stand in the table, marking each changed row NN.</summary>
    Private Sub RinumeraRighe(Tabella As CTabella)
        ' The counter advances only on live rows, so deleted rows keep their place in Rows but get
        ' no number: with rows A, deleted B and C, A gets 1 and C gets 2.
        Dim Index As Integer = 1
        For Each riga As DataRow In Tabella.TabellaDati.Rows
            If riga.RowState <> DataRowState.Deleted Then
                ' Only a row whose number really changes is flagged NN; a row already holding the
                ' right number keeps its flag as it was.
                If riga("ind") <> Index Then
                    riga("ind") = Index
                    riga("NN") = True
                End If
                Index = Index + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pastes the rows snapshotted by CopiaRigheTabella just below the focused row. Every live row
    ''' after the focused one is lifted out as a detached copy, the pasted rows are appended, the
    ''' lifted rows are appended again behind them, and then all rows are renumbered. Example: rows
    ''' 1 to 4 with row 2 focused and two rows copied end up as 1, 2, P1, P2, 3, 4, numbered 1 to 6.
    ''' </summary>
    Public Function IncollaRigheTabella(Tabella As CTabella, ByRef errore As CErrore) As Boolean


        ' Resetting first means a True result always comes with an empty error.
        errore.Reset()

        Try

            ' The Finally below closes this data update on every exit, including the early Return
            ' False and any exception.
            Tabella.VistaGriglia.BeginDataUpdate()
            Try

            Dim RigheNuove As New List(Of DataRow)

            ' If no data row is focused (for example an empty grid), nothing is lifted out and the
            ' pasted rows simply go to the end of the table.
            Dim RigaInizio = Tabella.VistaGriglia.GetDataRow(Tabella.VistaGriglia.FocusedRowHandle)

            If Not IsNothing(RigaInizio) Then

                Dim trovata As Boolean = False
                Dim RigheDaCanc As New List(Of DataRow)
                For Each riga As DataRow In Tabella.TabellaDati.Rows
                    If riga.RowState <> DataRowState.Deleted Then
                        ' trovata is set only after this test, so the focused row itself stays in
                        ' place and only the rows after it are lifted.
                        If trovata Then
                            ' The values are copied into a detached row before removal, because
                            ' Rows.Remove takes the row out of the table for good.
                            Dim NuovaRiga As DataRow = Tabella.TabellaDati.NewRow
                            NuovaRiga.ItemArray = riga.ItemArray
                            RigheNuove.Add(NuovaRiga)
                            RigheDaCanc.Add(riga)
                        End If
                        If riga.Equals(RigaInizio) Then
                            trovata = True
                        End If
                    End If
                Next
                ' Removal happens in a second pass because changing Rows inside the For Each above
                ' would break the enumeration.
                For Each riga As DataRow In RigheDaCanc
                    Tabella.TabellaDati.Rows.Remove(riga)
                Next
            End If

            ' Each element is one copied row: a list of field dictionaries with NC (name), VA
            ' (value), TC (type), GGUID (source row) and SO (side column values), built by
            ' CopiaRigheTabella.
            For Each elenco As List(Of Generic.Dictionary(Of String, Object)) In RigheTabelleCopiate
                Dim Riga = Tabella.AggiungiRiga(True)
                For Each campo As Generic.Dictionary(Of String, Object) In elenco
                    ' Fields the target table lacks are skipped, so a paste into a different table
                    ' carries over only the field names both tables share.
                    If Tabella.ElencoCampi.ContainsKey(campo("NC")) Then
                        Riga(campo("NC")) = campo("VA")
                        ' Side columns are written only when the target has them; SO indexes
                        ' follow the order CopiaRigheTabella filled them in, for example dat, lat,
                        ' lng for a position.
                        If (campo("TC") = CDati.TipoCampo.SottoTabella Or campo("TC") = CDati.TipoCampo.Albero) And Riga.Table.Columns.Contains("gguid_" & campo("NC")) Then
                            Riga("gguid_" & campo("NC")) = campo("SO")(0)
                        End If
                        If campo("TC") = CDati.TipoCampo.StatoDocumento And Riga.Table.Columns.Contains("dat_" & campo("NC")) Then
                            Riga("dat_" & campo("NC")) = campo("SO")(0)
                        End If
                        If campo("TC") = CDati.TipoCampo.PosizioneGeografica And Riga.Table.Columns.Contains("dat_" & campo("NC")) Then
                            Riga("dat_" & campo("NC")) = campo("SO")(0)
                            Riga("lat_" & campo("NC")) = campo("SO")(1)
                            Riga("lng_" & campo("NC")) = campo("SO")(2)
                        End If
                        If campo("TC") = CDati.TipoCampo.File And Riga.Table.Columns.Contains("file_" & campo("NC")) Then
                            Riga("file_" & campo("NC")) = campo("SO")(0)
                        End If
                        ' This test uses the target field's type, not the copied TC. When the
                        ' subtable field points back at the table the rows came from, the link is
                        ' set to the source row's own gguid, and this later write wins over the
                        ' one above.
                        If (Tabella.ElencoCampi(campo("NC")).TipoCampo = CDati.TipoCampo.SottoTabella) Then
                            If Tabella.ElencoCampi(campo("NC")).Parametri("ntab").ToString = TabellaCopiata Then
                                Riga("gguid_" & campo("NC")) = campo("GGUID").ToString
                            End If
                        End If
                    End If
                Next
                ' Every pasted row is flagged NN, just as renumbered rows are.
                Riga("NN") = True
            Next

            ' The lifted rows go in as fresh rows behind the pasted ones, so they reach the table
            ' as newly added rows.
            If RigheNuove.Count > 0 Then
                'aggiungo le righe nuove
                For Each riga As DataRow In RigheNuove
                    Dim NuovaRiga As DataRow = Tabella.TabellaDati.NewRow
                    NuovaRiga.ItemArray = riga.ItemArray
                    Tabella.TabellaDati.Rows.Add(NuovaRiga)
                Next
            End If

            ' Renumbering after the re-add makes ind match the new physical order.
            RinumeraRighe(Tabella)

            ' On a failed recalculation, errore is filled by ForzaRicalcoloEspressioni and the
            ' Finally still ends the data update.
            If Not (Tabella.ForzaRicalcoloEspressioni(errore)) Then Return False

            Finally
                Tabella.VistaGriglia.EndDataUpdate()
            End Try

        Catch ex As Exception
            errore.CodiceErrore = "E291"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Inserts one blank row just below the focused row, or at the end if none is focused. It uses
    ''' the same lift, append and re-append steps as IncollaRigheTabella.
    ''' </summary>
    Public Function InserisciRiga(Tabella As CTabella, ByRef errore As CErrore) As Boolean

        errore.Reset()
        Try

            Tabella.VistaGriglia.BeginDataUpdate()
            Try

            Dim RigheNuove As New List(Of DataRow)

            Dim RigaInizio = Tabella.VistaGriglia.GetDataRow(Tabella.VistaGriglia.FocusedRowHandle)

            If Not IsNothing(RigaInizio) Then

                Dim trovata As Boolean = False
                Dim RigheDaCanc As New List(Of DataRow)
                For Each riga As DataRow In Tabella.TabellaDati.Rows
                    If riga.RowState <> DataRowState.Deleted Then
                        If trovata Then
                            Dim NuovaRiga As DataRow = Tabella.TabellaDati.NewRow
                            NuovaRiga.ItemArray = riga.ItemArray
                            RigheNuove.Add(NuovaRiga)
                            RigheDaCanc.Add(riga)
                        End If
                        If riga.Equals(RigaInizio) Then
                            trovata = True
                        End If
                    End If
                Next
                For Each riga As DataRow In RigheDaCanc
                    Tabella.TabellaDati.Rows.Remove(riga)
                Next
            End If


            ' At this point the lifted rows are gone, so a row appended at the end sits right
            ' after the focused row.
            Tabella.AggiungiRiga(True)

            If RigheNuove.Count > 0 Then
                'aggiungo le righe nuove
                For Each riga As DataRow In RigheNuove
                    Dim NuovaRiga As DataRow = Tabella.TabellaDati.NewRow
                    NuovaRiga.ItemArray = riga.ItemArray
                    Tabella.TabellaDati.Rows.Add(NuovaRiga)
                Next
            End If

            RinumeraRighe(Tabella)

            If Not (Tabella.ForzaRicalcoloEspressioni(errore)) Then Return False

            Finally
                Tabella.VistaGriglia.EndDataUpdate()
            End Try

        Catch ex As Exception
            errore.CodiceErrore = "E366"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Collects the selected live DataRow objects themselves into RigheCopiate, not snapshots of
    ''' their values, so later edits to those rows show in the list.
    ''' </summary>
    Public Function CopiaRigheTabellaGenerica(Tabella As CTabella, TagliaRighe As Boolean, ByRef errore As CErrore) As Boolean
        errore.Reset()
        Try
            RigheCopiate.Clear()

            ' With no selection, UBound is -1 and the loop does not run; handles for which
            ' GetDataRow gives Nothing, such as group rows, are skipped.
            Dim SelectedRows() = Tabella.VistaGriglia.GetSelectedRows()

            For index As Integer = 0 To UBound(SelectedRows)
                Dim drv = Tabella.VistaGriglia.GetDataRow(SelectedRows(index))
                If Not IsNothing(drv) Then
                    If drv.RowState <> DataRowState.Deleted Then
                        RigheCopiate.Add(drv)
                    End If
                End If
            Next

            ' Cutting happens only after the rows are collected; which rows EliminaRighe removes
            ' is decided by that method.
            If TagliaRighe Then
                Tabella.EliminaRighe()
            End If


        Catch ex As Exception
            errore.CodiceErrore = "E292"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Snapshots the values of the selected live rows into field dictionaries for
    ''' IncollaRigheTabella, and records the source table name in TabellaCopiata for
    ''' self-referencing links.
    ''' </summary>
    Public Function CopiaRigheTabella(Tabella As CTabella, TagliaRighe As Boolean, ByRef errore As CErrore) As Boolean

        errore.Reset()
        Try
            ' Finishing the active cell editor first makes a value still being typed reach the
            ' data row before it is read.
            Tabella.VistaGriglia.CloseEditor()
            Tabella.VistaGriglia.PostEditor()
            RigheTabelleCopiate.Clear()
            Dim TabellaDati = Tabella.TabellaDati

            Dim SelectedRows() = Tabella.VistaGriglia.GetSelectedRows()

            For index As Integer = 0 To UBound(SelectedRows)
                Dim drv = Tabella.VistaGriglia.GetDataRow(SelectedRows(index))
                If Not IsNothing(drv) Then
                    If drv.RowState <> DataRowState.Deleted Then
                        Dim Elenco As New List(Of Generic.Dictionary(Of String, Object))
                        ' The key list is taken from ElencoCampi for each row, but values are read
                        ' by each field's NomeCampo.
                        Dim ListaCampi As New List(Of String)(Tabella.ElencoCampi.Keys)
                        For Each campo As String In ListaCampi
                            Dim ListaSS As New List(Of String)
                            Dim Riga As New Generic.Dictionary(Of String, Object)
                            Riga.Add("NC", Tabella.ElencoCampi(campo).NomeCampo)
                            Riga.Add("VA", drv(Tabella.ElencoCampi(campo).NomeCampo))
                            Riga.Add("TC", Tabella.ElencoCampi(campo).TipoCampo)
                            ' The source row's gguid is stored with every field so the paste can
                            ' point a subtable link back at the copied row.
                            Riga.Add("GGUID", drv("gguid"))
                            ' SO holds, in order, gguid_ for SottoTabella and Albero, dat_ for
                            ' StatoDocumento, dat_, lat_ and lng_ for PosizioneGeografica, and
                            ' file_ for File; other types get an empty list.
                            If Tabella.ElencoCampi(campo).TipoCampo = CDati.TipoCampo.SottoTabella Or Tabella.ElencoCampi(campo).TipoCampo = CDati.TipoCampo.Albero Then
                                ListaSS.Add(drv("gguid_" & Tabella.ElencoCampi(campo).NomeCampo))
                            End If
                            If Tabella.ElencoCampi(campo).TipoCampo = CDati.TipoCampo.StatoDocumento Or Tabella.ElencoCampi(campo).TipoCampo = CDati.TipoCampo.PosizioneGeografica Then
                                ListaSS.Add(drv("dat_" & Tabella.ElencoCampi(campo).NomeCampo))
                            End If
                            If Tabella.ElencoCampi(campo).TipoCampo = CDati.TipoCampo.PosizioneGeografica Then
                                ListaSS.Add(drv("lat_" & Tabella.ElencoCampi(campo).NomeCampo))
                                ListaSS.Add(drv("lng_" & Tabella.ElencoCampi(campo).NomeCampo))
                            End If
                            If Tabella.ElencoCampi(campo).TipoCampo = CDati.TipoCampo.File Then
                                ListaSS.Add(drv("file_" & Tabella.ElencoCampi(campo).NomeCampo))
                            End If
                            Riga.Add("SO", ListaSS)
                            Elenco.Add(Riga)
                        Next
                        RigheTabelleCopiate.Add(Elenco)
                    End If
                End If
            Next

            If TagliaRighe Then
                Tabella.EliminaRighe()
            End If

            ' Set only when the whole copy, and any cut, succeeded.
            TabellaCopiata = Tabella.NomeTabella

        Catch ex As Exception
            errore.CodiceErrore = "E293"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The reminder time is the start minus the chosen lead. Example: a start of 10:00 with Ora1
    ''' gives 09:00, and with Giorno1 gives the same time a day earlier. Any other reminder type
    ''' returns the start unchanged.
    ''' </summary>
    Public Function CalcolaTempoPromemoria(DataInizio As DateTime, TempoPromemoria As CDati.CNotifica.TipiPromemoria) As DateTime
        Dim DataAvviso = DataInizio

        Select Case TempoPromemoria
            Case CDati.CNotifica.TipiPromemoria.Minuti5
                DataAvviso = DataAvviso.Subtract(New TimeSpan(0, 5, 0))
            Case CDati.CNotifica.TipiPromemoria.Minuti10
                DataAvviso = DataAvviso.Subtract(New TimeSpan(0, 10, 0))
            Case CDati.CNotifica.TipiPromemoria.Minuti30
                DataAvviso = DataAvviso.Subtract(New TimeSpan(0, 30, 0))
            Case CDati.CNotifica.TipiPromemoria.Ora1
                DataAvviso = DataAvviso.Subtract(New TimeSpan(1, 0, 0))
            Case CDati.CNotifica.TipiPromemoria.Ora2
                DataAvviso = DataAvviso.Subtract(New TimeSpan(2, 0, 0))
            Case CDati.CNotifica.TipiPromemoria.Ore12
                DataAvviso = DataAvviso.Subtract(New TimeSpan(12, 0, 0))
            Case CDati.CNotifica.TipiPromemoria.Giorno1
                DataAvviso = DataAvviso.AddDays(-1)
            Case CDati.CNotifica.TipiPromemoria.Giorni2
                DataAvviso = DataAvviso.AddDays(-2)
            Case CDati.CNotifica.TipiPromemoria.Settimana1
                DataAvviso = DataAvviso.AddDays(-7)
        End Select

        Return DataAvviso

    End Function


    ''' <summary>
    ''' Passes when the seeds match or the system has no seed. Otherwise E296 is set, and only an
    ''' administrator can accept by answering yes; in that case the result is True while errore
    ''' still holds E296. Example: system seed A and package seed B give False for a
    ''' non-administrator. errore is not reset here.
    ''' </summary>
    Public Function ControllaSeme(Sistema As CSistema, Seme As String, ByRef errore As CErrore) As Boolean

        If Sistema.Seme <> Seme And Not Sistema.Seme = "" Then
            'Packed Sbagliato
            errore.CodiceErrore = "E296"
            errore.MessaggioErrore = TR("PACKNOCOMPATIBLE")
            If Sistema.Amministratore Then

                Dim risp As FMessaggio.TipoMessaggio
                risp = CBOX(TR("QUESTSEEDNOTCOMP"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico)
                If risp = FMessaggio.TipoMessaggio.No Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Checks the seed inside the body's "data" object. An empty SEED passes without comparison, a
    ''' missing SEED gives E297, and a missing data key gives E298. SuperU can override either
    ''' failure through the same yes/no question.
    ''' </summary>
    Public Function ControllaSuperSeme(Corpo As Generic.Dictionary(Of String, Object), ByRef errore As CErrore) As Boolean

        If Corpo.ContainsKey("data") Then
            ' There is no Try here, so a data value that is not a JObject throws back to the
            ' caller.
            Dim data As JObject = Corpo("data")
            ' The out value is discarded; the call serves only as a presence test for SEED.
            If data.TryGetValue("SEED", Nothing) Then
                If data("SEED").ToString <> "" Then
                    If Not ControllaSeme(Sistema, data("SEED").ToString, errore) Then Return False
                End If
            Else
                errore.CodiceErrore = "E297"
                errore.MessaggioErrore = TR("PACKNOCOMPATIBLE")
                If SuperU Then
                    Dim risp As FMessaggio.TipoMessaggio
                    risp = CBOX(TR("QUESTSEEDNOTCOMP"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico)
                    If risp = FMessaggio.TipoMessaggio.No Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            End If
        Else
            errore.CodiceErrore = "E298"
            errore.MessaggioErrore = TR("PACKNOCOMPATIBLE")
            If SuperU Then
                Dim risp As FMessaggio.TipoMessaggio
                risp = CBOX(TR("QUESTSEEDNOTCOMP"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico)
                If risp = FMessaggio.TipoMessaggio.No Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' The address of the servers that the program calls (updates, statistics, error reports, the
    ''' server message, the account, the store, the database upload, the cloud): the environment
    ''' variable ZENREREX_SERVER, or else this machine. Every server address is built on it.
    ''' </summary>
    Public ReadOnly Property IndirizzoServer As String
        Get
            Dim Indirizzo As String = Environment.GetEnvironmentVariable("ZENREREX_SERVER")
            If String.IsNullOrEmpty(Indirizzo) Then Indirizzo = "http://127.0.0.1:8765"
            Return Indirizzo.TrimEnd("/"c)
        End Get
    End Property

    ''' <summary>
    ''' One call of the server's _master service (the account and store calls of FLoginServer,
    ''' CMyIxrirex and CPaginaStore): action Azione with the further query Parametri ("&amp;name=value"),
    ''' sent as a POST of Dati in JSON when Dati is given. Returns the answer; a refusal (401 for an
    ''' unknown account) throws a WebException.
    ''' </summary>
    Public Function ChiamaServer(Azione As String, Optional Parametri As String = "", Optional Dati As Object = Nothing) As JObject
        ' Parametri is appended as is, without encoding, so it must already start with "&" and be
        ' valid in a query.
        Dim Richiesta As HttpWebRequest = CreaConnessioneHTTP(IndirizzoServer & "/_master/?action=" & Azione & Parametri)
        If Not IsNothing(Dati) Then
            ' The body is Json.NET output in UTF-8 with ContentLength set before writing. Without
            ' Dati the request keeps its default method and sends no body.
            Dim Corpo As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(Dati))
            Richiesta.Method = "POST"
            Richiesta.ContentType = "application/json"
            Richiesta.ContentLength = Corpo.Length
            Using Flusso As Stream = Richiesta.GetRequestStream()
                Flusso.Write(Corpo, 0, Corpo.Length)
            End Using
        End If
        ' GetResponse throws on an error status, and JObject.Parse throws unless the answer is a
        ' JSON object; both reach the caller.
        Using Risposta As WebResponse = Richiesta.GetResponse(), Lettore As New StreamReader(Risposta.GetResponseStream())
            Return JObject.Parse(Lettore.ReadToEnd())
        End Using
    End Function

    Public Function CreaConnessioneHTTP(Url As String) As HttpWebRequest

        ' This setting is process-wide, so it limits every later request in the program to TLS
        ' 1.2.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim httpRequest1 As HttpWebRequest = WebRequest.Create(Url)
        ' The ServicePoint is shared per host, so these limits apply to all requests to the same
        ' server.
        httpRequest1.ServicePoint.ConnectionLimit = 5
        httpRequest1.ServicePoint.MaxIdleTime = 5000
        If Proxy <> "" Then
            Dim myProxy As New System.Net.WebProxy()
            myProxy.Address = New System.Uri(Proxy & ":" & PortaProxy)
            httpRequest1.Proxy = myProxy
        End If


        Return httpRequest1

    End Function

    ''' <summary>
    ''' Empties the temp update folder and asks the server for its list of update files. It picks
    ''' the highest version for this program and language, then downloads and extracts that archive,
    ''' writes a VERS_n.TXT marker and puts upok.exe in place. Last it sets
    ''' PresenzaAggiornamentiEXE. Every exception is swallowed, so any failure just ends the check
    ''' with no message.
    ''' </summary>
    Public Sub ControllaEScaricaAggiornamento()

        Try

            SvuotaTEMPUPDATE()

            Dim Url As String

            Url = ""

            Url = IndirizzoServer & "/_updates/?ext=TXT"

            Dim req As HttpWebRequest = CreaConnessioneHTTP(Url)
            Dim response As HttpWebResponse = req.GetResponse()
            Dim readStream As New StreamReader(response.GetResponseStream())
            Dim dataReceived = readStream.ReadToEnd
            ' The answer must be a JSON array of objects that each carry a "name".
            Dim listaRisppo = JsonConvert.DeserializeObject(Of List(Of Object))(dataReceived)
            response.Close()
            readStream.Close()
            ' With an empty list there is nothing to do; the temp folder has already been emptied.
            If listaRisppo.Count = 0 Then Exit Sub

            Dim VersionePiuAlta As Integer = 0
            Dim VersionePiuAltaNome As String = ""

            For Each oggetto As JObject In listaRisppo
                ' Names split on "_": the first part must equal SiglaAggiornamento and the second
                ' the language or XX. The version is the number before the first dot in the third
                ' part, so "12.TXT" gives 12. Only a strictly higher number replaces the choice,
                ' so on a tie the first listed wins. A name with fewer than three parts throws and
                ' ends the whole check.
                Dim nome = Split(oggetto("name").ToString, "_")
                If UCase(nome(0)) = MMain.SiglaAggiornamento And (UCase(nome(1)) = UCase(MMain.NT.Lingua) Or UCase(nome(1)) = "XX") Then
                    Dim Vers = Split(nome(2), ".")
                    If VersionePiuAlta < Val(Vers(0)) Then
                        VersionePiuAlta = Val(Vers(0))
                        VersionePiuAltaNome = oggetto("name").ToString
                    End If
                End If
            Next


            ' Nothing is downloaded unless the best version is newer than the running one.
            If VersionePiuAlta > VersioneProgramma Then

                Dim Componenti = SmontaPercorso(VersionePiuAltaNome)

                Dim client As New WebClient
                ' The archive name is the NomeFile part of the chosen name plus
                ' EstensioneAggiornamento, fetched from the same _updates folder.
                client.DownloadFile(IndirizzoServer & "/_updates/" & Componenti.NomeFile & "." & MMain.EstensioneAggiornamento, PercorsoTempUpdate & Componenti.NomeFile & "." & MMain.EstensioneAggiornamento)

                Using zipLettura As ZipFile = ZipFile.Read(PercorsoTempUpdate & Componenti.NomeFile & "." & MMain.EstensioneAggiornamento)
                    zipLettura.ExtractAll(PercorsoTempUpdate)
                End Using
                ' After extraction the archive is deleted, and the marker records the version with
                ' the current time.
                IO.File.Delete(PercorsoTempUpdate & Componenti.NomeFile & "." & MMain.EstensioneAggiornamento)
                IO.File.WriteAllText(PercorsoTempUpdate & "VERS_" & VersionePiuAlta.ToString & ".TXT", Now.ToString)

                'Copio UPOK.EXE
                If IO.File.Exists(PercorsoTempUpdate & "upok.ol1") Then
                    ' upok.ol1 overwrites upok.exe in the program folder and is then deleted from
                    ' the temp folder.
                    IO.File.Copy(PercorsoTempUpdate & "upok.ol1", PercorsoProgramma & "upok.exe", True)
                    IO.File.Delete(PercorsoTempUpdate & "upok.ol1")

                    Dim Trovato As Boolean = False
                    ' Any file other than MANIFEST.TXT and this version's marker counts as
                    ' something still to install.
                    For Each file In IO.Directory.GetFiles(PercorsoTempUpdate)
                        If UCase(IO.Path.GetFileName(file)) <> "MANIFEST.TXT" And UCase(IO.Path.GetFileName(file)) <> "VERS_" & VersionePiuAlta.ToString & ".TXT" Then
                            Trovato = True
                            Exit For
                        End If
                    Next

                    ' With nothing left to install, the new version is saved at once and the temp
                    ' folder is emptied.
                    If Not Trovato Then
                        SalvaVersioneProgramma(VersionePiuAlta)
                        SvuotaTEMPUPDATE()
                    End If

                End If

                ' upok.ol1 was deleted above whenever it existed, and an emptied folder fails both
                ' tests, so the flag ends up True only when the program's own .ol1 file is still
                ' waiting.
                If IO.File.Exists(PercorsoTempUpdate & MMain.NomeProgramma & ".ol1") Or IO.File.Exists(PercorsoTempUpdate & "upok.ol1") Then
                    MMain.PresenzaAggiornamentiEXE = True
                Else
                    MMain.PresenzaAggiornamentiEXE = False
                End If

            End If


        Catch ex As Exception

        End Try

    End Sub

End Class
