' Saves one record being edited, together with everything attached to it, as a single ordered
' pipeline that returns False at the first failed step, usually with errore filled. Validation
' comes first: the free-edition record limit, default values, duplicates, counters, mandatory
' fields and pre-save scripts. Reverse and new stock movements are then gathered from status
' fields and checked for availability before anything is written. The main fields are saved next,
' which fixes the gguid that every later step uses: additional tables, Ripartitori, extraction
' tables, stock updates, write triggers, pending documents, reminders, post-save scripts, cloud
' sync and external panels. The dat_ JSON written after the stock updates is what the next save
' reads to undo them, so the two passes must stay in step.
Partial Friend Class CDati


    Public Function SalvaDettaglio(Sistema As CSistema, Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean
        ' Clears any error left from an earlier call, so on failure errore describes only this
        ' save.
        errore.Reset()

        Try
            ' The log is deleted and restarted on every save, and each stage below appends a
            ' marker, so after a failure the file ends at the last stage the most recent save
            ' reached.
            MMain.NT.EliminaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt")
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "INIZIO SALVATAGGIO")


            ' The record limit applies only to new records (empty GGUID) outside the standard
            ' version, and only when SaltaControlloGratis is off; edits to existing records never
            ' hit it.
            If Not SaltaControlloGratis Then
                If Dettaglio.GGUID = "" And Not MMain.NT.VersioneStandard Then
                    Dim Limite As CDati.DatLimite = MMain.DB.ControllaLimiti(Sistema, Dettaglio.TabellaDB)
                    ' An invalid limit blocks the save with E998 after the dialog closes.
                    If Not Limite.Valido Then
                        errore.CodiceErrore = "E998"
                        errore.MessaggioErrore = MMain.NT.TR("ENDLIMITFREE")
                        Dim FL As New FSpaziofinito
                        FL.Tipo = FSpaziofinito.TipoFinito.Gratis
                        FL.ShowDialog()
                        FL.Dispose()
                        Return False
                    Else
                        ' The near-limit dialog is only a warning and the save carries on. For
                        ' example, Limite 100 with Utilizzato 96 leaves 4 and shows it, while
                        ' Utilizzato 94 leaves 6 and shows nothing.
                        If Limite.Limite - Limite.Utilizzato <= 5 Then
                            Dim FL As New FSpaziofinito
                            FL.Tipo = FSpaziofinito.TipoFinito.QuasiGratis
                            FL.ShowDialog()
                            FL.Dispose()
                        End If
                    End If

                End If
            End If


            ' The field and table keys are captured once here and reused by every later loop over
            ' fields and additional tables in this method.
            Dim ListaCampiDati As New List(Of String)(Dettaglio.ElencoCampi.Keys)
            Dim ListaTabelle As New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)

            For Each CK As String In ListaCampiDati
                ' A field with no value at all gets its type's default, so the comparisons and SQL
                ' built later always have something to work with.
                If IsNothing(Dettaglio.ElencoCampi(CK).ValoreCampo) Then
                    Dettaglio.ElencoCampi(CK).ValoreCampo = MMain.DB.ValoreDefaultCampo(Dettaglio.ElencoCampi(CK).TipoCampo)
                End If
            Next


            ' Stops the save when a field that must be unique already holds this value elsewhere;
            ' the check fills errore itself.
            If Not MMain.DB.ControllaValoriDoppiDettaglio(Sistema, Dettaglio, errore) Then Return False


            'CONTROLLO I VALORI DUPLICATI
            Dim CC As CCampoControllo = Nothing
            ' Declared once outside the loop and not reset per counter, so CC is what tells the
            ' check whether a date applies: CC stays Nothing unless this counter's date field was
            ' found and held a value.
            Dim DataContatore As Date

            ' Only counters whose value changed since load and is not empty are checked, so
            ' re-saving an untouched record does not flag its own number as a duplicate.
            For Each CCTR As String In Dettaglio.Contatori
                CC = Nothing
                Dim AssegnaCC As Boolean = False

                If Dettaglio.ElencoCampi(CCTR).ValoreCampo <> Dettaglio.ElencoCampi(CCTR).ValoreCampoOLD And Dettaglio.ElencoCampi(CCTR).ValoreCampo <> "" Then
                    '*** ULTIMA MODIFICA DEL 20/12/20 QUASI NATALE!!! *** IL CC NON E' UNIVOCO DAL 1 GENNAIO 2000 BENSI' E' UNIVOCO PER GIORNO *****
                    If Dettaglio.ElencoCampi(CCTR).Parametri.ContainsKey("cmpdata") AndAlso Dettaglio.ElencoCampi(CCTR).Parametri("cmpdata").ToString() <> "" AndAlso Dettaglio.ElencoCampi.ContainsKey(MMain.NT.NPAR(Dettaglio.ElencoCampi(CCTR).Parametri("cmpdata").ToString())) Then
                        ' The cmpdata parameter names another field, resolved through NPAR, whose
                        ' date scopes the counter; that field is used only if it exists in this
                        ' record.
                        CC = Dettaglio.ElencoCampi(MMain.NT.NPAR(Dettaglio.ElencoCampi(CCTR).Parametri("cmpdata").ToString()))
                        If Not IsDBNull(CC.ValoreCampo) Then
                            DataContatore = CDate(CC.ValoreCampo)
                            AssegnaCC = True
                        End If
                    End If

                    If Not AssegnaCC Then
                        CC = Nothing
                    End If

                    ' Passes the record's own gguid so the check can skip the current row, plus
                    ' the counter value, its field, the date and either the date field or Nothing.
                    If Not MMain.DB.ControlloSingolaRigaDoppiContatori(Sistema, Dettaglio.ElencoCampi("gguid").ValoreCampo, Dettaglio.ElencoCampi(CCTR).ValoreCampo, Dettaglio.ElencoCampi(CCTR), DataContatore, CC) Then
                        ' Either way the save stops; with code EDOP the counter's control is also
                        ' tinted so the user can see which field clashed.
                        If errore.CodiceErrore = "EDOP" Then
                            If Not IsNothing(Dettaglio.ElencoCampi(CCTR).Controllo) Then
                                Dettaglio.ElencoCampi(CCTR).Controllo.ColoreSfondoCampo = Color.MistyRose
                            End If
                            Return False
                        Else
                            Return False
                        End If
                    End If

                End If
            Next

            For Each CT As String In ListaTabelle
                ' Each additional table validates its own counter columns and fills errore on
                ' failure.
                If Not Dettaglio.TabelleAggiuntive(CT).ControllaCampiContatori(errore) Then Return False
            Next

            'CONTROLLO CAMPI OBBLIGATORI
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "CONTROLLO CAMPI OBBLIGATORI")

            For Each CK As String In Dettaglio.Obbligatori
                Dim Campo As CCampoControllo = Dettaglio.ElencoCampi(CK)

                If Campo.Obbligatorio Then
                    ' The background is reset before the check, so a field fixed since the last
                    ' failed attempt loses its red tint.
                    If Not IsNothing(Campo.Controllo) Then Campo.Controllo.ColoreSfondoCampo = MMain.NT.ColoreSfondoCampo
                    ' Stops at the first empty mandatory field, reporting its label, moving focus
                    ' to it and tinting it; later fields are not checked in this attempt.
                    If Not MMain.DB.ObbligatorioCompilatoCampo(Campo) Then
                        errore.MessaggioErrore = MMain.NT.TR("FIELDOBBLIGATORYNO") & "(" & Campo.EtichettaCampo & ")"
                        If Not IsNothing(Campo.Controllo) Then
                            Campo.Controllo.ImpostaFocus()
                            Campo.Controllo.ColoreSfondoCampo = Color.MistyRose
                        End If
                        Return False
                    End If
                End If
            Next

            For Each CT As String In ListaTabelle
                If Not Dettaglio.TabelleAggiuntive(CT).ControllaCampiObbligatori(errore) Then Return False
            Next


            Dim NuovoRecord As Boolean = False
            ' Computed before SalvaCampiDettaglio runs, because after that call GGUID is set and
            ' every record looks existing.
            If Dettaglio.GGUID = "" Then NuovoRecord = True

            ' Scripts can set this flag to cancel the save without reporting an error; resetting
            ' it first keeps a flag from an earlier attempt from blocking this one.
            Dettaglio.BloccaSalvataggioPerScript = False

            ' Scripts are indexed by "<table name>-<stage>"; stage 3 runs here before anything is
            ' written, stage 4 runs after the save. A compiled script and any number of LUA
            ' scripts can share a key.
            If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & 3) Then
                If Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & 3).Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, errore) = False Then
                    Return False
                End If
            End If
            If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & 3) Then
                For Each sc In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & 3)
                    ' Each LUA script reads the record through its "dataview" global, which is
                    ' pointed at this record just before the script runs.
                    DirectCast(sc.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                    If MMain.LUA.Esegui(sc, errore, True) = False Then Return False
                Next
            End If

            If Dettaglio.BloccaSalvataggioPerScript Then Return False

            'STRUTTURA PER LE MOVIMENTAZIONI
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "ESTRAZIONE MOVIMENTI INVERSI MAGAZZINO")
            ' Movement lists collect the stock changes from every status field, first the reversal
            ' of what an earlier save applied, then the movements of the current state, and they
            ' are applied together after the main save.
            Dim ArrayMovimentazioni As New List(Of DatMovimentazioni)
            Dim ArrayMovimentazioniDistinta As New List(Of DatMovDistinta)
            ' Each entry is a five-item array: the status field, its movement gguids, its own
            ' movements, its own bill-of-materials movements and its state controls. Only items 0
            ' and 1 are read again after the stock update.
            Dim VecchieMovimentazioni As New List(Of Object())

            If NuovoRecord = False Then
                For Each CK As String In ListaCampiDati
                    If Dettaglio.ElencoCampi(CK).TipoCampo = TipoCampo.StatoDocumento Then
                        ' A stored "[]" is treated as empty, so a status field whose stored data
                        ' is "[]" has nothing to reverse.
                        If Dettaglio.ElencoCampi("dat_" & CK).ValoreCampoOLD = "[]" Then Dettaglio.ElencoCampi("dat_" & CK).ValoreCampoOLD = ""
                        ' The dat_ companion of a status field holds JSON written by this method
                        ' after a stock update. "E" equal to 1 means movements were applied last
                        ' time, so they are extracted from the old state value with the flags set
                        ' for reversal.
                        If Dettaglio.ElencoCampi("dat_" & CK).ValoreCampoOLD <> "" AndAlso Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(Dettaglio.ElencoCampi("dat_" & CK).ValoreCampoOLD)("E").ToObject(Of Integer)() = 1 Then
                            Dim OPGuid As Newtonsoft.Json.Linq.JArray = EstraiMovimentazione(Dettaglio.ElencoCampi(CK), Dettaglio.ElencoCampi(CK).ValoreCampoOLD)
                            EstraiRigheMovimentazione(Sistema, Dettaglio, OPGuid, False, True, ArrayMovimentazioni, ArrayMovimentazioniDistinta)
                        End If
                    End If
                Next
            End If


            'STRUTTURA PER LE MOVIMENTAZIONI
            For Each CK As String In ListaCampiDati
                ' Only status fields with parameters produce movements; each field's lists are
                ' kept separately in VecchieMovimentazioni and also merged into the combined
                ' lists.
                If Dettaglio.ElencoCampi(CK).TipoCampo = TipoCampo.StatoDocumento And Dettaglio.ElencoCampi(CK).Parametri.Count > 0 Then
                    Dim OPGuid As Newtonsoft.Json.Linq.JArray = EstraiMovimentazione(Dettaglio.ElencoCampi(CK), Dettaglio.ElencoCampi(CK).ValoreCampo)
                    Dim OPControlli As Newtonsoft.Json.Linq.JArray = EstraiControlliStato(Dettaglio.ElencoCampi(CK), Dettaglio.ElencoCampi(CK).ValoreCampo)

                    Dim ArrayMovimentazioniTMP As New List(Of DatMovimentazioni)
                    Dim ArrayMovimentazioniDistintaTMP As New List(Of DatMovDistinta)

                    EstraiRigheMovimentazione(Sistema, Dettaglio, OPGuid, True, False, ArrayMovimentazioniTMP, ArrayMovimentazioniDistintaTMP)


                    For Each DM In ArrayMovimentazioniTMP
                        ArrayMovimentazioni.Add(DM)
                    Next

                    For Each DMD In ArrayMovimentazioniDistintaTMP
                        ArrayMovimentazioniDistinta.Add(DMD)
                    Next

                    VecchieMovimentazioni.Add(New Object() {Dettaglio.ElencoCampi(CK), OPGuid, ArrayMovimentazioniTMP, ArrayMovimentazioniDistintaTMP, OPControlli})
                End If
            Next

            ' The availability check runs only when some status field produced an entry. It sees
            ' the per-field entries and the combined lists, so reversed and new quantities are
            ' weighed together.
            If VecchieMovimentazioni.Count > 0 Then
                If Not ControllaDisponibilitaArticoli(Sistema, Dettaglio, VecchieMovimentazioni, ArrayMovimentazioni, ArrayMovimentazioniDistinta, errore) Then
                    For Each CT As String In ListaTabelle
                        With Dettaglio.TabelleAggiuntive(CT)
                            ' Assigning each additional table's data to itself runs the property
                            ' setter again before the failed save returns.
                            .TabellaDati = .TabellaDati
                        End With
                    Next
                    Return False
                End If
            End If

            '************************************************************************************************

            'CALCOLO DELLE EXP
            If Dettaglio.TabellaDB.Parametri.ContainsKey("SEXP") Then
                ' With SEXP equal to 1 the exp field stores one JSON object keyed by table name,
                ' the record's own table plus each additional table, each holding that table's
                ' expressions; otherwise exp is cleared.
                If Dettaglio.TabellaDB.Parametri("SEXP") = 1 Then
                    Dim Master As New Dictionary(Of String, Object)
                    Master.Add(Dettaglio.NomeTabella, Dettaglio.Espressioni)
                    For Each CT As String In ListaTabelle
                        Master.Add(Dettaglio.TabelleAggiuntive(CT).NomeTabella, Dettaglio.TabelleAggiuntive(CT).Espressioni)
                    Next

                    Dettaglio.ElencoCampi("exp").ValoreCampo = Newtonsoft.Json.JsonConvert.SerializeObject(Master)
                Else
                    Dettaglio.ElencoCampi("exp").ValoreCampo = ""
                End If
            Else
                Dettaglio.ElencoCampi("exp").ValoreCampo = ""
            End If

            ' CUTA ends up as the user string written into uta columns of everything saved below,
            ' and CambioUTA records whether the record's assignment changed, which later forces a
            ' cloud sync.
            Dim CambioUTA As Boolean = False
            Dim CUTA As String = Dettaglio.ElencoCampi("uta").ValoreCampo
            ' With no user fields configured, uta comes from ControlloUTA and is de-duplicated.
            ' For example, "a|b|a" builds "a|b|" and the trailing bar is cut to give "a|b".
            If Dettaglio.ListaUtenti.Count = 0 Then 'RECUPERO ANCORA IL VECCHIO METODO
                If Not IsNothing(Dettaglio.ControlloUTA) Then
                    If Dettaglio.ElencoCampi("uta").ValoreCampo <> Dettaglio.ControlloUTA.ValoreCampo Then
                        CambioUTA = True
                    End If
                    Dettaglio.ElencoCampi("uta").ValoreCampo = Dettaglio.ControlloUTA.ValoreCampo
                End If

                Dim LUID As New List(Of String)
                CUTA = ""

                For Each CU As String In Split(Dettaglio.ElencoCampi("uta").ValoreCampo, "|")
                    If LUID.Contains(CU) = False Then
                        CUTA &= CU & "|"
                        LUID.Add(CU)
                    End If
                Next

                If Len(CUTA) > 0 Then
                    CUTA = Mid(CUTA, 1, Len(CUTA) - 1)
                End If
            Else
                ' Otherwise the first field named in ListaUtenti is matched against the system
                ' user list by value; the first user whose value equals it becomes CUTA, and with
                ' no match CUTA keeps the record's current uta.
                Dim LID As New List(Of String)(Sistema.ListaUtenti.Keys)
                For Each u As String In LID
                    If Dettaglio.ElencoCampi(Dettaglio.ListaUtenti(0)).ValoreCampo = Sistema.ListaUtenti(u) Then
                        CUTA = u
                        If Dettaglio.ElencoCampi("uta").ValoreCampo <> CUTA Then
                            CambioUTA = True
                        End If
                        Dettaglio.ElencoCampi("uta").ValoreCampo = CUTA
                        Exit For
                    End If
                Next
            End If

            ' An empty result falls back to the logged-in user's id, so inserts and updates below
            ' always carry some user.
            If CUTA = "" Then CUTA = MMain.NT.Sistema.IDUtente

            '****************************************************************************************************************************
            'SALVATAGGIO DEI CAMPI
            '****************************************************************************************************************************
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "SALVATAGGIO CAMPI DETTAGLIO")
            ' Saving the main fields fills the gguid field for new records; SettaGGUID copies it
            ' into GGUID, which every later step uses as the parent key.
            If Not MMain.DB.SalvaCampiDettaglio(Dettaglio, Sistema, errore) Then Return False
            Dettaglio.SettaGGUID(Dettaglio.ElencoCampi("gguid").ValoreCampo)


            '********************************************************************************************************
            'SALVO LE TABELLE AGGIUNTIVE
            '********************************************************************************************************
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "SALVO TABELLE AGGIUNTIVE")
            For Each CT As String In ListaTabelle
                Dim TB As CTabella = Dettaglio.TabelleAggiuntive(CT)
                ' Each additional table is saved under the record's gguid and table name, with the
                ' CUTA user and the record's eli value.
                If Not MMain.DB.SalvaTabella(Sistema, TB, Dettaglio.GGUID, Dettaglio.NomeTabella, CUTA, Dettaglio.ElencoCampi("eli").ValoreCampo, True, errore) Then Return False

                ' After a successful save, column CC is zeroed on every row that is not deleted;
                ' deleted rows are skipped because reading or writing their values raises an
                ' error.
                For Each rw As DataRow In TB.TabellaDati.Rows
                    If rw.RowState <> DataRowState.Deleted Then
                        rw("CC") = 0
                    End If
                Next
            Next

            '********************************************************************************************************
            'SALVATAGGIO RIPARTIORI
            '********************************************************************************************************
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "SALVATAGGIO RIPARTIORI")
            For Each LP As CLRipartitore In Dettaglio.Ripartitori
                ' Matches are rebuilt before each Ripartitore's table is saved, and the main form,
                ' when present, refreshes its view of that table.
                LP.RifaiAbbinamenti()
                If Not MMain.DB.SalvaTabella(Sistema, LP.CTabella1, Dettaglio.GGUID, Dettaglio.NomeTabella, CUTA, Dettaglio.ElencoCampi("eli").ValoreCampo, True, errore) Then Return False


                If Not IsNothing(MMain.FM) Then
                    If Not MMain.FM.ForzaAggiornaAnagrafica(LP.CTabella1.NomeTabella, errore) Then Return False
                End If

            Next

            '********************************************************************************************************
            'SALVATAGGIO ESTRATTORI
            '********************************************************************************************************

            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "SALVATAGGIO ESTRATTORI")
            If Dettaglio.TabellaDB.Parametri.ContainsKey("extractions") Then
                Dim ContaRighe As Integer = 0
                For Each OJ As Newtonsoft.Json.Linq.JObject In Dettaglio.TabellaDB.Parametri("extractions")
                    ' An extraction runs only if its target table exists in the system and its
                    ' source is one of this record's additional tables; other entries are skipped
                    ' silently.
                    If Sistema.ListaTabelle.Contains(OJ("TO").ToString()) And Dettaglio.TabelleAggiuntive.ContainsKey(OJ("FROM").ToString()) Then
                        ' With R equal to 1 the target is rebuilt: every row previously extracted
                        ' for this parent is deleted, and in cloud mode each deleted gguid is also
                        ' passed to AggiungiACleanBOX.
                        If CInt(OJ("R")) = 1 Then
                            'VADO AD ELIMINARE TE RICORDE DI ESTRAZIONE
                            Dim DTdel As DataTable = Sistema.Tabella("Select gguid FROM " & OJ("TO").ToString() & " WHERE gguidp='" & MMain.NT.CONVAP(Dettaglio.ElencoCampi("gguid").ValoreCampo) & "'")
                            For Each r As DataRow In DTdel.Rows
                                If Sistema.EseguiSQL("DELETE FROM " & OJ("TO").ToString() & " WHERE gguid='" & MMain.NT.CONVAP(r("gguid")) & "'", errore, "110", False) = False Then Return False
                                If Sistema.Cloud Then
                                    If AggiungiACleanBOX(Sistema, OJ("TO").ToString(), r("gguid"), errore) = False Then Return False
                                End If
                            Next
                        End If

                        Dim listagrup As New List(Of Object())
                        Dim listasomm As New List(Of Object())
                        Dim listatmp As New List(Of Object())
                        Dim listacpgiarefatto As New List(Of String)

                        ' Each mapping is SUM (accumulate) or GRUP (group by); other kinds are
                        ' ignored. The first mapping for a target column wins, so SUM qty to tot
                        ' followed by GRUP cod to tot keeps only the SUM.
                        For Each abbicampi As Newtonsoft.Json.Linq.JObject In OJ("ABBI")
                            Dim FROM As String = MMain.NT.NPAR(abbicampi("FROM").ToString())
                            Dim TO_ As String = MMain.NT.NPAR(abbicampi("TO").ToString())

                            If abbicampi("f").ToString = "SUM" Then
                                If listacpgiarefatto.Contains(TO_) = False Then
                                    ' Items 0 and 2 are both the source column; summing code reads
                                    ' item 2 and the UPDATE reads item 0.
                                    listasomm.Add(New Object() {FROM, TO_, FROM}) 'CAMPO TABELLA ORIGINALE, CAMPO TABELLA DESTINAZIONE, CAMPO TABELLA ORIGINALE
                                    listatmp.Add(New Object() {FROM, TO_})
                                    listacpgiarefatto.Add(TO_)
                                End If
                            End If
                            If abbicampi("f").ToString = "GRUP" Then
                                If listacpgiarefatto.Contains(TO_) = False Then
                                    listagrup.Add(New Object() {FROM, TO_})
                                    listatmp.Add(New Object() {FROM, TO_})
                                    listacpgiarefatto.Add(TO_)
                                End If

                            End If
                        Next
                        ' Selecting rows with an empty gguid gives a table with the source schema;
                        ' clearing its rows leaves an empty grouping buffer.
                        Dim DT As DataTable = Sistema.Tabella("SELECT * FROM " & OJ("FROM").ToString() & " WHERE gguid=''")
                        DT.Rows.Clear()
                        For Each rw As DataRow In Dettaglio.TabelleAggiuntive(LCase(OJ("FROM").ToString())).TabellaDati.Rows
                            If rw.RowState <> DataRowState.Deleted Then
                                'GENERO LA CONDIZIONE SQL PER I CAMPI GRUP
                                Dim rwx As DataRow = Nothing
                                Dim CONDSQL As String = ""
                                ' CONDSQL matches the GRUP source columns of this row. "cod='A'
                                ' AND lot='7' AND " loses its last four characters, "AND ",
                                ' leaving "cod='A' AND lot='7' " for DataTable.Select.
                                For Each g() As Object In listagrup
                                    CONDSQL &= g(0) & "='" & MMain.NT.CONVAP(rw.Item(g(0))) & "' AND "
                                Next

                                ' Rows are grouped only when there are GRUP mappings; with none
                                ' CONDSQL stays empty and the buffer gets no rows, so nothing is
                                ' written for that extraction.
                                If CONDSQL <> "" Then
                                    CONDSQL = Mid(CONDSQL, 1, Len(CONDSQL) - 4)

                                    Dim rd() = DT.Select(CONDSQL)
                                    If rd.Count > 0 Then
                                        rwx = rd(0)
                                    Else
                                        ' A new group row gets defaults, a fresh gguid, the group
                                        ' values and zeroed sums; the source row's values are then
                                        ' added to it as for an existing group.
                                        rwx = DT.NewRow
                                        MMain.DB.RigaConValoriDefault(DT.TableName, rwx, Sistema, errore)
                                        rwx("gguid") = Guid.NewGuid().ToString()
                                        For Each g() As Object In listagrup
                                            rwx.Item(g(0)) = rw.Item(g(0))
                                        Next
                                        'PREDISPONGO CAMPI SOMMATORI SE ESISTONO
                                        For Each s() As Object In listasomm
                                            rwx.Item(s(2)) = 0
                                        Next
                                        DT.Rows.Add(rwx)
                                    End If

                                    If Not IsNothing(rwx) Then
                                        'GENERO I CAMPI SOMMATORI
                                        For Each s() As Object In listasomm
                                            ' Sums accumulate per group. For example, two source
                                            ' rows with cod 'A' and qty 3 and 4 leave one buffer
                                            ' row with qty 7.
                                            rwx.Item(s(2)) += rw.Item(s(2))
                                        Next
                                    End If

                                End If

                            End If
                        Next

                        ' ContaRighe is declared before the extraction loop, so the ind value
                        ' written for inserted rows keeps counting across every extraction of this
                        ' save.
                        For Each rw As DataRow In DT.Rows

                            If rw.RowState <> DataRowState.Deleted Then
                                ContaRighe += 1
                                Dim INS As Boolean = False

                                If CInt(OJ("R")) = 1 Then
                                    INS = True
                                ElseIf listagrup.Count > 0 Then
                                    Dim sqlcomp As String = "SELECT gguid FROM " & OJ("TO").ToString() & " WHERE "

                                    For Each g() As Object In listagrup
                                        sqlcomp &= g(1) & "=" & MMain.DB.PreparaCampoXSQL(rw.Table.Columns(g(0)), rw(g(0))) & " AND "
                                    Next

                                    Dim DTDEL As DataTable = Sistema.Tabella(Mid(sqlcomp, 1, Len(sqlcomp) - 4) & " AND gguidp='" & MMain.NT.CONVAP(Dettaglio.ElencoCampi("gguid").ValoreCampo) & "'")
                                    If DTDEL.Rows.Count = 0 Then
                                        INS = True
                                    Else
                                        If listasomm.Count > 0 Then

                                            For Each rdl As DataRow In DTDEL.Rows
                                                Dim ss As String = "UPDATE " & OJ("TO").ToString() & " SET "
                                                For Each s() As Object In listasomm
                                                    ' Builds one "[col]=[col] + value," pair per SUM
                                                    ' mapping, using the target column name and the
                                                    ' formatted source value; the last comma is trimmed
                                                    ' before the WHERE is added.
                                                    ss &= "[" & s(1) & "]=[" & s(1) & "] + " & MMain.DB.PreparaCampoXSQL(rw.Table.Columns(s(0)), rw(s(0))) & ","
                                                Next
                                                If Not Sistema.EseguiSQL(Mid(ss, 1, Len(ss) - 1) & " WHERE gguid='" & MMain.NT.CONVAP(rdl("gguid")) & "'", errore, "111", False) Then Return False
                                            Next

                                        End If
                                    End If
                                Else
                                    INS = True
                                End If

                                'INSERIMENTO
                                If INS Then
                                    ' The sixteen fixed columns and the mapped target columns must
                                    ' line up one to one with the VALUES list below; adding a
                                    ' fixed column means adding its value at the same position.
                                    Dim sqlins As String = "INSERT INTO " & OJ("TO").ToString() & "("
                                    sqlins &= "gguid,"     '0
                                    sqlins &= "tid,"                '1
                                    sqlins &= "eli,"                '2
                                    sqlins &= "arc,"                '3
                                    sqlins &= "ut,"                 '4
                                    sqlins &= "uta,"                '5
                                    sqlins &= "exp,"                '6
                                    sqlins &= "gguidp,"             '7
                                    sqlins &= "ind,"                '8
                                    sqlins &= "utc,"                '9
                                    sqlins &= "tidc,"               '10
                                    sqlins &= "tap,"                '11
                                    sqlins &= "dsp,"                '12
                                    sqlins &= "dsc,"                '13
                                    sqlins &= "dsq1,"               '14
                                    sqlins &= "dsq2,"               '15
                                    For Each g() As Object In listatmp
                                        sqlins &= "[" & g(1) & "],"
                                    Next
                                    sqlins = Mid(sqlins, 1, Len(sqlins) - 1) & ")"
                                    sqlins &= " VALUES('" & Guid.NewGuid.ToString() & "',"
                                    sqlins &= MMain.NT.NTID() & ","
                                    ' eli and arc are written without quotes, so their field
                                    ' values must already be valid SQL literals.
                                    sqlins &= Dettaglio.ElencoCampi("eli").ValoreCampo & ","
                                    sqlins &= Dettaglio.ElencoCampi("arc").ValoreCampo & ","
                                    sqlins &= "'" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                    sqlins &= "'" & MMain.NT.CONVAP(CUTA) & "',"
                                    sqlins &= "'',"
                                    sqlins &= "'" & MMain.NT.CONVAP(Dettaglio.ElencoCampi("gguid").ValoreCampo) & "',"
                                    sqlins &= ContaRighe.ToString() & ","
                                    sqlins &= "'" & MMain.NT.CONVAP(Sistema.NomeUtente) & "',"
                                    sqlins &= MMain.NT.NTID() & ","
                                    ' The tap column records the source record's table name, next
                                    ' to gguidp which holds its gguid.
                                    sqlins &= "'" & Dettaglio.NomeTabella & "',"
                                    sqlins &= "'',"
                                    sqlins &= "'',"
                                    sqlins &= "0,"
                                    sqlins &= "0,"

                                    ' Values come from the source column name (item 0) of each
                                    ' mapping, in the same order as the target columns listed
                                    ' above.
                                    For Each g() As Object In listatmp
                                        sqlins &= MMain.DB.PreparaCampoXSQL(rw.Table.Columns(g(0)), rw(g(0))) & ","
                                    Next
                                    sqlins = Mid(sqlins, 1, Len(sqlins) - 1) & ")"

                                    If Not Sistema.EseguiSQL(sqlins, errore, "114", False) Then Return False

                                End If

                            End If
                        Next

                    End If
                Next
            End If

            '*********************************************************************************************************************************
            'CALCOLO MOVIMENTAZIONI
            '*********************************************************************************************************************************
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "MOVIMENTI MAGAZZINO")
            Dim DoMovimentazione As Boolean = False

            Dim ArrayTabelleMov As New List(Of String)

            If ArrayMovimentazioni.Count > 0 Then
                For Each DM As DatMovimentazioni In ArrayMovimentazioni
                    ' Zero quantities are skipped and do not count as a movement; each non-zero
                    ' one adds its quantity to the parent table's quantity field and stamps tid,
                    ' ut and uta. The entry's Condizione is appended to the WHERE clause.
                    If DM.ValoreQta <> 0 Then
                        ' Each touched table is listed once, so the main form refreshes each one
                        ' only once after all updates.
                        If Not ArrayTabelleMov.Contains(DM.NomeTabellaPadre) Then ArrayTabelleMov.Add(DM.NomeTabellaPadre)
                        DoMovimentazione = True

                        If Not Sistema.EseguiSQL("UPDATE " & DM.NomeTabellaPadre & " SET tid=" & MMain.NT.NTID() & ",ut='" & MMain.NT.CONVAP(Sistema.NomeUtente) & "'," & DM.CampoQtaPadre & "=" & DM.CampoQtaPadre & "+" & MMain.NT.CONVI(DM.ValoreQta) & ",uta='" & MMain.NT.CONVAP(CUTA) & "' WHERE gguid='" & MMain.NT.CONVAP(DM.GGUID) & "' " & DM.Condizione, errore, "116", False) Then Return False
                    End If
                Next
            End If

            If ArrayMovimentazioniDistinta.Count > 0 Then
                For Each DMD As DatMovDistinta In ArrayMovimentazioniDistinta
                    If DMD.ValoreQta <> 0 Then
                        If Not ArrayTabelleMov.Contains(DMD.NomeTabellaPadre) Then ArrayTabelleMov.Add(DMD.NomeTabellaPadre)
                        DoMovimentazione = True

                        'MOVIMENTAZIONE RECORDSET DI RIFERIMENTO
                        If Not MovimentaDistintaBase(Sistema, DMD, errore) Then Return False

                    End If
                Next
            End If


            ' When any movement was applied, each status field's dat_ companion is set, in memory
            ' and in the database, to {"E":1,"M":<movement gguids>}. The next save reads this to
            ' reverse the same movements.
            If DoMovimentazione Then
                For Each crbase As Object() In VecchieMovimentazioni

                    Dim DictValore As New Dictionary(Of String, Object)
                    DictValore.Add("E", 1)
                    DictValore.Add("M", crbase(1))

                    Dettaglio.ElencoCampi("dat_" & DirectCast(crbase(0), CDati.CCampoControllo).NomeCampo).ValoreCampoOLD = Newtonsoft.Json.JsonConvert.SerializeObject(DictValore)
                    If Not Sistema.EseguiSQL("UPDATE " & Dettaglio.NomeTabella & " SET dat_" & DirectCast(crbase(0), CDati.CCampoControllo).NomeCampo & "='" & MMain.NT.CONVAP(Dettaglio.ElencoCampi("dat_" & DirectCast(crbase(0), CDati.CCampoControllo).NomeCampo).ValoreCampoOLD) & "' WHERE gguid='" & MMain.NT.CONVAP(Dettaglio.GGUID) & "'", errore, "119", False) Then Return False
                Next
            End If

            If Not IsNothing(MMain.FM) Then
                For Each Trb As String In ArrayTabelleMov
                    If Not MMain.FM.ForzaAggiornaAnagrafica(Trb, errore) Then Return False
                Next
            End If

            'CONTROLLO DEI TRIGGER
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "ESECUZIONE TRIGGER DI SCRITTURA")
            Dim RitornoTrigger As Boolean = True

            ' Each write trigger runs its SQL only if every condition in its "cond" list holds;
            ' the first failing condition stops checking for that trigger, and the result is reset
            ' for each trigger.
            For Each T As Newtonsoft.Json.Linq.JObject In Dettaglio.TriggerScrittura
                RitornoTrigger = True

                ' A trigger with an empty condition list always runs.
                If T("cond").Count > 0 Then
                    For Each c As Newtonsoft.Json.Linq.JObject In T("cond")
                        'CONTROLLO FORMALE DEL DATO
                        Select Case CInt(c("CO"))
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_uguale
                                ' Equality, inequality and contains compare the field's value
                                ' converted to a string against V1 as text; the ordering cases
                                ' compare the raw field value with V1 read as a number.
                                If MMain.DB.ConvertiValoreCampoInStringa(Sistema, Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())), Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo, True) <> c("V1").ToString() Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_diverso
                                If MMain.DB.ConvertiValoreCampoInStringa(Sistema, Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())), Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo, True) = c("V1").ToString() Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore
                                If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo < CDbl(MMain.NT.CONVI(CDbl(c("V1").ToString())))) Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_minore_uguale
                                If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo <= CDbl(MMain.NT.CONVI(CDbl(c("V1").ToString())))) Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore
                                If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo > CDbl(MMain.NT.CONVI(CDbl(c("V1").ToString())))) Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_maggiore_uguale
                                If Not (Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo >= CDbl(MMain.NT.CONVI(CDbl(c("V1").ToString())))) Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_compreso
                                ' Passes only when the value lies strictly between V1 and V2; a
                                ' value equal to either bound fails.
                                If Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo <= CDbl(MMain.NT.CONVI(CDbl(c("V1").ToString()))) Or Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo >= CDbl(MMain.NT.CONVI(CDbl(c("V2").ToString()))) Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_non_compreso
                                ' Code 8 passes where code 7 fails. For example, V1=5 and V2=10
                                ' accept 5, 10 and 11 but reject 6.
                                If Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo > CDbl(MMain.NT.CONVI(CDbl(c("V1").ToString()))) And Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo < CDbl(MMain.NT.CONVI(CDbl(c("V2").ToString()))) Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                            Case CCondizione.TipoCondizioniTrigger.Campo_Costante_contiene
                                If Not MMain.DB.ConvertiValoreCampoInStringa(Sistema, Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())), Dettaglio.ElencoCampi(MMain.NT.NPAR(c("C").ToString())).ValoreCampo, True).Contains(c("V1").ToString()) Then
                                    RitornoTrigger = False
                                    Exit For
                                End If
                        End Select
                    Next
                End If

                If RitornoTrigger Then
                    ' Each field token in the trigger SQL whose NPAR name is a record field is
                    ' replaced by that field's SQL-formatted value; tokens that match no field are
                    ' left as they are.
                    Dim campi = MMain.NT.EstraiListaCondizioni(T("sql").ToString())
                    Dim sql As String = T("sql").ToString()

                    If sql <> "" Then
                        For Each campo As String In campi
                            Dim nc As String = MMain.NT.NPAR(campo)

                            If Dettaglio.ElencoCampi.ContainsKey(nc) Then
                                sql = Replace(sql, campo, MMain.DB.PreparaCampoXSQL(Dettaglio.ElencoCampi(nc).TipoCampo, Sistema.TipoDB, Dettaglio.ElencoCampi(nc).ValoreCampo))
                            End If

                        Next

                        ' Fixed placeholders are replaced after the fields: user name, NTID, the
                        ' current time in the current culture's default format, and the language.
                        sql = Replace(sql, "*NUSER*", MMain.NT.CONVAP(Sistema.NomeUtente))
                        sql = Replace(sql, "*NTID*", MMain.NT.NTID().ToString())
                        sql = Replace(sql, "*NOW*", Now.ToString())

                        sql = Replace(sql, "*LANG*", MMain.NT.Lingua)

                        If Not Sistema.EseguiSQL(sql, errore, "115", False) Then Return False
                    End If
                End If
            Next

            If Not IsNothing(MMain.FM) Then
                ' The main form, when present, refreshes its lists after every write, including
                ' trigger side effects.
                If Not MMain.FM.AggiornaAnagrafiche(Dettaglio, errore) Then Return False
            End If


            ' Temporary files for this record are forgotten only once all writes above have
            ' succeeded.
            Dettaglio.ElencoTEMPFile.Clear()

            'DOCUMENTI IN SOSPESO
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "SALVATAGGIO DOCUMENTI IN SOSPESO")
            If Not IsNothing(Dettaglio.DocumentiInSospeso) Then


                ' Pending documents are saved only if their data was loaded. Clearing DatiCaricati
                ' before Refresh makes it reload from the database.
                If Dettaglio.DocumentiInSospeso.DatiCaricati Then
                    If Not Dettaglio.DocumentiInSospeso.Salva(errore) Then Return False

                    'PER RINFRESCARE I VALORI BLOCCATI
                    Dettaglio.DocumentiInSospeso.DatiCaricati = False
                    Dettaglio.DocumentiInSospeso.Refresh()

                    If Dettaglio.DocumentiInSospeso.Attivo Then

                        ' Only the first pending entry's field is notified of a change (the loop
                        ' exits at once); the screen is then redrawn and the data marked loaded
                        ' again.
                        For Each i As CDocumentiSospeso.CSospeso In Dettaglio.DocumentiInSospeso.Sospesi
                            Dettaglio.DocumentiInSospeso.ValoreCambiato(Dettaglio.ElencoCampi(i.CPCOL), True)
                            Exit For
                        Next
                        Dettaglio.DocumentiInSospeso.AggiornaSchermata()
                        Dettaglio.DocumentiInSospeso.DatiCaricati = True
                    End If
                End If
            End If


            'PROMEMORIA
            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "AGGIORNAMENTO PROMEMORIA")
            Dim RinfreshAvvisi As Boolean = False
            ' The reminder update sets RinfreshAvvisi through ByRef; only then are the record's
            ' reminder control and the form's notifications reloaded.
            If Not MMain.DB.AggiornaPromemoriaDettaglio(Sistema, Dettaglio, RinfreshAvvisi, errore) Then Return False
            If RinfreshAvvisi Then
                If Not Dettaglio.ControlloPromemoria.Aggiorna(errore) Then Return False
                If Not IsNothing(MMain.FM) Then
                    If Not MMain.FM.CNotifiche1.Aggiorna(errore) Then Return False
                End If
            End If


            ' Stage 4 scripts run after everything is saved, and a failure still makes the save
            ' return False even though the data is already written.
            If Sistema.IndiceScript.ContainsKey(Dettaglio.NomeTabella & "-" & 4) Then
                If Sistema.IndiceScript(Dettaglio.NomeTabella & "-" & 4).Execute(MMain.FM, MMain.NT, MMain.DB, Dettaglio, errore) = False Then Return False
            End If
            If Sistema.IndiceScriptLUA.ContainsKey(Dettaglio.NomeTabella & "-" & 4) Then
                For Each sc In Sistema.IndiceScriptLUA(Dettaglio.NomeTabella & "-" & 4)
                    DirectCast(sc.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                    If MMain.LUA.Esegui(sc, errore, True) = False Then Return False
                Next
            End If

            '- SE CLOUD FORZO UN ALLINEAMENTO DEI DATI VERSO IL CLOUD
            If Not IsNothing(MMain.NT.Sistema) Then
                If Sistema.Cloud Then
                    ' A cloud sync is forced only when the record was modified or its user
                    ' assignment changed. Any exception from it is swallowed, so a sync failure
                    ' never fails the save.
                    If Dettaglio.MODATT Or CambioUTA Then
                        Try
                            MMain.DB.DASINCRONIZZARE = True
                            MMain.FM.SincronizzaSilenzioso()
                        Catch ex As Exception
                            Dim tex = ex

                        End Try
                    End If
                End If
            End If

            '*************************************************************
            'AGGIORNAMENTO PANNELLI ESTERNI CON NUOVO GGUID
            '*************************************************************
            For Each PP As IPanelE In Dettaglio.ListaPannelli
                ' External panels receive the final gguid before saving, so a new record's panels
                ' attach to it; a panel error is reported as P-EX-SAVE with the panel's message.
                PP.GGUID = Dettaglio.GGUID

                Dim errx As New CZenrerex.CError
                If Not PP.Save(errx) Then
                    errore.CodiceErrore = "P-EX-SAVE"
                    errore.MessaggioErrore = errx.Message

                    Return False
                End If
            Next

            MMain.NT.SalvaFileLog(MMain.NT.PercorsoProgramma & "save_log.txt", "FINITO SALVATAGGIO")
            ' MODATT is cleared only here, so any failed step leaves the record marked as
            ' modified.
            Dettaglio.MODATT = False
            Return True
        Catch ex As Exception
            ' Any unexpected exception ends the save with code E030 and the exception's message.
            errore.CodiceErrore = "E030"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

    End Function

End Class
