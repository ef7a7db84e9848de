' Saves data packages as plain JSON text or as a password-protected zip, and holds small shared
' helpers: a localized link opener, modal input and message dialogs, a month-name parameter,
' log-file writing and pasting copied rows into a grid table. For the zip form, SalvaPacchetto
' first calls InserisciFileXEsportazione, which adds each referenced binary file as a zip entry
' and appends its metadata under the "file" key of the same dictionary. Only after that is the
' dictionary serialized, so the JSON describes the files it travels with. The functions that take
' a CErrore reset it on entry and fill in a code and message on failure, returning False.
Imports System.IO
Imports Newtonsoft.Json

Partial Friend Class CPocketSell

    Public Function SalvaPacchetto(ByVal PercorsoFile As String, ByVal Pacchetto As Dictionary(Of String, Object), ByRef errore As CErrore, Optional ByVal listafilecampi As Dictionary(Of String, List(Of Object())) = Nothing) As Boolean
        'salva il pacchetto nel file indicato
        errore.Reset()

        ' Any exception from path parsing, writing or zipping ends here with code E365C. An
        ' extension that matches none of the three branches writes nothing and still returns True.
        Try
            Dim infofile As DatPercorsoFile = NT.SmontaPercorso(PercorsoFile)

            If LCase(infofile.EstensioneFile) = "txt" Then
                '.txt
                Dim sPacc As String = JsonConvert.SerializeObject(Pacchetto)
                File.WriteAllText(PercorsoFile, sPacc)
            ElseIf LCase(infofile.EstensioneFile) = EstensionePacchetto Then
                '.bix
                Dim zip As New Ionic.Zip.ZipFile
                ' The inner Finally disposes the archive on every exit, including the early Return
                ' False when file insertion fails.
                Try

                ' The file insertion must come before serialization, because it adds the "file"
                ' metadata list to Pacchetto.
                If Not IsNothing(listafilecampi) Then
                    If Not Me.InserisciFileXEsportazione(Me.Sistema, zip, Pacchetto, listafilecampi, errore) Then
                        Return False
                    End If
                End If

                Dim sPacc As String = JsonConvert.SerializeObject(Pacchetto)

                ' The JSON is staged in a temporary file so it can be added to the archive as the
                ' entry "estrazione.txt" at the archive root, since the directory argument is
                ' empty.
                If File.Exists(NT.PercorsoTemp & "estrazione.txt") Then
                    File.Delete(NT.PercorsoTemp & "estrazione.txt")
                End If
                File.WriteAllText(NT.PercorsoTemp & "estrazione.txt", sPacc)
                zip.AddFile(NT.PercorsoTemp & "estrazione.txt", "")
                zip.Password = "dif33"

                zip.Save(PercorsoFile)
                zip.Dispose()
                ' Setting zip to Nothing after the explicit Dispose stops the Finally block from
                ' disposing it a second time.
                zip = Nothing
                Finally
                    If Not IsNothing(zip) Then zip.Dispose()
                End Try
            ElseIf LCase(infofile.EstensioneFile) = "ec" & LCase(EstensionePacchetto) Then
                '.ecbix - esportazione cliente
                Dim sPacc As String = JsonConvert.SerializeObject(Pacchetto)
                ' Unlike the .txt branch, this one writes with an explicit UTF8 encoding.
                File.WriteAllText(PercorsoFile, sPacc, System.Text.Encoding.UTF8)
            End If
        Catch EX As Exception
            errore.CodiceErrore = "E365C"
            errore.MessaggioErrore = EX.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Each listed file is added to the zip z, and a metadata dictionary is appended to
    ''' Pacchetto("file"). That list is created only when the first file is found, so a package with
    ''' no files has no "file" key. A file whose bytes come back as Nothing is skipped without
    ''' error.
    ''' </summary>
    Private Function InserisciFileXEsportazione(ByVal Sistema As CSistema, ByVal z As Ionic.Zip.ZipFile, ByVal Pacchetto As Dictionary(Of String, Object), ByVal listafilecampi As Dictionary(Of String, List(Of Object())), ByRef errore As CErrore) As Boolean
        'vengono passati solo i campi *welcome*, che non passano per la tabella lo_file
        errore.Reset()

        Try
            Dim ListaKey As New List(Of String)(listafilecampi.Keys)
            Dim gguid As String = ""

            ' All lo_file rows are loaded once and filtered in memory with Select for each file.
            ' When several rows match, only the first is used.
            Dim datilofile As System.Data.DataTable = Sistema.Tabella("SELECT * FROM lo_file")

            'prima i file generici dell'archivio, poi quelli dei campi del data grid
            For Each Tabella As String In ListaKey
                If Tabella = "*welcome*" Then
                    ' n from 1 to 6 gives the identifiers welcome, welcome1, …, welcome5, each
                    ' stored in the zip as that name plus ".png".
                    For n As Integer = 1 To 6
                        If n = 1 Then
                            gguid = "welcome"
                        ElseIf n = 2 Then
                            gguid = "welcome1"
                        ElseIf n = 3 Then
                            gguid = "welcome2"
                        ElseIf n = 4 Then
                            gguid = "welcome3"
                        ElseIf n = 5 Then
                            gguid = "welcome4"
                        ElseIf n = 6 Then
                            gguid = "welcome5"
                        End If

                        Dim dr() As System.Data.DataRow = datilofile.Select("gguidrif='" & gguid & "'")
                        If dr.Count > 0 Then
                            Dim file() As Byte = MMain.DB.RecuperaFile(Sistema, "*welcome*", gguid)
                            If Not IsNothing(file) Then
                                If Not Pacchetto.ContainsKey("file") Then
                                    Pacchetto.Add("file", New List(Of Object))
                                End If

                                z.AddEntry(gguid & ".png", file)

                                Dim DatiFile As New Dictionary(Of String, Object)
                                DatiFile.Add("gguid", dr(0).Item("gguid"))
                                DatiFile.Add("tid", dr(0).Item("tid"))
                                DatiFile.Add("uta", dr(0).Item("uta"))
                                DatiFile.Add("ut", dr(0).Item("ut"))
                                DatiFile.Add("arc", dr(0).Item("arc"))
                                DatiFile.Add("tablename", "*welcome*")
                                DatiFile.Add("fieldname", "")
                                DatiFile.Add("gguidrec", "")
                                DatiFile.Add("gguidrif", gguid)
                                ' Files of the *welcome* kind are always recorded as images, with
                                ' no field or record reference.
                                DatiFile.Add("type", CDati.CTEMPFile.TipoFile.Immagine)
                                DatiFile.Add("filename", dr(0).Item("filename"))
                                ' Pacchetto.Item("file") is typed Object, so this Add is
                                ' late-bound onto the List(Of Object) created above.
                                Pacchetto.Item("file").Add(DatiFile)
                            End If
                        End If
                    Next
                Else
                    ' Each CampoFile holds the field name at index 0 and its field type at index
                    ' 1.
                    For Each CampoFile() As Object In listafilecampi(Tabella)
                        'recupera i gguid dei file
                        Dim dativalfilecampi As DataTable = Sistema.Tabella("SELECT gguid," & CampoFile(0) & " FROM " & Tabella & " WHERE " & CampoFile(0) & "<> ''")
                        For Each dr As DataRow In dativalfilecampi.Rows
                            Dim jsonDtVal As String = dr.Item(CampoFile(0))
                            ' Each non-empty field value is JSON whose "gguidfile" entry links the
                            ' record to its row in lo_file via gguidrif.
                            Dim datiCelleFilecampi As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(jsonDtVal)

                            Dim dr2() As System.Data.DataRow = datilofile.Select("gguidrif='" & datiCelleFilecampi.Item("gguidfile") & "'")

                            If dr2.Count > 0 Then
                                Dim file() As Byte = MMain.DB.RecuperaFile(Sistema, Tabella, datiCelleFilecampi.Item("gguidfile"))
                                If Not IsNothing(file) Then
                                    If Not Pacchetto.ContainsKey("file") Then
                                        Pacchetto.Add("file", New List(Of Object))
                                    End If

                                    gguid = datiCelleFilecampi.Item("gguidfile")

                                    ' The entry name is gguidfile plus the extension of the stored
                                    ' filename. For example, "abc" with filename "foto.jpg"
                                    ' becomes "abc.jpg". If there is no filename or no extension,
                                    ' the bare identifier is used.
                                    If dr2(0).Item("filename") <> "" Then
                                        Dim infofile As DatPercorsoFile = SmontaPercorso(dr2(0).Item("filename"))
                                        If infofile.EstensioneFile <> "" Then
                                            gguid = gguid & "." & infofile.EstensioneFile
                                        End If
                                    End If

                                    z.AddEntry(gguid, file)

                                    Dim DatiFile As New Dictionary(Of String, Object)
                                    DatiFile.Add("gguid", dr2(0).Item("gguid"))
                                    DatiFile.Add("tid", dr2(0).Item("tid"))
                                    DatiFile.Add("uta", dr2(0).Item("uta"))
                                    DatiFile.Add("ut", dr2(0).Item("ut"))
                                    DatiFile.Add("arc", dr2(0).Item("arc"))
                                    DatiFile.Add("tablename", Trim(dr2(0).Item("tablename")))
                                    DatiFile.Add("fieldname", CampoFile(0))
                                    DatiFile.Add("gguidrec", Trim(dr.Item("gguid")))
                                    DatiFile.Add("gguidrif", Trim(dr2(0).Item("gguidrif")))
                                    ' Image and signature fields map to the image file type and
                                    ' File fields to the file type. Any other field type keeps the
                                    ' type stored in lo_file.
                                    If CampoFile(1) = CDati.TipoCampo.Immagine Or CampoFile(1) = CDati.TipoCampo.Firma Then
                                        DatiFile.Add("type", CDati.CTEMPFile.TipoFile.Immagine)
                                    ElseIf CampoFile(1) = CDati.TipoCampo.File Then
                                        DatiFile.Add("type", CDati.CTEMPFile.TipoFile.File)
                                    Else
                                        DatiFile.Add("type", dr2(0).Item("type"))
                                    End If
                                    DatiFile.Add("filename", Trim(dr2(0).Item("filename")))
                                    Pacchetto.Item("file").Add(DatiFile)
                                End If
                            End If
                        Next
                    Next
                End If
            Next
        Catch EX As Exception
            errore.CodiceErrore = "E365DD"
            errore.MessaggioErrore = EX.Message
            Return False
        End Try

        Return True
    End Function

    Public Function LinkRedirect(ByVal Link As String, ByRef errore As CErrore) As Boolean
        errore.Reset()
        Try
            Dim linktrad As String = ""

            ' A language suffix is appended to the link. For example, "guida" becomes "guida_it"
            ' for Italian or "guida_es" for Spanish, and any other language gets "_en".
            Select Case NT.Lingua
                Case "it"
                    linktrad = Link & "_it"
                Case "es"
                    linktrad = Link & "_es"
                Case Else
                    linktrad = Link & "_en"
            End Select

            If linktrad <> "" Then
                ' Process.Start hands the URL under IndirizzoServer's "/r/" path to the system's
                ' default handler.
                System.Diagnostics.Process.Start(IndirizzoServer & "/r/" & linktrad)
            End If
        Catch EX As Exception
            errore.CodiceErrore = "E365B"
            errore.MessaggioErrore = EX.Message
            Return False
        End Try
        Return True
    End Function

    Public Function CINPUT(ByVal Messaggio As String, Optional ByVal ValoreDefault As String = "", Optional ByVal Password As Boolean = False) As String
        Dim finput As New FInputBox
        finput.Imposta(Messaggio, ValoreDefault, Password)
        ' ShowDialog blocks until the dialog closes, so Valore is read only after the user has
        ' finished. The form is disposed before returning.
        finput.ShowDialog()
        Dim r As String = finput.Valore
        finput.Dispose()
        Return r
    End Function

    Public Function CPARAMETRO(ByVal Chiave As String) As String
        'KEY:$monthname
        If LCase(Chiave) = "$monthname" Then
            ' The match is case-insensitive. The result is the current month's full name in lower
            ' case, as produced by MonthName for the current culture.
            Return LCase(MonthName(Now.Date.Month, False)) 'nome del mese attuale
        End If

        ' Any other key gives an empty string rather than an error.
        Return "" 'chiave non trovata
    End Function

    Public Function CBOX(ByVal Messaggio As String, ByVal Pulsanti As FMessaggio.TipoPulsanti, ByVal Icona As FMessaggio.TipoIcona) As FMessaggio.TipoMessaggio
        Dim fmessaggio As New FMessaggio
        fmessaggio.Imposta(Messaggio, Pulsanti, Icona)
        fmessaggio.ShowDialog()
        ' The chosen button is read after the modal dialog closes, and before Dispose releases the
        ' form.
        Dim r As FMessaggio.TipoMessaggio = fmessaggio.Valore
        fmessaggio.Dispose()
        Return r
    End Function

    ''' <summary>
    ''' Deletion errors are swallowed, so a locked or missing log file never reaches the caller.
    ''' </summary>
    Public Sub EliminaFileLog(ByVal NomeFile As String)
        Try
            If File.Exists(NomeFile) Then
                File.Delete(NomeFile)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SalvaFileLog(ByVal NomeFile As String, ByVal Riga As String)
        Try
            If Not IO.File.Exists(NomeFile) Then
                Using sw As StreamWriter = IO.File.CreateText(NomeFile)
                    ' Each line is the current date and time, three spaces and the text. Both
                    ' branches use the same format, and write errors are ignored.
                    sw.WriteLine(Now.ToString & "   " & Riga)
                End Using
            Else
                Using sw As StreamWriter = IO.File.AppendText(NomeFile)
                    sw.WriteLine(Now.ToString & "   " & Riga)
                End Using
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Pastes the rows held in RigheCopiate directly after the focused grid row. The rows after the
    ''' focus are lifted out, the pasted rows are added, and then the lifted rows are put back. For
    ''' example, with rows A,B,C,D, the focus on B and X,Y copied, the result is A,B,X,Y,C,D. With
    ''' no focused row, nothing is lifted out.
    ''' </summary>
    Public Function IncollaRigheTabellaGenerica(ByVal Tabella As CTabella, ByRef errore As CErrore) As Boolean
        errore.Reset()

        Try
            ' Grid refresh is suspended during the rebuild. The inner Finally always resumes it,
            ' even when an exception leads to E365.
            Tabella.VistaGriglia.BeginDataUpdate()
            Try

            Dim NewRows As New List(Of System.Data.DataRow)

            Dim rigaatt As DataRow = Tabella.VistaGriglia.GetDataRow(Tabella.VistaGriglia.FocusedRowHandle)
            If Not IsNothing(rigaatt) Then

                Dim spostaggio As Boolean = False
                Dim RigheDaTogliere As New List(Of DataRow)
                For Each dr As DataRow In Tabella.TabellaDati.Rows
                    ' Deleted rows are skipped throughout because their values can no longer be
                    ' read, and they stay where they are.
                    If dr.RowState <> DataRowState.Deleted Then
                        If spostaggio = True Then
                            Dim NewRiga As DataRow = Tabella.TabellaDati.NewRow
                            ' The values are copied into a new detached row before the original is
                            ' removed, so they survive its removal. The removals are collected in
                            ' a list because the Rows collection cannot change while it is being
                            ' enumerated.
                            NewRiga.ItemArray = dr.ItemArray
                            NewRows.Add(NewRiga)
                            RigheDaTogliere.Add(dr)
                        End If
                        If dr.Equals(rigaatt) Then
                            spostaggio = True
                        End If
                    End If
                Next

                For Each dr As DataRow In RigheDaTogliere
                    If dr.RowState <> DataRowState.Deleted Then
                        Tabella.TabellaDati.Rows.Remove(dr)
                    End If
                Next
            End If

            For Each dr As DataRow In RigheCopiate
                If dr.RowState <> DataRowState.Deleted Then
                    Dim nr As DataRow = Tabella.AggiungiRiga(True)
                    For Each ColNamedr As DataColumn In dr.Table.Columns
                        ' gguid and tid are not copied. The new row keeps the identity given by
                        ' AggiungiRiga and gets a fresh tid from NTID. Columns missing from the
                        ' target table are skipped.
                        If ColNamedr.ColumnName <> "gguid" And ColNamedr.ColumnName <> "tid" Then
                            If nr.Table.Columns.Contains(ColNamedr.ColumnName) Then
                                nr.Item(ColNamedr.ColumnName) = dr.Item(ColNamedr.ColumnName)
                            End If
                        End If
                    Next
                    If nr.Table.Columns.Contains("tid") Then nr.Item("tid") = NTID()
                    ' Pasted rows are flagged NN when the table has that column.
                    If nr.Table.Columns.Contains("NN") Then nr.Item("NN") = True
                End If
            Next

            ' The rows that followed the focused row go back after the pasted ones.
            For Each dr As DataRow In NewRows
                Tabella.TabellaDati.Rows.Add(dr)
            Next

            ' Renumbering runs last, once pasted and lifted rows are all in their final order.
            RinumeraRighe(Tabella)

            Finally
                Tabella.VistaGriglia.EndDataUpdate()
            End Try
        Catch EX As Exception
            errore.CodiceErrore = "E365"
            errore.MessaggioErrore = EX.Message
            Return False
        End Try

        Return True
    End Function


End Class
