Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BCrypt.Net.BCrypt
Imports MoonSharp.Interpreter
Imports System.IO
Imports DevExpress.XtraEditors

Partial Friend Class CDati

#Region "Gestione dettagli"


    ''' <summary>
    ''' Saves a detail record's fields to its table and returns False with errore filled at the
    ''' first failing step, or True when every step succeeds. A record whose gguid is empty or six
    ''' characters long first gets a skeleton row from an INSERT. For such new records, empty
    ''' counter fields are then filled: locally through ValoreNuovoContatore when Sistema.Cloud is
    ''' off, or through CSincro when it is on and SincronizzaSuSalva is set, with counter scripts
    ''' run after each fill. Next come one UPDATE with only the changed columns, the pending file
    ''' and image operations, the ValoreCampoOLD reset, the so_counters writes and the ripartitori
    ''' checks, in that order.
    ''' </summary>
    Public Function SalvaCampiDettaglio(ByVal Dettaglio As IDettaglio, ByVal Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean

        ' errore is reset at the start, and every failing branch below fills it before returning
        ' False.
        errore.Reset()

        Try

            ' Collects {field name, value} pairs for changed check fields; it is read only at the
            ' end, against Sistema.ConfermeRipartitori.
            Dim ElencoINSERT As New List(Of Object())
            ' Counter rows to write to so_counters after the detail is saved: offline entries are
            ' {gguid, valore}, online entries are {gguid, numero, data}, and only indexes 0 and 1
            ' are used when writing.
            Dim ElencoCounters As New List(Of Object())
            ' The keys are copied into a list, so the later loops walk a snapshot instead of
            ' enumerating the dictionary itself.
            Dim ElencoCampi As New List(Of String)(Dettaglio.ElencoCampi.Keys)

            'Determino se il dettaglio è nuovo
            Dim Nuovo As Boolean = False


            ' The row is treated as new when gguid is empty or exactly six characters long; a
            ' 36-character Guid string counts as existing. VB's Or evaluates both sides.
            If Dettaglio.ElencoCampi("gguid").ValoreCampo = "" Or Len(Dettaglio.ElencoCampi("gguid").ValoreCampo) = 6 Then

                NT.SalvaFileLog(NT.PercorsoProgramma & "save_log.txt", "    INTESTO NUOVO DETTAGLIO")

                'INSERT del ind
                Dettaglio.ElencoCampi("ind").ValoreCampo = DB.RecuperaIND(Dettaglio.NomeTabella, Sistema)

                Dim piu As Guid = Guid.NewGuid
                Dim ggp As String = piu.ToString

                ' The info table always uses this fixed gguid, and the existing row with that key
                ' is deleted first, so the INSERT cannot meet a duplicate key.
                If Dettaglio.NomeTabella = "info" Then
                    ggp = "00000000-0000-1111-1111-000000000000"
                    If Not Sistema.EseguiSQL("DELETE FROM [info] WHERE gguid='00000000-0000-1111-1111-000000000000'", errore, "124B", False) Then
                        Return False
                    End If
                End If
                ' Inserts a skeleton row holding the creation columns, the ind just fetched and
                ' fixed defaults; every other column is filled by the UPDATE built later, which
                ' finds this row through the gguid assigned just below.
                If Not Sistema.EseguiSQL("INSERT INTO " & Dettaglio.NomeTabella & "(gguid,utc,tidc,uta,eli,arc,ind,tap,gguidp,dsp,dsc,dsq1,dsq2)" &
                                                        " VALUES ('" & ggp & "','" & NT.CONVAP(Sistema.NomeUtente) & "'," & NT.NTID & ",'" & NT.CONVAP(Dettaglio.ElencoCampi("uta").ValoreCampo) & "',0,0," & Dettaglio.ElencoCampi("ind").ValoreCampo & ",'','','','',0,0)", errore, "124", False) Then
                    Return False
                End If

                ' Setting both the current and the OLD value keeps gguid from looking changed. In
                ' any case, gguid is excluded from the UPDATE.
                Dettaglio.ElencoCampi("gguid").ValoreCampo = ggp
                Dettaglio.ElencoCampi("gguid").ValoreCampoOLD = ggp
                ' Blanking the OLD user makes ut differ from the value assigned below, so ut is
                ' written for a new row unless the user name is itself empty.
                Dettaglio.ElencoCampi("ut").ValoreCampoOLD = ""

                Nuovo = True

            End If

            'Assegno il nuovo TID e l'utente
            Dettaglio.ElencoCampi("tid").ValoreCampo = NT.NTID
            ' tid and ut are reassigned on every save, new or existing, so they are written
            ' whenever they differ from their OLD values.
            Dettaglio.ElencoCampi("ut").ValoreCampo = Sistema.NomeUtente

            'Aggiorno i contatori in offline
            If Not Sistema.Cloud Then

                ' Offline counters are assigned only to rows created in this call.
                If Nuovo = True Then

                    NT.SalvaFileLog(NT.PercorsoProgramma & "save_log.txt", "    AGGIORNO CONTATORI OFFLINE")

                    For Each nomecounter As String In Dettaglio.Contatori
                        ' A counter is filled only when its value is empty and equal to its OLD
                        ' value, so a number already typed or loaded is kept.
                        If Dettaglio.ElencoCampi(nomecounter).ValoreCampo = Dettaglio.ElencoCampi(nomecounter).ValoreCampoOLD And Dettaglio.ElencoCampi(nomecounter).ValoreCampo = "" Then

                            ' The gcounter parameter holds the gguid of the so_counters row that
                            ' this field draws from.
                            Dim gguidcounter As String = Dettaglio.ElencoCampi(nomecounter).Parametri("gcounter").ToString
                            Dim valore As Single = 0

                            ' valore, as it stands after this call, is the number later written to
                            ' countervalue for this counter.
                            Dettaglio.ElencoCampi(nomecounter).ValoreCampo = ValoreNuovoContatore(Sistema, gguidcounter, valore)

                            ' Controllo(True) pushes the new value into the bound control, when
                            ' the field has one.
                            If Not IsNothing(Dettaglio.ElencoCampi(nomecounter).Controllo) Then Dettaglio.ElencoCampi(nomecounter).Controllo(True) = Dettaglio.ElencoCampi(nomecounter).ValoreCampo

                            ' CambioValoreCampoDettaglio is called after every value this method
                            ' assigns to a field.
                            NT.CambioValoreCampoDettaglio(Dettaglio, Dettaglio.ElencoCampi(nomecounter))

                            'Salvo il contatore
                            ElencoCounters.Add(New Object() {gguidcounter, valore})

                            'Eseguo lo script C#
                            If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.AcquisizioneContatoreScheda) Then
                                ' If the C# script for this table fails, the error is only shown
                                ' and the save goes on. A failing Lua script below aborts the save
                                ' instead.
                                Dim script As IScript = Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.AcquisizioneContatoreScheda)
                                If script.Execute(FM, NT, DB, Dettaglio, errore) = False Then
                                    If Not IsNothing(FM) Then FM.VisualizzaErrore(errore.MessaggioErrore)
                                End If
                            End If

                            'Eseguo lo script LUA
                            If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.AcquisizioneContatoreScheda) Then
                                For Each cs As CLUA.CScriptLUA In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.AcquisizioneContatoreScheda)
                                    ' The dataview global of each Lua script is pointed at this
                                    ' Dettaglio before it runs.
                                    DirectCast(cs.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                                    If LUA.Esegui(cs, errore, True) = False Then
                                        Return False
                                    End If
                                Next
                            End If


                        End If
                    Next

                End If

            Else
                ' In cloud mode, counters are fetched only for new rows, and only when
                ' SincronizzaSuSalva is set; otherwise counter fields stay as they are.
                If Nuovo = True And Sistema.SincronizzaSuSalva Then

                    NT.SalvaFileLog(NT.PercorsoProgramma & "save_log.txt", "    AGGIORNO CONTATORI ONLINE")

                    ' Each element carries the counter gguid under "gguid", the field under
                    ' "campo" and, optionally, the linked date field under "campodata".
                    Dim ElencoCounters2 As New List(Of Dictionary(Of String, Object))

                    For Each nomecounter As String In Dettaglio.Contatori
                        If Dettaglio.ElencoCampi(nomecounter).ValoreCampo = Dettaglio.ElencoCampi(nomecounter).ValoreCampoOLD And Dettaglio.ElencoCampi(nomecounter).ValoreCampo = "" Then

                            Dim Elemento As New Dictionary(Of String, Object)
                            Elemento.Add("gguid", Dettaglio.ElencoCampi(nomecounter).Parametri("gcounter").ToString)
                            Elemento.Add("campo", Dettaglio.ElencoCampi(nomecounter))

                            ' cmpsync names a date field to align with the counter's date. The
                            ' name goes through NT.NPAR before the lookup, and a name with no
                            ' matching field is silently skipped.
                            If Dettaglio.ElencoCampi(nomecounter).Parametri.ContainsKey("cmpsync") Then
                                Dim tempnome As String = ""
                                tempnome = Dettaglio.ElencoCampi(nomecounter).Parametri("cmpsync").ToString
                                If tempnome <> "" Then
                                    If Dettaglio.ElencoCampi.ContainsKey(NT.NPAR(tempnome)) Then
                                        Elemento.Add("campodata", Dettaglio.ElencoCampi(NT.NPAR(tempnome)))
                                    End If
                                End If
                            End If

                            ElencoCounters2.Add(Elemento)

                        End If
                    Next

                    ' The warning and the CSincro instance are created only when at least one
                    ' counter needs fetching.
                    If ElencoCounters2.Count > 0 Then

                        If Not IsNothing(FM) Then FM.VisualizzaWarning(NT.TR("DOWNCOUNTER"))
                        Dim snc As CSincro = New CSincro

                        For Each Elemento As Dictionary(Of String, Object) In ElencoCounters2

                            ' A Nothing result shows the error as a warning and leaves that field
                            ' empty; the loop moves on to the next counter.
                            Dim valorecounter As Dictionary(Of String, Object) = snc.RecuperaValoreContatore(NT.AccountMCP(NT.AccountAttuale), Sistema, Elemento("gguid"), errore)

                            If IsNothing(valorecounter) Then
                                If Not IsNothing(FM) Then FM.VisualizzaWarning(errore.MessaggioErrore)
                            Else


                                ' The field takes the result's "valore", while the entry added to
                                ' ElencoCounters stores "numero", and that is the number written
                                ' to so_counters.
                                DirectCast(Elemento("campo"), CCampoControllo).ValoreCampo = valorecounter("valore").ToString
                                If Not IsNothing(DirectCast(Elemento("campo"), CCampoControllo).Controllo) Then DirectCast(Elemento("campo"), CCampoControllo).Controllo(True) = DirectCast(Elemento("campo"), CCampoControllo).ValoreCampo

                                NT.CambioValoreCampoDettaglio(Dettaglio, DirectCast(Elemento("campo"), CCampoControllo))

                                'Salvo il contatore
                                ElencoCounters.Add(New Object() {Elemento("gguid"), valorecounter("numero"), valorecounter("data")})

                                'Controllo la data
                                If Elemento.ContainsKey("campodata") Then

                                    ' The counter's "data" is converted by NT.NumToTid to a Date
                                    ' and compared with the linked field.
                                    Dim datacounter As Date = NT.NumToTid(valorecounter("data"))

                                    'Controlle diversità fra la data e il campo
                                    Dim diversita As Boolean = False

                                    ' A date field holding Nothing or DBNull is overwritten with
                                    ' the counter date without asking.
                                    If IsNothing(DirectCast(Elemento("campodata"), CCampoControllo).ValoreCampo) Then
                                        diversita = True
                                    End If
                                    If IsDBNull(DirectCast(Elemento("campodata"), CCampoControllo).ValoreCampo) Then
                                        diversita = True
                                    End If

                                    If diversita Then

                                        DirectCast(Elemento("campodata"), CCampoControllo).ValoreCampo = NT.NumToTid(valorecounter("data"))
                                        If Not IsNothing(DirectCast(Elemento("campodata"), CCampoControllo).Controllo) Then DirectCast(Elemento("campodata"), CCampoControllo).Controllo(True) = DirectCast(Elemento("campodata"), CCampoControllo).ValoreCampo

                                        NT.CambioValoreCampoDettaglio(Dettaglio, DirectCast(Elemento("campodata"), CCampoControllo))

                                    Else

                                        Dim datadadb As Date = DirectCast(Elemento("campodata"), CCampoControllo).ValoreCampo
                                        ' Only day, month and year are compared. A field at 10:00
                                        ' and a counter date at 18:00 on the same day raise no
                                        ' prompt.
                                        If datadadb.Day <> datacounter.Day Or datadadb.Month <> datacounter.Month Or datadadb.Year <> datacounter.Year Then

                                            ' In the message template, *A* becomes the counter
                                            ' date and *B* the field date. Both "\n" and "*n*"
                                            ' become line breaks.
                                            Dim messaggiodata As String = Replace(NT.TR("CHANGEDATECLOUD"), "\n", vbNewLine)
                                            messaggiodata = Replace(messaggiodata, "*A*", datacounter.ToShortDateString)
                                            messaggiodata = Replace(messaggiodata, "*B*", datadadb.ToShortDateString)
                                            messaggiodata = Replace(messaggiodata, "*n*", vbNewLine)

                                            ' The counter date replaces the field date only on
                                            ' Yes. Otherwise the field keeps its date and the save
                                            ' continues.
                                            If NT.CBOX(messaggiodata, FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.Si Then

                                                DirectCast(Elemento("campodata"), CCampoControllo).ValoreCampo = NT.NumToTid(valorecounter("data"))
                                                If Not IsNothing(DirectCast(Elemento("campodata"), CCampoControllo).Controllo) Then DirectCast(Elemento("campodata"), CCampoControllo).Controllo(True) = DirectCast(Elemento("campodata"), CCampoControllo).ValoreCampo

                                                NT.CambioValoreCampoDettaglio(Dettaglio, DirectCast(Elemento("campodata"), CCampoControllo))

                                            End If

                                        End If

                                    End If

                                End If

                                'Eseguo lo script C#
                                If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.AcquisizioneContatoreScheda) Then
                                    ' On the cloud path only the C# script runs for each fetched
                                    ' counter; there is no Lua step here.
                                    Dim script As IScript = Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & CEditorScript.TipoScript.AcquisizioneContatoreScheda)
                                    If script.Execute(FM, NT, DB, Dettaglio, errore) = False Then
                                        If Not IsNothing(FM) Then FM.VisualizzaErrore(errore.MessaggioErrore)
                                    End If
                                End If

                            End If

                        Next

                    End If

                End If
            End If

            'Genei la stringa SQL per salvare il dettaglio
            NT.SalvaFileLog(NT.PercorsoProgramma & "save_log.txt", "    CREO STRINGA SQL DETTAGLIO DA SALVARE")
            ' Eseguito records whether any column was appended. Without columns, the trimmed
            ' string would be "UPDATE t SET WHERE …", so the statement is skipped.
            Dim strSQLSave As String = "UPDATE " & Dettaglio.NomeTabella & " SET "
            Dim Eseguito As Boolean = False

            For Each Chiave As String In ElencoCampi

                Dim campo As CCampoControllo = Dettaglio.ElencoCampi.Item(Chiave)

                'Controllo i campi data per tipo di campo
                If campo.TipoCampo = TipoCampo.Data Then

                    ' Date fields are compared with DBNull in mind. Old set and new DBNull writes
                    ' the null; both set and different writes the new date; old DBNull and new set
                    ' writes it; both DBNull writes nothing.
                    If Not IsDBNull(campo.ValoreCampoOLD) Then

                        If IsDBNull(campo.ValoreCampo) Then

                            Eseguito = True
                            strSQLSave = strSQLSave & "[" & campo.NomeCampo & "]" & "=" & DB.PreparaCampoXSQL(campo.TipoCampo, Sistema.TipoDB, campo.ValoreCampo) & ","

                        Else

                            If campo.ValoreCampo <> campo.ValoreCampoOLD Then

                                Eseguito = True
                                strSQLSave = strSQLSave & "[" & campo.NomeCampo & "]" & "=" & DB.PreparaCampoXSQL(campo.TipoCampo, Sistema.TipoDB, campo.ValoreCampo) & ","

                            End If

                        End If

                    Else

                        If Not IsDBNull(campo.ValoreCampo) Then

                            Eseguito = True
                            strSQLSave = strSQLSave & "[" & campo.NomeCampo & "]" & "=" & DB.PreparaCampoXSQL(campo.TipoCampo, Sistema.TipoDB, campo.ValoreCampo) & ","

                        End If

                    End If

                End If

                ' Other fields skip Separatore and Pulsante, which have no column, and also skip
                ' DBNull values, so a non-date field cleared to DBNull is not written here.
                If campo.TipoCampo <> TipoCampo.Separatore And campo.TipoCampo <> TipoCampo.Pulsante And Not IsDBNull(campo.ValoreCampo) And campo.TipoCampo <> TipoCampo.Data Then

                    Dim nmc As String = Dettaglio.ElencoCampi(Chiave).NomeCampo

                    'Aggiorno solo i campi che hanno subito una modifica o che non hanno il valore precedente
                    If campo.ValoreCampo <> campo.ValoreCampoOLD Or IsNothing(campo.ValoreCampoOLD) Then

                        ' gguid, tidc and utc are never rewritten; the INSERT sets them, or they
                        ' are left as loaded.
                        If Not campo.NomeCampo = "gguid" And Not campo.NomeCampo = "tidc" And Not campo.NomeCampo = "utc" Then
                            Eseguito = True
                            strSQLSave = strSQLSave & "[" & campo.NomeCampo & "]" & "=" & DB.PreparaCampoXSQL(campo.TipoCampo, Sistema.TipoDB, campo.ValoreCampo) & ","
                        End If

                        'Aggiunta lista dei checkbox da aggiornare
                        If campo.TipoCampo = TipoCampo.Check Then
                            ElencoINSERT.Add(New Object() {campo.NomeCampo, campo.ValoreCampo})
                        End If

                    End If

                End If

            Next

            ' Mid drops the trailing comma. "UPDATE t SET [a]=1," becomes "UPDATE t SET [a]=1
            ' WHERE gguid='…'".
            strSQLSave = Mid(strSQLSave, 1, Len(strSQLSave) - 1) & " WHERE gguid='" & NT.CONVAP(Dettaglio.ElencoCampi("gguid").ValoreCampo) & "'"

            'Salvo il dettaglio
            If Eseguito Then
                If Not Sistema.EseguiSQL(strSQLSave, errore, "126", False) Then
                    Return False
                End If
            End If


            'Inserisco o elimino le immagini nella tabella sep_blobs
            NT.SalvaFileLog(NT.PercorsoProgramma & "save_log.txt", "    GESTISCO SALVATAGGIO IMMAGGINI E FILE")
            ' Keys are copied so that the loop reads a snapshot of ElencoTEMPFile.
            Dim ElencoInserts As New List(Of String)(Dettaglio.ElencoTEMPFile.Keys)

            For Each elemento As String In ElencoInserts

                Dim temp As CTEMPFile = Dettaglio.ElencoTEMPFile.Item(elemento)
                ' Inserting covers both a new file and a replacement; a replacement is recognised
                ' by a non-empty GGUIDRifOLD.
                If temp.Operazione = CTEMPFile.TipoOperazione.Inserimento Then

                    'inserimento sul campo testo del nome file
                    If temp.Tipo = CTEMPFile.TipoFile.File Then
                        ' For files, the file name goes into the file_<NomeCampo> column of the
                        ' detail table itself.
                        If Not Sistema.EseguiSQL("UPDATE " & Dettaglio.NomeTabella &
                                                 " SET file_" & temp.NomeCampo &
                                                 "='" & NT.CONVAP(temp.NomeFile) &
                                                 "' WHERE gguid='" & NT.CONVAP(Dettaglio.ElencoCampi("gguid").ValoreCampo) &
                                                 "'", errore, "171", False) Then
                            Return False
                        End If
                    End If

                    If temp.Tipo = CTEMPFile.TipoFile.Immagine Then
                        If Not IsNothing(temp.Thumb) Then
                            Dim img As Image
                            ' The thumbnail is scaled to 120 by 120 and bound to @f in
                            ' thumb_<NomeCampo>. Finally disposes of the scaled image even when
                            ' SalvaFile fails or throws.
                            img = NT.ScalaImmagine(temp.Thumb, 120, 120, False)
                            Try
                                If Not Sistema.SalvaFile("UPDATE " & Dettaglio.NomeTabella & " SET thumb_" & temp.NomeCampo & "=@f WHERE GGUID='" & NT.CONVAP(Dettaglio.ElencoCampi("gguid").ValoreCampo) & "'", CDati.CTEMPFile.TipoFile.Immagine, img, Dettaglio.ElencoCampi("gguid").ValoreCampo, True, errore) Then
                                    Return False
                                End If
                            Finally
                                img.Dispose()
                            End Try
                        End If
                    End If

                    'Cancello le immagini vecchie in caso di modifica
                    If Dettaglio.ElencoTEMPFile(elemento).GGUIDRifOLD <> "" Then
                        ' On replacement, the old blob under GGUIDRifOLD is removed before the new
                        ' one is inserted under GGUIDRif.
                        If Not DB.EliminaFile(Sistema, temp.NomeTabella, temp.GGUIDRifOLD, temp.Tipo, errore) Then
                            Return False
                        End If
                    End If

                    ' The blob is stored for both files and images, keyed by the temp entry's own
                    ' NomeTabella and GGUIDRif, not by the detail's table.
                    If Not DB.InserisciFile(Sistema, temp.NomeTabella, temp.GGUIDRif, temp.NomeFileIniziale, temp.File, temp.Tipo, errore) Then
                        Return False
                    End If

                End If

                ' For images, the thumb column is set to NULL before the blob is removed. For
                ' files, only the blob is removed, and the file_ column is left untouched.
                If temp.Operazione = CTEMPFile.TipoOperazione.Eliminazione Then

                    'Cancello i blob delle immagine dalla tabella segreta sep_blobs
                    If temp.Tipo = CTEMPFile.TipoFile.Immagine Then

                        'cancello le thumb del dettaglio
                        If Not Sistema.EseguiSQL("UPDATE " & Dettaglio.NomeTabella & " SET thumb_" & temp.NomeCampo & "=NULL WHERE GGUID='" & NT.CONVAP(Dettaglio.ElencoCampi("gguid").ValoreCampo) & "'", errore, "129", False) Then
                            Return False
                        End If

                    End If

                    If Not DB.EliminaFile(Sistema, temp.NomeTabella, temp.GGUIDRif, temp.Tipo, errore) Then
                        Return False
                    End If

                End If

            Next

            'Resetto gli OLD
            For Each chiave As String In ElencoCampi
                ' OLD values are reset only after the UPDATE and file steps succeed, so an earlier
                ' failure keeps the pending changes for the next save. Counter and ripartitori
                ' failures come after this reset.
                Dettaglio.ElencoCampi(chiave).ValoreCampoOLD = Dettaglio.ElencoCampi(chiave).ValoreCampo
            Next



            'Salvo i contatori
            NT.SalvaFileLog(NT.PercorsoProgramma & "save_log.txt", "    SALVO I CONTATORI")
            For Each record As Object() In ElencoCounters

                ' Each counter row gets the current tid, the user and countervalue taken from
                ' record(1): valore offline, numero online.
                Dim sql As String = "UPDATE so_counters SET tid=" & NT.NTID & ","
                sql = sql & "ut='" & NT.CONVAP(Sistema.NomeUtente) & "',"
                sql = sql & "[countervalue]=" & record(1).ToString & " WHERE gguid='" & NT.CONVAP(record(0)) & "'"

                If Not Sistema.EseguiSQL(sql, errore, "127", False) Then
                    Return False
                End If

            Next


            'Assegnazione delle conferme
            NT.SalvaFileLog(NT.PercorsoProgramma & "save_log.txt", "    RICONTROLLO RIPARTITORI")
            For Each conferma As Object() In Sistema.ConfermeRipartitori
                For Each dett As Object() In ElencoINSERT
                    ' A confirmation applies when its field name (index 1) matches a changed check
                    ' field, its table (index 0) is this detail's table, and the detail has a
                    ' non-empty gguidp. Indexes 2 and 3 are passed through to
                    ' ControllaRipartitori.
                    If dett(0) = conferma(1) And conferma(0) = Dettaglio.NomeTabella And Dettaglio.ElencoCampi("gguidp").ValoreCampo <> "" Then
                        If Not ControllaRipartitori(Sistema, conferma(2), conferma(3), conferma(0), conferma(1), Dettaglio.ElencoCampi("gguidp").ValoreCampo, errore) Then
                            Return False
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            ' Any exception, such as a missing dictionary key or a failed cast, becomes error E037
            ' with its message. Statements already run before the exception are not undone by this
            ' method.
            errore.CodiceErrore = "E037"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try


        Return True

    End Function

#End Region

End Class
