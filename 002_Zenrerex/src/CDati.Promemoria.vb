' Keeps stored notification reminders and mobile-scheme labels in step with the records they were
' built from, and saves notifications and loads the base metadata tables. The two reminder-refresh
' methods read the live notifications attached to one record, matched by parent table name and
' parent gguid. They rebuild title and description from stored templates, recompute the target
' date from the record's date field, and rewrite only the rows that differ, reporting this through
' a ByRef flag. SalvaNotifica creates a row on first save with a minimal INSERT and then fills its
' columns with one UPDATE, or physically deletes the row when it is marked deleted. On failure a
' method returns False, with errore set by the failing call or by its catch block using a
' method-specific code.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend Class CDati

    ''' <summary>
    ''' Refreshes the reminders tied to one DataRow of Tabella, considering only notifications with
    ''' eli = 0. PromemoriaCambiati is only ever set to True here and never cleared, so the caller
    ''' must initialise it and can accumulate it across several calls.
    ''' </summary>
    Public Function AggiornaPromemoriaTabella(Sistema As CSistema, Tabella As CTabella, Riga As DataRow, ByRef PromemoriaCambiati As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim NuovoValore As Boolean = False
            ' The notifications are read through MMain.NT.Sistema, while the updates below go
            ' through the Sistema argument. Values are quoted with CONVAP before being spliced
            ' into the SQL text.
            Dim Promemoria As DataTable = MMain.NT.Sistema.Tabella("SELECT * FROM so_notifications WHERE tap='" & MMain.NT.CONVAP(Tabella.NomeTabella) & "' AND gguidp='" & MMain.NT.CONVAP(Riga("gguid").ToString) & "' AND eli = 0 ORDER by noticedate DESC")
            For Each row As DataRow In Promemoria.Rows
                ' Reset for each notification so that one changed row does not force updates of
                ' the others.
                NuovoValore = False
                ' Title and description are regenerated from the stored templates (ttitle,
                ' tdescription) against the current row values. A difference from the stored text
                ' is enough on its own to rewrite the notification.
                Dim NomeExe As String = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, Tabella, Riga, row("ttitle"))
                Dim DescExe As String = MMain.DB.CreaAbbinamenti(MMain.NT.Sistema, Tabella, Riga, row("tdescription"))
                Dim dataobjective As Date = row("dateb")
                Dim datenotificatione As Date = row("noticedate")

                If row("notificationtitle") <> NomeExe Or row("notificationdescription") <> DescExe Then
                    NuovoValore = True
                End If

                ' Only notifications bound to a date field follow that field. Others keep their
                ' stored noticedate and dateb and are rewritten only for text changes.
                If row("fielddate") <> "" Then
                    ' fielddate is passed through NPAR to get the key that is looked up both in
                    ' ElencoCampi and in the row.
                    Dim nomecampo As String = MMain.NT.NPAR(row("fielddate"))
                    If Tabella.ElencoCampi.ContainsKey(nomecampo) And Not IsDBNull(Riga(nomecampo)) Then
                        ' The notification date becomes the raw field value, while dateb is
                        ' compared with the value after CalcolaTempoPromemoria applies the
                        ' reminder type stored in remindertype.
                        datenotificatione = Riga(nomecampo)
                        Dim controllouguale As Date = MMain.NT.CalcolaTempoPromemoria(Riga(nomecampo), CType(CInt(row("remindertype")), CDati.CNotifica.TipiPromemoria))

                        ' How dateb is compared depends on the field's dtype style. Pure date
                        ' fields compare by calendar day and keep dateb's own time of day. Any
                        ' other dtype, or none, compares to the second and takes the computed
                        ' value whole.
                        If Tabella.ElencoCampi(nomecampo).Stile.ContainsKey("dtype") Then
                            Select Case CStr(Tabella.ElencoCampi(nomecampo).Stile("dtype"))
                                Case "data", "date"
                                    If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) Then
                                    Else
                                        ' Example: a stored dateb of 09:30 on day 10 and a
                                        ' computed midnight on day 12 gives 09:30 on day 12, so
                                        ' the chosen time survives a change of the record's date.
                                        dataobjective = New Date(controllouguale.Year, controllouguale.Month, controllouguale.Day, dataobjective.Hour, dataobjective.Minute, dataobjective.Second)
                                        NuovoValore = True
                                    End If
                                Case "ora", "dataora", "time"
                                    ' Milliseconds are not compared, so values differing only
                                    ' below one second count as equal and cause no write.
                                    If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) And (dataobjective.Hour = controllouguale.Hour) And (dataobjective.Minute = controllouguale.Minute) And (dataobjective.Second = controllouguale.Second) Then
                                    Else
                                        dataobjective = controllouguale
                                        NuovoValore = True
                                    End If

                                Case Else
                                    If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) And (dataobjective.Hour = controllouguale.Hour) And (dataobjective.Minute = controllouguale.Minute) And (dataobjective.Second = controllouguale.Second) Then
                                    Else
                                        dataobjective = controllouguale
                                        NuovoValore = True
                                    End If
                            End Select
                        Else
                            If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) And (dataobjective.Hour = controllouguale.Hour) And (dataobjective.Minute = controllouguale.Minute) And (dataobjective.Second = controllouguale.Second) Then
                            Else
                                dataobjective = controllouguale
                                NuovoValore = True
                            End If
                        End If

                    End If
                End If
                ' The UPDATE rewrites the text and both dates and sets arc and read back to 0, so
                ' the notification shows again as unread. It also stamps tid and the current user.
                If NuovoValore Then
                    Dim query As String = ""
                    query = "UPDATE so_notifications SET tid=" & MMain.NT.NTID() & ","
                    query &= "arc=0,"
                    query &= "ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                    query &= "notificationtitle='" & MMain.NT.CONVAP(NomeExe) & "',"
                    query &= "notificationdescription='" & MMain.NT.CONVAP(DescExe) & "',"
                    query &= "noticedate=" & MMain.NT.NDATASQL(datenotificatione, Sistema.TipoDB) & ","
                    query &= "[dateb]=" & MMain.NT.NDATASQL(dataobjective, Sistema.TipoDB) & ","
                    query &= "[read]=0 WHERE gguid='" & MMain.NT.CONVAP(row("gguid").ToString) & "'"
                    ' A failed write returns at once. Notifications updated in earlier iterations
                    ' stay updated, and PromemoriaCambiati may already be True.
                    If Not Sistema.EseguiSQL(query, errore, "1", False) Then
                        Return False
                    End If
                    PromemoriaCambiati = True
                End If
            Next
        Catch ex As Exception
            ' Any exception, such as a null dateb or noticedate that cannot convert to Date, is
            ' reported with code E240 and the exception message.
            errore.CodiceErrore = "E240"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Copies a field's new labels into every mobile scheme stored for the table. Each scheme's
    ''' schemetable is a JSON array of objects in which NC holds a field name and LAB and LAB2 hold
    ''' its two labels.
    ''' </summary>
    Public Function AggiornaEtichetteSchemiMobili(Sistema As CSistema, Nometabella As String, NomeCampo As String, Etichetta As String, Etichetta2 As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim NuovoValore As Boolean = False
            Dim Schemi As DataTable = Sistema.Tabella("SELECT * FROM so_schemesmo WHERE tablename='" & MMain.NT.CONVAP(Nometabella) & "'")
            For Each row As DataRow In Schemi.Rows
                NuovoValore = False
                Dim jsonSchema As JArray = JsonConvert.DeserializeObject(Of JArray)(row("schemetable"))
                For Each itemX As JObject In jsonSchema
                    ' Field names match case-insensitively. An entry whose labels already equal
                    ' the new ones is skipped and the search goes on. The first entry with this
                    ' name and different labels is changed, and the loop then stops.
                    If LCase(itemX("NC").ToString()) = LCase(NomeCampo) AndAlso (itemX("LAB").ToString <> Etichetta Or itemX("LAB2").ToString <> Etichetta2) Then
                        NuovoValore = True
                        itemX("LAB") = Etichetta
                        itemX("LAB2") = Etichetta2
                        Exit For
                    End If
                Next
                ' Only schemes that actually changed are serialized and written back, so tid stays
                ' untouched on the rest.
                If NuovoValore Then
                    Dim query As String = "UPDATE so_schemesmo SET tid=" & MMain.NT.NTID() & ","
                    query &= "ut='" & MMain.NT.CONVAP(MMain.NT.Sistema.NomeUtente) & "',"
                    ' The whole array is re-serialized, so every entry of the scheme is rewritten,
                    ' not just the changed one.
                    query &= "schemetable='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(jsonSchema)) & "' WHERE gguid='" & MMain.NT.CONVAP(row("gguid").ToString) & "'"
                    If Not Sistema.EseguiSQL(query, errore, "2", False) Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E240A"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Performs the same refresh as AggiornaPromemoriaTabella, but for an IDettaglio record. The
    ''' parent name and gguid come from the detail, and field values come from
    ''' ElencoCampi(...).ValoreCampo rather than from a DataRow. Keep the two methods in step when
    ''' changing the date rules.
    ''' </summary>
    Public Function AggiornaPromemoriaDettaglio(Sistema As CSistema, Dettaglio As IDettaglio, ByRef PromemoriaCambiati As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim NuovoValore As Boolean = False
            ' Unlike the table version, this query reads through the Sistema argument.
            Dim Promemoria As DataTable = Sistema.Tabella("SELECT * FROM so_notifications WHERE tap='" & MMain.NT.CONVAP(Dettaglio.NomeTabella) & "' AND gguidp='" & MMain.NT.CONVAP(Dettaglio.GGUID) & "' AND eli = 0 ORDER by noticedate DESC")
            For Each row As DataRow In Promemoria.Rows
                NuovoValore = False
                Dim NomeExe As String = MMain.DB.CreaAbbinamenti(Sistema, Dettaglio, row("ttitle"))
                Dim DescExe As String = MMain.DB.CreaAbbinamenti(Sistema, Dettaglio, row("tdescription"))
                Dim dataobjective As Date = row("dateb")
                Dim datenotificatione As Date = row("noticedate")

                If row("notificationtitle") <> NomeExe Or row("notificationdescription") <> DescExe Then
                    NuovoValore = True
                End If

                If row("fielddate") <> "" Then
                    Dim nomecampo As String = MMain.NT.NPAR(row("fielddate"))
                    ' A missing field or a DBNull value leaves both dates as stored.
                    If Dettaglio.ElencoCampi.ContainsKey(nomecampo) And Not IsDBNull(Dettaglio.ElencoCampi(nomecampo).ValoreCampo) Then
                        datenotificatione = Dettaglio.ElencoCampi(nomecampo).ValoreCampo
                        Dim controllouguale As Date = MMain.NT.CalcolaTempoPromemoria(Dettaglio.ElencoCampi(nomecampo).ValoreCampo, CType(CInt(row("remindertype")), CDati.CNotifica.TipiPromemoria))

                        If Dettaglio.ElencoCampi(nomecampo).Stile.ContainsKey("dtype") Then
                            Select Case CStr(Dettaglio.ElencoCampi(nomecampo).Stile("dtype"))
                                Case "data", "date"
                                    If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) Then
                                    Else
                                        dataobjective = New Date(controllouguale.Year, controllouguale.Month, controllouguale.Day, dataobjective.Hour, dataobjective.Minute, dataobjective.Second)
                                        NuovoValore = True
                                    End If
                                Case "ora", "dataora", "time"
                                    If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) And (dataobjective.Hour = controllouguale.Hour) And (dataobjective.Minute = controllouguale.Minute) And (dataobjective.Second = controllouguale.Second) Then
                                    Else
                                        dataobjective = controllouguale
                                        NuovoValore = True
                                    End If

                                Case Else
                                    If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) And (dataobjective.Hour = controllouguale.Hour) And (dataobjective.Minute = controllouguale.Minute) And (dataobjective.Second = controllouguale.Second) Then
                                    Else
                                        dataobjective = controllouguale
                                        NuovoValore = True
                                    End If
                            End Select
                        Else
                            If (dataobjective.Year = controllouguale.Year) And (dataobjective.Month = controllouguale.Month) And (dataobjective.Day = controllouguale.Day) And (dataobjective.Hour = controllouguale.Hour) And (dataobjective.Minute = controllouguale.Minute) And (dataobjective.Second = controllouguale.Second) Then
                            Else
                                dataobjective = controllouguale
                                NuovoValore = True
                            End If
                        End If

                    End If
                End If
                If NuovoValore Then
                    Dim query As String = ""
                    query = "UPDATE so_notifications SET tid=" & MMain.NT.NTID() & ","
                    query &= "arc=0,"
                    query &= "ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                    query &= "notificationtitle='" & MMain.NT.CONVAP(NomeExe) & "',"
                    query &= "notificationdescription='" & MMain.NT.CONVAP(DescExe) & "',"
                    query &= "noticedate=" & MMain.NT.NDATASQL(datenotificatione, Sistema.TipoDB) & ","
                    query &= "[dateb]=" & MMain.NT.NDATASQL(dataobjective, Sistema.TipoDB) & ","
                    query &= "[read]=0 WHERE gguid='" & MMain.NT.CONVAP(row("gguid").ToString) & "'"
                    If Not Sistema.EseguiSQL(query, errore, "3", False) Then
                        Return False
                    End If
                    PromemoriaCambiati = True
                End If
            Next
        Catch ex As Exception
            ' E241 distinguishes failures here from the table version's E240.
            errore.CodiceErrore = "E241"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''NOTIFICHE''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function SalvaNotifica(Sistema As CSistema, Notifica As CDati.CNotifica, ByRef errore As CPocketSell.CErrore) As Boolean
        ' Saves a CNotifica by inserting it if new and then updating all of its columns, or
        ' deletes it when ELI is 1. For a new notification, Notifica.GGUID is set on the passed
        ' object so the caller gets the key.
        errore.Reset()
        Try
            Dim utac As String() = Split(Notifica.Uta, "|")
            Dim ute As New Dictionary(Of String, String)
            For Each ut As String In utac
                If ut <> "" And ute.ContainsKey(ut) = False Then
                    ute.Add(ut, Guid.NewGuid.ToString)
                End If
            Next

            ' A new notification first gets a bare row holding only gguid, the creating user (utc)
            ' and tidc, so the single UPDATE below serves both new and existing notifications.
            If Notifica.GGUID = "" Then
                Dim g As String = Guid.NewGuid.ToString
                If Not Sistema.EseguiSQL("INSERT INTO so_notifications (gguid,utc,tidc) VALUES ('" & g & "','" & MMain.NT.CONVAP(Sistema.NomeUtente) & "'," & MMain.NT.NTID & ")", errore, "4", False) Then
                    Return False
                End If
                Notifica.GGUID = g
            End If


            ' Deletion is physical rather than a soft eli flag. On a cloud system the gguid is
            ' also passed to AggiungiACleanBOX, and the method returns before the UPDATE. A new
            ' notification saved with ELI = 1 is inserted and then deleted straight away.
            If Notifica.ELI = 1 Then
                If Not Sistema.EseguiSQL("DELETE FROM so_notifications WHERE gguid='" & MMain.NT.CONVAP(Notifica.GGUID) & "'", errore, "5", False) Then
                    Return False
                Else
                    If Sistema.Cloud Then
                        If Not AggiungiACleanBOX(Sistema, "so_notifications", Notifica.GGUID, errore) Then
                            Return False
                        End If
                    End If
                    Return True
                End If
            End If

            Dim sql As String
            sql = ""
            sql = "UPDATE so_notifications SET tid=" & MMain.NT.NTID & ","
            sql &= "eli=" & Notifica.ELI.ToString & ","
            sql &= "arc=0,"
            sql &= "ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"

            sql &= "gguidp='" & MMain.NT.CONVAP(Notifica.GGUIDPadre) & "',"
            sql &= "tap='" & MMain.NT.CONVAP(Notifica.TabellaPadre) & "',"
            sql &= "uta='" & MMain.NT.CONVAP(Notifica.Uta) & "',"
            ' dsp, dsc, dsq1 and dsq2 are reset to empty and zero on every save.
            sql &= "dsp='" & "" & "',"
            sql &= "dsc='" & "" & "',"
            sql &= "dsq1=0,"
            sql &= "dsq2=0,"
            sql &= "notificationtitle='" & MMain.NT.CONVAP(Notifica.Titolo) & "',"
            sql &= "ttitle='" & MMain.NT.CONVAP(Notifica.TemplateTitolo) & "',"
            sql &= "notificationtype=" & Notifica.Tipo & ","
            ' notificationsystem is the lower-cased SiglaProgramma, not a value taken from the
            ' notification.
            sql &= "notificationsystem='" & LCase(SiglaProgramma) & "',"
            sql &= "remindertype=" & Notifica.TempoPromemoria & ","
            sql &= "notificationdescription='" & MMain.NT.CONVAP(Notifica.Descrizione) & "',"
            sql &= "tdescription='" & MMain.NT.CONVAP(Notifica.TemplateDescrizione) & "',"
            ' Parametri is stored as JSON text in param.
            sql &= "param='" & MMain.NT.CONVAP(JsonConvert.SerializeObject(Notifica.Parametri)) & "',"
            sql &= "[date]=" & MMain.NT.NDATASQL(Notifica.Data, Sistema.TipoDB) & ","
            sql &= "noticedate=" & MMain.NT.NDATASQL(Notifica.DataNotifica, Sistema.TipoDB) & ","
            sql &= "[dateb]=" & MMain.NT.NDATASQL(Notifica.DataPromemoria, Sistema.TipoDB) & ","
            sql &= "fielddate='" & MMain.NT.CONVAP(Notifica.CampoData) & "',"
            ' CONVBO turns the Letto Boolean into the form written to the read column.
            sql &= "[read]=" & MMain.NT.CONVBO(Notifica.Letto) & ","
            If Not IsNothing(Notifica.DataFinoA) Then
                ' A Date whose year is 1 is the default, unset value, so it is stored as NULL,
                ' meaning no end date.
                If Notifica.DataFinoA.Year = 1 Then
                    sql &= "datestop=NULL,"
                Else
                    sql &= "datestop=" & MMain.NT.NDATASQL(Notifica.DataFinoA, Sistema.TipoDB) & ","
                End If
            Else
                sql &= "datestop=NULL,"
            End If
            ' repeat comes last because it carries the WHERE on the notification's gguid.
            sql &= "repeat=" & Notifica.Ripetizione & " WHERE gguid='" & MMain.NT.CONVAP(Notifica.GGUID) & "'"
            If Not Sistema.EseguiSQL(sql, errore, "6", False) Then
                Return False
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E242"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads the non-deleted rows of the metadata tables into the shared TabellaTabelle and
    ''' TabellaCampi, with fields ordered by columnindex. It also empties ElencoTabelleDB so nothing
    ''' from the previous load remains. Unlike the other methods, it does not call errore.Reset
    ''' first.
    ''' </summary>
    Public Function CaricaTabelleBase(Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        Try
            TabellaTabelle = Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0")
            TabellaCampi = Sistema.Tabella("SELECT * FROM so_fields WHERE eli=0 ORDER BY columnindex")
            ElencoTabelleDB.Clear()
            ' Lists are loaded after the base tables. A failure there returns False with errore as
            ' CaricaListe left it.
            If Not Sistema.CaricaListe(errore) Then
                Return False
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E001"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
End Class
