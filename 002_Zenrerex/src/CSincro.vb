Imports System.Data.OleDb
Imports DevExpress.XtraBars.Navigation
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Packages. A package is one dictionary: "data" {SEED, SSEED, TEMPLATE}; "tables", "fields" and
''' "users", the rows of so_tables, so_fields and so_users (column → value); "sync_box", rows of
''' the other tables as {gguid, tid, arc, ut, uta, client, tablename, command, cvalues}, cvalues
''' being the JSON of the row (a date field as its TidToNum number, 0 when empty); "import_data",
''' rows in the sync_box form, in a data package; "file", the attachments (NT.SalvaPacchetto).
''' Installing writes, for every row it touches, what puts it back into AntiPacchetto, itself a
''' package: the earlier row, or for a new one the row with eli=1 (tables, fields, users) or
''' command "delete" (sync_box). The cloud members are in CSincro.Cloud.vb.
''' </summary>
Partial Friend Class CSincro

    Public AntiPacchetto As New Dictionary(Of String, Object)
    Public AntiPacchettoCreato As Boolean = False
    ''' <summary>The rows the last install added, changed and removed, each as {table, gguid}.</summary>
    Public ListaNuoviDati As New List(Of List(Of String))
    Public ListaAggiornamentiDati As New List(Of List(Of String))
    Public ListaEliminatiDati As New List(Of List(Of String))

    ''' <summary>Tables of one installation or one user, or with keys of their own: no sync_box carries them.</summary>
    Private Shared ReadOnly TabelleLocali As String() = {"so_tables", "so_fields", "so_users", "so_localusers", "so_gridusers", "so_dashboard", "so_dbversion", "so_my", "so_tempimport"}
    ''' <summary>so_settings keys of the licence, the plan and the limits: the database keeps its own.</summary>
    Private Shared ReadOnly ChiaviLicenza As String() = {"KEY", "LIM", "CSCAD", "TCLOUD", "DCLOUD", "PRUSER", "QTUSER"}

    Private ColonneTabelle As New Dictionary(Of String, List(Of String))
    Private TipiTabelle As New Dictionary(Of String, Dictionary(Of String, CDati.TipoCampo))
    Private ConAnti As Boolean
    Private BloccaSincronia As Boolean
    Private SettaggiCambiati As Boolean
    Private NavAvanzamento As NavButton
    Private BarraAvanzamento As TileNavPane
    Private Fatti, Totale As Integer

    ''' <summary>
    ''' The system's structure, its program rows (modules, scripts, prints, trees, counters, lists,
    ''' settings: the so_ tables) and, with ConDati, the rows of every other table. A closed
    ''' connection is opened for the reading and closed again.
    ''' </summary>
    Public Function EstraiDataBase(Sistema As CSistema, ConDati As Boolean, ByRef errore As CPocketSell.CErrore) As Dictionary(Of String, Object)
        errore.Reset()
        Dim Chiudere As Boolean = False
        Try
            If IsNothing(Sistema.CN) Then Sistema.CN = New OleDbConnection With {.ConnectionString = Replace(Sistema.StringaDataBase, "**VOLUME**", NT.VolumeProgramma)}
            If Sistema.CN.State = ConnectionState.Closed Then
                Sistema.CN.Open()
                Chiudere = True
            End If
            Dim Pacchetto As New Dictionary(Of String, Object)
            Pacchetto.Add("data", DatiSeme(Sistema))
            Pacchetto.Add("tables", Righe(Leggi(Sistema, "SELECT * FROM so_tables WHERE eli=0")))
            Pacchetto.Add("fields", Righe(Leggi(Sistema, "SELECT * FROM so_fields WHERE eli=0")))
            Pacchetto.Add("users", Righe(Leggi(Sistema, "SELECT * FROM so_users")))
            Dim SyncBox As New List(Of Object)
            For Each NomeTabella As String In Sistema.ElencoTabelle().Keys
                If Mid(NomeTabella, 1, 3) = "lo_" OrElse TabelleLocali.Contains(NomeTabella) Then Continue For
                ' Reminders belong to the records, so they are data.
                If Not ConDati AndAlso (Mid(NomeTabella, 1, 3) <> "so_" OrElse NomeTabella = "so_notifications") Then Continue For
                Dim Lista As List(Of Object) = Estrai_RigheXSynBOX(Sistema, Leggi(Sistema, "SELECT * FROM " & NomeTabella), NomeTabella, errore)
                If IsNothing(Lista) Then Return Nothing
                SyncBox.AddRange(Lista)
            Next
            Pacchetto.Add("sync_box", SyncBox)
            Return Pacchetto
        Catch ex As Exception
            errore.CodiceErrore = "E490"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        Finally
            If Chiudere Then Sistema.CN.Close()
        End Try
    End Function

    ''' <summary>
    ''' The rows of DT as sync_box items of NomeTabella, as the script editors export them: the
    ''' fields' values through ControllaNullSYNC, a date field as its TidToNum number (0 when
    ''' empty), the other columns as they are but for binary ones (thumbnails), which are left out.
    ''' </summary>
    Public Function Estrai_RigheXSynBOX(Sistema As CSistema, DT As DataTable, NomeTabella As String, ByRef errore As CPocketSell.CErrore, Optional Comando As String = Nothing, Optional ElencoTipi As Dictionary(Of String, CDati.TipoCampo) = Nothing) As List(Of Object)
        errore.Reset()
        Try
            If IsNothing(ElencoTipi) Then ElencoTipi = Sistema.ElencoTipoCampi(NomeTabella)
            Dim Lista As New List(Of Object)
            For Each Rw As DataRow In DT.Rows
                If Rw.RowState = DataRowState.Deleted Then Continue For
                Dim Riga As New Dictionary(Of String, Object)
                For Each C As String In {"gguid", "tid", "arc", "ut", "uta"}
                    Riga.Add(C, If(DT.Columns.Contains(C), DB.ControllaNull(DT.Columns(C), Rw(C)), ""))
                Next
                Riga.Add("client", 0)
                Riga.Add("tablename", NomeTabella)
                Riga.Add("command", If(Comando, "insert"))
                Dim Valori As New Dictionary(Of String, Object)
                For Each Colonna As DataColumn In DT.Columns
                    If Colonna.DataType Is GetType(Byte()) Then Continue For
                    If Not ElencoTipi.ContainsKey(Colonna.ColumnName) Then
                        Valori.Add(Colonna.ColumnName, Rw(Colonna))
                    ElseIf ElencoTipi(Colonna.ColumnName) = CDati.TipoCampo.Data Then
                        Valori.Add(Colonna.ColumnName, If(IsDBNull(Rw(Colonna)), 0, NT.TidToNum(CDate(Rw(Colonna)))))
                    Else
                        Valori.Add(Colonna.ColumnName, DB.ControllaNullSYNC(Colonna, Rw(Colonna)))
                    End If
                Next
                Riga.Add("cvalues", JsonConvert.SerializeObject(Valori))
                Lista.Add(Riga)
            Next
            Return Lista
        Catch ex As Exception
            errore.CodiceErrore = "E491"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies a package to the open system, in order: tables (created with CreaTabella, dropped
    ''' with EliminaTabella when the row says eli=1), fields (CreaCampoInTabella / EliminaCampo),
    ''' users, then the sync_box rows (added, changed, or removed by command "delete"). so_settings
    ''' goes into the system's own row, which keeps its licence keys, and is read again. data.SEED
    ''' becomes the system's seed. Tables and fields are known by name, all other rows by gguid.
    ''' DaServer, ConStruttura and SoloNuovi belong to the cloud synchronisation: every local
    ''' caller passes False, True, False and the local install reads none of them. BloccaSinc
    ''' keeps the changes from marking the database for synchronisation, as in EseguiSQL. The
    ''' progress shows on NavEtichetta unless Invisibile.
    ''' </summary>
    Public Function InstallaPacchetto(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, CreaAntiPacchetto As Boolean, Pacchetto As Dictionary(Of String, Object), DaServer As Boolean, ConStruttura As Boolean, SoloNuovi As Boolean, BloccaSinc As Boolean, ByRef errore As CPocketSell.CErrore, NavEtichetta As NavButton, BarraEtichetta As TileNavPane, Invisibile As Boolean) As Boolean
        errore.Reset()
        Inizia(Sistema, CreaAntiPacchetto, BloccaSinc, If(Invisibile, Nothing, NavEtichetta), BarraEtichetta)
        Try
            Dim Tabelle As JArray = Elenco(Pacchetto, "tables"), Campi As JArray = Elenco(Pacchetto, "fields")
            Dim Utenti As JArray = Elenco(Pacchetto, "users"), SyncBox As JArray = Elenco(Pacchetto, "sync_box")
            Totale = Tabelle.Count + Campi.Count + Utenti.Count + SyncBox.Count
            For Each T As JObject In Tabelle
                If Not InstallaTabella(Sistema, T, errore) Then Return False
            Next
            For Each C As JObject In Campi
                If Not InstallaCampo(Sistema, C, errore) Then Return False
            Next
            For Each U As JObject In Utenti
                Avanza()
                Dim Dove As New Dictionary(Of String, Object) From {{"gguid", U("gguid").ToString}}
                Dim Prima As DataTable = Cerca(Sistema, "so_users", Dove)
                If Prima.Rows.Count > 0 Then AntiRighe("users", Prima) Else AntiEliminato("users", U)
                If Not Scrivi(Sistema, "so_users", Valori(U, Nothing), Dove, Prima.Rows.Count = 0, errore) Then Return False
                Segna(If(Prima.Rows.Count = 0, ListaNuoviDati, ListaAggiornamentiDati), "so_users", Dove("gguid"))
            Next
            For Each R As JObject In SyncBox
                If Not InstallaRiga(Sistema, R, errore) Then Return False
            Next
            If Not Concludi(Sistema, errore) Then Return False
            If Pacchetto.ContainsKey("data") AndAlso Not IsNothing(Pacchetto("data")) Then
                Dim Seme As JToken = Token(Pacchetto("data"))("SEED")
                If Not IsNothing(Seme) AndAlso Seme.ToString <> "" Then Sistema.Seme = Seme.ToString
            End If
        Catch ex As Exception
            errore.CodiceErrore = "E492"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds or updates the rows of a data package ("import_data", in the sync_box form) and loads
    ''' its files. No reverse package is kept.
    ''' </summary>
    Public Function InstallaPacchettoDati(Settaggi As CPocketSell.CSettaggi, Sistema As CSistema, Pacchetto As Dictionary(Of String, Object), ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Inizia(Sistema, False, False, Nothing, Nothing)
        Try
            For Each R As JObject In Elenco(Pacchetto, "import_data")
                If Not InstallaRiga(Sistema, R, errore) Then Return False
            Next
            If Not Concludi(Sistema, errore) Then Return False
            If Pacchetto.ContainsKey("file") Then Return NT.CaricaFileDaPacchetto(Settaggi, Sistema, Elenco(Pacchetto, "file"), errore)
        Catch ex As Exception
            errore.CodiceErrore = "E493"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Sub Inizia(Sistema As CSistema, CreaAnti As Boolean, BloccaSinc As Boolean, NavEtichetta As NavButton, BarraEtichetta As TileNavPane)
        AntiPacchetto = New Dictionary(Of String, Object) From {{"data", DatiSeme(Sistema)}, {"tables", New List(Of Object)}, {"fields", New List(Of Object)}, {"users", New List(Of Object)}, {"sync_box", New List(Of Object)}}
        AntiPacchettoCreato = False
        ListaNuoviDati.Clear()
        ListaAggiornamentiDati.Clear()
        ListaEliminatiDati.Clear()
        ColonneTabelle.Clear()
        TipiTabelle.Clear()
        ConAnti = CreaAnti
        BloccaSincronia = BloccaSinc
        SettaggiCambiati = False
        NavAvanzamento = NavEtichetta
        BarraAvanzamento = BarraEtichetta
        Fatti = 0
        Totale = 0
    End Sub

    ''' <summary>Settings that changed are read back, so that the callers' SalvaSettaggiSO keeps them.</summary>
    Private Function Concludi(Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean
        For Each K As String In {"tables", "fields", "users", "sync_box"}
            If AntiPacchetto(K).Count > 0 Then AntiPacchettoCreato = True
        Next
        If SettaggiCambiati Then Return Sistema.LeggiSettaggiSO(errore)
        Return True
    End Function

    Private Function InstallaTabella(Sistema As CSistema, T As JObject, ByRef errore As CPocketSell.CErrore) As Boolean
        Avanza()
        Dim Nome As String = LCase(T("tablename").ToString)
        Dim Dove As New Dictionary(Of String, Object) From {{"tablename", Nome}}
        Dim Prima As DataTable = Cerca(Sistema, "so_tables", Dove)
        Dim Esiste As Boolean = DB.EsisteTabella(Nome, Sistema)
        ColonneTabelle.Remove(Nome)
        If Eliminato(T) Then
            If Not Esiste Then Return True
            AntiRighe("tables", Prima)
            AntiRighe("fields", Cerca(Sistema, "so_fields", Dove))
            If Not DB.EliminaTabella(Sistema, Nome, New List(Of Object), errore) Then Return False
            Segna(ListaEliminatiDati, "so_tables", T("gguid"))
            Return True
        End If
        If Not Esiste Then
            AntiEliminato("tables", T)
            ' CreaTabella writes the so_tables row, which the package's values then fill.
            If Not DB.CreaTabella(Nome, Sistema, errore, True) Then Return False
        ElseIf Prima.Rows.Count > 0 Then
            AntiRighe("tables", Prima)
        End If
        If Not Scrivi(Sistema, "so_tables", Valori(T, Nothing), Dove, Esiste AndAlso Prima.Rows.Count = 0, errore) Then Return False
        Segna(If(Esiste, ListaAggiornamentiDati, ListaNuoviDati), "so_tables", T("gguid"))
        Return True
    End Function

    Private Function InstallaCampo(Sistema As CSistema, C As JObject, ByRef errore As CPocketSell.CErrore) As Boolean
        Avanza()
        Dim Tabella As String = LCase(C("tablename").ToString), Nome As String = LCase(C("fieldname").ToString)
        Dim Dove As New Dictionary(Of String, Object) From {{"tablename", Tabella}, {"fieldname", Nome}}
        Dim Prima As DataTable = Cerca(Sistema, "so_fields", Dove)
        ColonneTabelle.Remove(Tabella)
        TipiTabelle.Remove(Tabella)
        If Eliminato(C) Then
            If Prima.Rows.Count = 0 OrElse Not DB.EsisteTabella(Tabella, Sistema) Then Return True
            AntiRighe("fields", Prima)
            If Not DB.EliminaCampo(Sistema, Tabella, Nome, CInt(Prima.Rows(0)("fieldtype")), New List(Of Object), errore) Then Return False
            Segna(ListaEliminatiDati, "so_fields", Prima.Rows(0)("gguid"))
            Return True
        End If
        Dim ColonnaNuova As Boolean = Not DB.EsisteCampo(Tabella, Nome, Sistema)
        If ColonnaNuova AndAlso Not DB.CreaCampoInTabella(CInt(C("fieldtype")), Tabella, Nome, Sistema, errore) Then Return False
        ' A row for a column that was already there can't be taken back without dropping it.
        If Prima.Rows.Count > 0 Then AntiRighe("fields", Prima) Else If ColonnaNuova Then AntiEliminato("fields", C)
        If Not Scrivi(Sistema, "so_fields", Valori(C, Nothing), Dove, Prima.Rows.Count = 0, errore) Then Return False
        Segna(If(Prima.Rows.Count = 0, ListaNuoviDati, ListaAggiornamentiDati), "so_fields", C("gguid"))
        Return True
    End Function

    ''' <summary>One sync_box item: its row added, changed or, for command "delete", removed.</summary>
    Private Function InstallaRiga(Sistema As CSistema, R As JObject, ByRef errore As CPocketSell.CErrore) As Boolean
        Avanza()
        Dim Nome As String = LCase(R("tablename").ToString)
        Dim Dati As JObject = Oggetto(R("cvalues"))
        Dim GGUID As String = If(R("gguid"), Dati("gguid")).ToString
        Dim Comando As String = LCase(If(R("command"), "insert").ToString)
        Dim Dove As New Dictionary(Of String, Object) From {{"gguid", GGUID}}
        If Colonne(Sistema, Nome).Count = 0 Then
            If Comando = "delete" Then Return True
            errore.CodiceErrore = "E494"
            errore.MessaggioErrore = NT.TR("PACKNOCOMPATIBLE") & " (" & Nome & ")"
            Return False
        End If
        If Not TipiTabelle.ContainsKey(Nome) Then TipiTabelle.Add(Nome, Sistema.ElencoTipoCampi(Nome))
        Dim Prima As DataTable = Cerca(Sistema, Nome, Dove)

        If Comando = "delete" Then
            If Prima.Rows.Count = 0 Then Return True
            If Not AntiSyncBox(Sistema, Nome, Prima, "insert", errore) Then Return False
            If Not Esegui(Sistema, "DELETE FROM " & Nome & " WHERE gguid=@p0", New List(Of Object) From {GGUID}, errore) Then Return False
            Segna(ListaEliminatiDati, Nome, GGUID)
            Return True
        End If

        If Nome = "so_settings" Then
            Dim Locale As DataTable = Leggi(Sistema, "SELECT * FROM so_settings ORDER BY tid DESC")
            If Locale.Rows.Count > 0 Then
                While Locale.Rows.Count > 1
                    Locale.Rows.RemoveAt(1)
                End While
                Dim Param As JObject = Oggetto(Dati("param")), ParamLocale As JObject = Oggetto(Locale.Rows(0)("param"))
                For Each K As String In ChiaviLicenza
                    Param.Remove(K)
                    If ParamLocale.ContainsKey(K) Then Param(K) = ParamLocale(K)
                Next
                If Not AntiSyncBox(Sistema, Nome, Locale, "update", errore) Then Return False
                If Not Esegui(Sistema, "UPDATE so_settings SET [param]=@p0,tid=@p1 WHERE gguid=@p2", New List(Of Object) From {Param.ToString(Formatting.None), NT.NTID, Locale.Rows(0)("gguid")}, errore) Then Return False
                SettaggiCambiati = True
                Segna(ListaAggiornamentiDati, Nome, Locale.Rows(0)("gguid"))
                Return True
            End If
        End If

        Dim Riga As Dictionary(Of String, Object) = Valori(Dati, TipiTabelle(Nome))
        Riga("gguid") = GGUID
        If Prima.Rows.Count > 0 Then
            If Not AntiSyncBox(Sistema, Nome, Prima, "update", errore) Then Return False
        ElseIf ConAnti Then
            AntiPacchetto("sync_box").Add(New Dictionary(Of String, Object) From {{"gguid", GGUID}, {"tablename", Nome}, {"command", "delete"}})
        End If
        If Not Scrivi(Sistema, Nome, Riga, Dove, Prima.Rows.Count = 0, errore) Then Return False
        Segna(If(Prima.Rows.Count = 0, ListaNuoviDati, ListaAggiornamentiDati), Nome, GGUID)
        Return True
    End Function

    ''' <summary>
    ''' INSERT (Nuova) or UPDATE … WHERE Dove of the values whose column the table has, as
    ''' parameters. An update leaves gguid and the Dove columns alone; an insert takes the Dove
    ''' values, and a new gguid when a row found by name brings one that is taken.
    ''' </summary>
    Private Function Scrivi(Sistema As CSistema, Tabella As String, Dati As Dictionary(Of String, Object), Dove As Dictionary(Of String, Object), Nuova As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Presenti As List(Of String) = Colonne(Sistema, Tabella)
        If Nuova Then
            For Each K As String In Dove.Keys
                Dati(K) = Dove(K)
            Next
            If Not Dove.ContainsKey("gguid") AndAlso Dati.ContainsKey("gguid") AndAlso Cerca(Sistema, Tabella, New Dictionary(Of String, Object) From {{"gguid", Dati("gguid")}}).Rows.Count > 0 Then Dati("gguid") = Guid.NewGuid.ToString
        End If
        Dim Parametri As New List(Of Object)
        Dim Nomi As New List(Of String)
        For Each K As String In Dati.Keys
            If Not Presenti.Contains(LCase(K)) Then Continue For
            If Not Nuova AndAlso (LCase(K) = "gguid" OrElse Dove.ContainsKey(LCase(K))) Then Continue For
            Nomi.Add(If(Nuova, "[" & K & "]", "[" & K & "]=@p" & Parametri.Count))
            Parametri.Add(Dati(K))
        Next
        If Nomi.Count = 0 Then Return True
        Dim Comando As String
        If Nuova Then
            Comando = "INSERT INTO " & Tabella & " (" & Join(Nomi.ToArray, ",") & ") VALUES (" & Join(Enumerable.Range(0, Nomi.Count).Select(Function(i) "@p" & i).ToArray, ",") & ")"
        Else
            Comando = "UPDATE " & Tabella & " SET " & Join(Nomi.ToArray, ",") & " WHERE " & Condizione(Dove, Parametri)
        End If
        Return Esegui(Sistema, Comando, Parametri, errore)
    End Function

    ''' <summary>"[a]=@pN AND …", its values appended to Parametri in the markers' order (Jet binds by position).</summary>
    Private Shared Function Condizione(Dove As Dictionary(Of String, Object), Parametri As List(Of Object)) As String
        Dim Parti As New List(Of String)
        For Each K As String In Dove.Keys
            Parti.Add("[" & K & "]=@p" & Parametri.Count)
            Parametri.Add(Dove(K))
        Next
        Return Join(Parti.ToArray, " AND ")
    End Function

    Private Function Cerca(Sistema As CSistema, Tabella As String, Dove As Dictionary(Of String, Object)) As DataTable
        Dim Parametri As New List(Of Object)
        Return Leggi(Sistema, "SELECT * FROM " & Tabella & " WHERE " & Condizione(Dove, Parametri), Parametri)
    End Function

    Private Shared Function Leggi(Sistema As CSistema, Testo As String, Optional Parametri As List(Of Object) = Nothing) As DataTable
        Dim DT As New DataTable
        Using Adattatore As New OleDbDataAdapter(Sistema.ComandoSQL(Testo, If(Parametri?.ToArray, {})))
            Adattatore.Fill(DT)
        End Using
        Return DT
    End Function

    Private Function Esegui(Sistema As CSistema, Testo As String, Parametri As List(Of Object), ByRef errore As CPocketSell.CErrore) As Boolean
        Try
            Sistema.ComandoSQL(Testo, If(Parametri?.ToArray, {})).ExecuteNonQuery()
            If Not BloccaSincronia Then DB.DASINCRONIZZARE = True
        Catch ex As Exception
            errore.CodiceErrore = "E495"
            errore.MessaggioErrore = ex.Message & " (" & Testo & ")"
            Return False
        End Try
        Return True
    End Function

    ''' <summary>The table's columns, lowercased, kept until the install changes them; none for a missing table.</summary>
    Private Function Colonne(Sistema As CSistema, Tabella As String) As List(Of String)
        If Not ColonneTabelle.ContainsKey(Tabella) Then ColonneTabelle.Add(Tabella, Sistema.ElencoCampi(Tabella).Select(Function(c) LCase(c)).ToList)
        Return ColonneTabelle(Tabella)
    End Function

    ''' <summary>Each column → value of the rows, as the rewind packages of CDati hold them.</summary>
    Private Shared Function Righe(DT As DataTable) As List(Of Object)
        Dim Lista As New List(Of Object)
        For Each Rw As DataRow In DT.Rows
            Dim Riga As New Dictionary(Of String, Object)
            For Each Colonna As DataColumn In DT.Columns
                If Colonna.DataType IsNot GetType(Byte()) Then Riga.Add(Colonna.ColumnName, DB.ControllaNull(Colonna, Rw(Colonna)))
            Next
            Lista.Add(Riga)
        Next
        Return Lista
    End Function

    ''' <summary>A package row's values for the database: JSON null as DBNull, a date field's number (0 = empty) as its date.</summary>
    Private Shared Function Valori(Riga As JObject, Tipi As Dictionary(Of String, CDati.TipoCampo)) As Dictionary(Of String, Object)
        Dim D As New Dictionary(Of String, Object)
        For Each P As JProperty In Riga.Properties
            Dim V As JToken = P.Value
            If V.Type = JTokenType.Null Then
                D(P.Name) = DBNull.Value
            ElseIf Not IsNothing(Tipi) AndAlso Tipi.ContainsKey(P.Name) AndAlso Tipi(P.Name) = CDati.TipoCampo.Data AndAlso V.Type <> JTokenType.Date Then
                If V.ToString = "" OrElse V.ToString = "0" Then D(P.Name) = DBNull.Value Else D(P.Name) = NT.NumToTid(CDbl(V))
            ElseIf TypeOf V Is JValue Then
                D(P.Name) = CType(V, JValue).Value
            Else
                D(P.Name) = V.ToString(Formatting.None)
            End If
        Next
        Return D
    End Function

    Private Sub AntiRighe(Chiave As String, DT As DataTable)
        If ConAnti Then AntiPacchetto(Chiave).AddRange(Righe(DT))
    End Sub

    ''' <summary>What takes a new table, field or user back: its row with eli=1.</summary>
    Private Sub AntiEliminato(Chiave As String, Riga As JObject)
        If Not ConAnti Then Return
        Dim D As Dictionary(Of String, Object) = Riga.ToObject(Of Dictionary(Of String, Object))
        D("eli") = 1
        AntiPacchetto(Chiave).Add(D)
    End Sub

    Private Function AntiSyncBox(Sistema As CSistema, Nome As String, DT As DataTable, Comando As String, ByRef errore As CPocketSell.CErrore) As Boolean
        If Not ConAnti Then Return True
        Dim Lista As List(Of Object) = Estrai_RigheXSynBOX(Sistema, DT, Nome, errore, Comando, TipiTabelle(Nome))
        If IsNothing(Lista) Then Return False
        AntiPacchetto("sync_box").AddRange(Lista)
        Return True
    End Function

    Private Shared Sub Segna(Lista As List(Of List(Of String)), Tabella As String, GGUID As Object)
        Lista.Add(New List(Of String) From {Tabella, If(IsNothing(GGUID), "", GGUID.ToString)})
    End Sub

    Private Sub Avanza()
        Fatti += 1
        If IsNothing(NavAvanzamento) OrElse Fatti Mod 20 <> 0 Then Return
        NavAvanzamento.Caption = NT.TR("LOADDATA") & " " & Fatti & "/" & Totale
        If Not IsNothing(BarraAvanzamento) Then BarraAvanzamento.Refresh()
    End Sub

    Private Shared Function DatiSeme(Sistema As CSistema) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"SEED", Sistema.Seme}, {"SSEED", CInt(MMain.SuperSEME)}, {"TEMPLATE", 0}}
    End Function

    Private Shared Function Eliminato(Riga As JObject) As Boolean
        Return Not IsNothing(Riga("eli")) AndAlso Riga("eli").Type <> JTokenType.Null AndAlso CDbl(Riga("eli")) <> 0
    End Function

    ''' <summary>A package's value as JSON: as read from a file it already is; one built in memory is converted.</summary>
    Private Shared Function Token(Valore As Object) As JToken
        If TypeOf Valore Is JToken Then Return Valore
        Return JToken.FromObject(Valore)
    End Function

    Private Shared Function Elenco(Pacchetto As Dictionary(Of String, Object), Chiave As String) As JArray
        If Not Pacchetto.ContainsKey(Chiave) OrElse IsNothing(Pacchetto(Chiave)) Then Return New JArray
        Return Token(Pacchetto(Chiave))
    End Function

    ''' <summary>A JSON object given as text (cvalues, param) or as an object; anything else is an empty one.</summary>
    Private Shared Function Oggetto(Valore As Object) As JObject
        If TypeOf Valore Is JObject Then Return Valore
        Try
            Dim O As JObject = JsonConvert.DeserializeObject(Of JObject)(If(TypeOf Valore Is JValue, CType(Valore, JValue).Value, Valore).ToString)
            If Not IsNothing(O) Then Return O
        Catch ex As Exception
        End Try
        Return New JObject
    End Function

End Class
