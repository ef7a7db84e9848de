' Finds duplicate counter values and checks quantity availability for parent/child movement rows.
' ControlloTotaleContatoriDoppi reads counter fields (type 15) and their paired date fields (type
' 18) from so_fields. It counts repeated values per counter, by year when a date field is paired,
' and turns each repeated value into an error notification, using TrovaTabellaPadreDaGGUIDP to
' locate parent rows. ControllaValoriDoppiDettaglio and ControlloSingolaRigaDoppiContatori test
' one record's values against the other rows where eli=0. The Estrai helpers pick entries from a
' "state" JSON array by state name. ControllaDisponibilitaDistinta compares scaled child
' quantities with a parent control quantity, and can go one level deeper through
' ControllaMuoviDistinta.
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Partial Class CDati

  ''' <summary>
  ''' Probes each table in Sistema.ElencoTabelle for a row whose gguid equals GGUIDPadre and returns
  ''' the first matching name in lowercase. It returns "" when no table matches, and Nothing with
  ''' code E027 when a query throws, so callers can tell "not found" from failure.
  ''' </summary>
  Public Function TrovaTabellaPadreDaGGUIDP(Sistema As CSistema, GGUIDPadre As String, ByRef errore As CPocketSell.CErrore) As String
    Dim Tabella As String = ""
    errore.Reset()

    Try
      Dim elenco As Dictionary(Of String, Double) = Sistema.ElencoTabelle
      Dim keys As List(Of String) = New List(Of String)(elenco.Keys)
      Dim tbTest As DataTable

      For Each key As String In keys
        ' Tables whose name starts with so_, such as the so_fields table read below, are not
        ' probed.
        If Mid(key, 1, 3) <> "so_" Then
          tbTest = Sistema.Tabella("Select gguid FROM " & key & " WHERE gguid='" & Replace(GGUIDPadre, "'", "''") & "'")
          If tbTest.Rows.Count > 0 Then
            tbTest.Dispose()
            Return LCase(key)
          End If
        End If
      Next

    Catch ex As Exception
      errore.CodiceErrore = "E027"
      errore.MessaggioErrore = ex.Message
      Return Nothing
    End Try

    Return Tabella
  End Function


  ''' <summary>
  ''' Works in three passes: collect the counters the user may view, find repeated values with GROUP
  ''' BY queries, then reload the rows holding each repeated value and add one notification per
  ''' value. Returns an empty list when no counter fields exist. Returns Nothing with E028 on an
  ''' exception, or Nothing with E027 when a parent-table lookup fails.
  ''' </summary>
  Public Function ControlloTotaleContatoriDoppi(Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As List(Of CAvvisoProgramma)
    Dim Elenco As New List(Of CAvvisoProgramma)
    errore.Reset()
    Try
      Dim Table As DataTable
      ' Type 15 rows become counters; type 18 rows are only used as date fields paired with a
      ' counter in the same table.
      Table = Sistema.Tabella("Select * FROM so_fields WHERE (fieldtype=15 or fieldtype=18) AND eli=0")
      If Table.Rows.Count = 0 Then
        Table.Dispose()
        Return Elenco 'Non ci sono contatori
      End If
      'Recupero il totale dei contatori
      Dim Totali As New List(Of Object())
      ' Caches one CTabellaDB per lowercased table name, so each table is built once across all
      ' passes.
      Dim Tabelle As New Dictionary(Of String, CTabellaDB)
      For Each Rw As DataRow In Table.Rows
        If Rw.RowState <> DataRowState.Deleted Then
          If Rw("fieldtype") = 15 Then
            If Not Tabelle.ContainsKey(LCase(Rw("tablename"))) Then
              Tabelle.Add(LCase(Rw("tablename")), CreaCTabellaDB(MMain.NT.Sistema, Rw("tablename")))
            End If
            ' Only counters whose table's Visualizzabile value passes MMain.NT.NPER are checked.
            If MMain.NT.NPER(Tabelle.Item(LCase(Rw("tablename"))).Visualizzabile) Then
              Dim Contatore As CCampo = CreaCCampo(Rw)
              Dim Campodata As CCampo = Nothing
              ' The counter's "cmpdata" parameter, resolved through NPAR, names a type 18 field of
              ' the same table, compared against the lowercased field name. If several rows match,
              ' the last one wins.
              If Contatore.Parametri.ContainsKey("cmpdata") AndAlso Contatore.Parametri("cmpdata").ToString <> "" Then
                Dim NomeCampoData As String = MMain.NT.NPAR(Contatore.Parametri("cmpdata"))
                For Each Rw1 As DataRow In Table.Rows
                  If Rw1.RowState <> DataRowState.Deleted Then
                    If Rw1("fieldtype") = 18 And LCase(Rw1("tablename")) = LCase(Rw("tablename")) And LCase(Rw1("fieldname")) = NomeCampoData Then
                      Campodata = CreaCCampo(Rw1)
                    End If
                  End If
                Next
              End If
              ' Each entry is {counter, date field}. A Nothing date field means the value must be
              ' unique in the whole table.
              Totali.Add({Contatore, Campodata})
            End If
          End If
        End If
      Next

      If Totali.Count = 0 Then Return Elenco
      'Adesso cerco che non ci siano valori doppi
      Dim elencoCampItera As New List(Of Object())
      For Each Obj As Object() In Totali
        Dim CampoC As CCampo = Obj(0)
        Dim CampoD As CCampo = Obj(1)
        'Prima ottengo le tabelle e i campi da controllare
        If Not IsNothing(CampoD) Then
          ' Grouping by value and by year of the date field means value 5 dated 2022 and value 5
          ' dated 2023 form two groups with T=1 and are not flagged. The DESC ordering puts
          ' repeated groups first.
          Table = Sistema.Tabella("SELECT Count(" & CampoC.NomeCampo & ") AS T," & CampoC.NomeCampo & ", Year(" & CampoD.NomeCampo & ") AS D, eli FROM " & CampoC.NomeTabella & " GROUP BY " & CampoC.NomeCampo & ", YEAR(" & CampoD.NomeCampo & "), eli HAVING eli=0 ORDER BY Count(" & CampoC.NomeCampo & ") DESC")
          If Table.Rows.Count > 0 Then
            For Each Rw As DataRow In Table.Rows
              If Rw.RowState <> DataRowState.Deleted Then
                ' Relies on the DESC ordering: with counts 3, 2, 1, 1 the groups of 3 and 2 are
                ' recorded, and the scan stops at the first 1 because every later group is unique.
                If Rw.Item("T") = 1 Then Exit For
                ' Entry layout: counter, date field, count, repeated value, year.
                elencoCampItera.Add({CampoC, CampoD, Rw.Item("T"), Rw.Item(CampoC.NomeCampo), Rw.Item("D")})
              End If
            Next
          End If
        Else
          ' With no date field, repeats are counted over the whole table.
          Table = Sistema.Tabella("SELECT Count(" & CampoC.NomeCampo & ") AS T, " & CampoC.NomeCampo & ", eli FROM " & CampoC.NomeTabella & " GROUP BY " & CampoC.NomeCampo & ", eli HAVING eli=0 ORDER BY Count(" & CampoC.NomeCampo & ") DESC")
          If Table.Rows.Count > 0 Then
            For Each Rw As DataRow In Table.Rows
              If Rw.RowState <> DataRowState.Deleted Then
                If Rw.Item("T") = 1 Then Exit For
                ' Same layout, with Nothing in place of the date field and no year.
                elencoCampItera.Add({CampoC, Nothing, Rw.Item("T"), Rw.Item(CampoC.NomeCampo)})
              End If
            Next
          End If
        End If
      Next
      'Adesso cerco per vedere se ci sono [GGUID]
      Dim Itera2 As List(Of Object()) = New List(Of Object())
      For Each Oggetto() As Object In elencoCampItera
        Dim CampoC As CCampo = Oggetto(0)
        Dim CampoV As Object = Oggetto(3)
        ' Rows are reloaded by value only, not by year, so for a date-scoped counter this also
        ' returns rows from other years that carry the same number.
        Table = Sistema.Tabella("SELECT gguid,gguidp,eli," & CampoC.NomeCampo & " FROM " & CampoC.NomeTabella & " WHERE " & CampoC.NomeCampo & "='" & Replace(CampoV & "", "'", "''") & "' and eli=0")
        ' One notification is made per (value, year) entry, so the same value repeated in two
        ' different years yields two notifications.
        If Table.Rows.Count > 0 Then
          'Compilo l'elenco delle notifiche da inserire.
          Dim notifica As New CAvvisoProgramma
          notifica.Tipo = CDati.CAvvisoProgramma.TipoNodifica.ContatoriDoppi
          notifica.Descrizione = MMain.NT.TR("FINDDOUBLECOUNTER!")
          notifica.Livello = CDati.CAvvisoProgramma.LivelloNotifica.Errore
          notifica.GGUIDUtente = MMain.NT.Sistema.GGUIDUtente
          notifica.Parametri = New Dictionary(Of String, Object)
          'Creo un'elenco delle tabelle da aggiornare collegate a questo contatore doppio.
          Dim tabAgg As New List(Of Object)
          For Each rw As DataRow In Table.Rows
            If rw.RowState <> DataRowState.Deleted Then
              ' Rows with a parent gguid are traced to the table holding that parent. Other rows
              ' are recorded under the counter's own table.
              If rw.Item("gguidp") <> "" Then
                'Aggiungo con i GGUIDP
                Dim NomeTab As String = TrovaTabellaPadreDaGGUIDP(Sistema, rw.Item("gguidp"), errore)
                ' A Nothing table name means the lookup threw; errore already holds E027, and the
                ' whole check stops.
                If IsNothing(NomeTab) Then Return Nothing
                If NomeTab <> "" Then
                  ' NomeTab comes back lowercased from TrovaTabellaPadreDaGGUIDP, so it matches
                  ' the cache keys.
                  If Not Tabelle.ContainsKey(NomeTab) Then
                    Tabelle.Add(LCase(NomeTab), CreaCTabellaDB(Sistema, NomeTab))
                  End If
                  Dim ogg As New Dictionary(Of String, Object)
                  ogg.Add("tablename", NomeTab)
                  ogg.Add("gguid", rw.Item("gguidp"))
                  tabAgg.Add(ogg)
                End If
              Else
                'Proviamo ad aggiungere le tabelle "Così come sono".
                If Not Tabelle.ContainsKey(LCase(CampoC.NomeTabella)) Then
                  Tabelle.Add(LCase(CampoC.NomeTabella), CreaCTabellaDB(Sistema, CampoC.NomeTabella))
                End If
                Dim ogg As New Dictionary(Of String, Object)
                ogg.Add("tablename", CampoC.NomeTabella)
                ogg.Add("gguid", rw.Item("gguid"))
                tabAgg.Add(ogg)
              End If
            End If
          Next
          Elenco.Add(notifica)
        End If
      Next

    Catch ex As Exception
      errore.CodiceErrore = "E028"
      errore.MessaggioErrore = ex.Message
      Return Nothing
    End Try
    Return Elenco
  End Function

  ''' <summary>
  ''' For each field in CampiNONDuplicabili with a non-empty value, looks for a row with eli=0 in
  ''' the detail's table that has the same value. Returns False with a FINDDOUBLEVALUE message when
  ''' another record holds it. Empty values are never checked. On an exception it returns Nothing,
  ''' which reads as False, with code E029.
  ''' </summary>
  Public Function ControllaValoriDoppiDettaglio(Sistema As CSistema, Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean
    errore.Reset()
    Try
      For Each item As String In Dettaglio.CampiNONDuplicabili

        If Dettaglio.ElencoCampi(item).ValoreCampo <> "" Then
          Dim tb As DataTable = Sistema.Tabella("SELECT gguid,[" & item & "] FROM " & Dettaglio.NomeTabella & " WHERE eli=0 AND [" & item & "]='" & MMain.NT.CONVAP(Dettaglio.ElencoCampi(item).ValoreCampo) & "'")
          If tb.Rows.Count > 0 Then
            ' A match on the record's own gguid is not a duplicate, so saving an unchanged record
            ' passes when no other row shares the value.
            If tb.Rows(0).Item("gguid") <> Dettaglio.ElencoCampi("gguid").ValoreCampo Then
              ' Appends the field label and value to the translated text, e.g. "(Code = A12)".
              ' CodiceErrore is left as Reset set it.
              errore.MessaggioErrore = MMain.NT.TR("FINDDOUBLEVALUE!") & "(" & Dettaglio.ElencoCampi(item).EtichettaCampo & " = " & Dettaglio.ElencoCampi(item).ValoreCampo & ")"
              Return False
            End If
          End If
        End If
      Next
    Catch ex As Exception
      errore.CodiceErrore = "E029"
      errore.MessaggioErrore = ex.Message
      Return Nothing
    End Try


    Return True
  End Function

  ''' <summary>
  ''' Checks one counter value against other rows. Without CampoData, any other row with eli=0 and
  ''' the same value is a conflict. With CampoData, a conflict needs the same year or a missing
  ''' stored date. Reports through MMain.Errore with code EDOP. Exceptions are swallowed and the
  ''' result is True.
  ''' </summary>
  Public Function ControlloSingolaRigaDoppiContatori(Sistema As CSistema, GGUIDRiferimento As String, ValoreCampo As String, Campo As CCampoControllo, ValoreCampoData As Date, CampoData As CCampoControllo) As Boolean
    Try
      Dim Table As DataTable
      If IsNothing(CampoData) Then
        'Non c'è l'anno, controllo in assoluto
        Table = Sistema.Tabella("Select gguid," & Campo.NomeCampo & " FROM " & Campo.NomeTabella & " WHERE " & Campo.NomeCampo & "='" & Replace(ValoreCampo, "'", "''") & "' AND eli=0")
        If Table.Rows.Count > 0 Then
          For Each Rw As DataRow In Table.Rows
            If Rw.RowState <> DataRowState.Deleted Then
              If Rw("gguid") <> GGUIDRiferimento Then
                MMain.Errore.CodiceErrore = "EDOP"
                MMain.Errore.MessaggioErrore = MMain.NT.TR("EXISTCOUNTER")
                Return False
              End If
            End If
          Next
        End If
        Table.Dispose()
      Else
        Table = Sistema.Tabella("Select gguid," & Campo.NomeCampo & "," & CampoData.NomeCampo & " FROM " & Campo.NomeTabella & " WHERE " & Campo.NomeCampo & "='" & Replace(ValoreCampo, "'", "''") & "' AND eli=0")
        If Table.Rows.Count > 0 Then
          For Each Rw As DataRow In Table.Rows
            If Rw.RowState <> DataRowState.Deleted Then
              If Rw("gguid") <> GGUIDRiferimento Then
                ' A stored row with no date counts as a conflict, since its year can't be
                ' compared.
                If IsDBNull(Rw(CampoData.NomeCampo)) Or IsDBNull(ValoreCampoData) Then
                  MMain.Errore.CodiceErrore = "EDOP"
                  MMain.Errore.MessaggioErrore = MMain.NT.TR("EXISTCOUNTER")
                  Return False
                Else
                  ' Example: value "12" stored with a date in 2023; a new date in November 2023
                  ' gives False, while a date in 2024 lets the loop continue.
                  If CDate(Rw(CampoData.NomeCampo)).Year = ValoreCampoData.Year Then
                    MMain.Errore.CodiceErrore = "EDOP"
                    MMain.Errore.MessaggioErrore = MMain.NT.TR("EXISTCOUNTER")
                    Return False
                  End If
                End If
              End If
            End If
          Next
        End If
        Table.Dispose()
      End If

    Catch ex As Exception
    End Try
    Return True
  End Function


  ''' <summary>
  ''' Parametri("state") holds objects with a "statename". Returns the "mov" token of the first
  ''' entry whose name equals NomeStato ignoring case, or an empty JArray when none matches.
  ''' </summary>
  Public Function EstraiMovimentazione(Parametri As Dictionary(Of String, Object), NomeStato As String) As JArray
    Dim movimento As JArray = Parametri("state")
    Dim vuoto As New JArray

    For Each item As JObject In movimento
      If Not Microsoft.VisualBasic.UCase(item("statename").ToString) <> Microsoft.VisualBasic.UCase(NomeStato) Then
        Return item("mov")
      End If
    Next

    Return vuoto
  End Function

  ''' <summary>
  ''' Unlike EstraiMovimentazione, this keeps every matching state entry whose "con" has values,
  ''' adding each "con" as one element. The result is an array of those tokens.
  ''' </summary>
  Private Function EstraiControlliStato(Campo As CCampoControllo, NomeStato As String) As JArray
    Dim movimento As JArray = Campo.Parametri("state")
    Dim vuoto As New JArray

    For Each item As JObject In movimento
      If Not Microsoft.VisualBasic.UCase(item("statename").ToString) <> Microsoft.VisualBasic.UCase(NomeStato) AndAlso Not IsNothing(item("con")) AndAlso item("con").HasValues Then
        vuoto.Add(item("con"))
      End If
    Next

    Return vuoto
  End Function

  ''' <summary>
  ''' Same lookup as the public overload, but reads "state" from the field's own parameters.
  ''' </summary>
  Private Function EstraiMovimentazione(Campo As CCampoControllo, NomeStato As String) As JArray
    Dim movimento As JArray = Campo.Parametri("state")
    Dim vuoto As New JArray

    For Each item As JObject In movimento
      If Not Microsoft.VisualBasic.UCase(item("statename").ToString) <> Microsoft.VisualBasic.UCase(NomeStato) Then
        Return item("mov")
      End If
    Next

    Return vuoto
  End Function

  ''' <summary>
  ''' For each row with eli=0 under GGUIDPadre in Movimento.NomeTabella, multiplies Qta by the row's
  ''' CampoQta. It compares that with the control quantity of the parent-table row that TGGUID
  ''' references, further filtered by Movimento.Condizione. On an exception it returns Nothing, read
  ''' as False, with E375.
  ''' </summary>
  Public Function ControllaMuoviDistinta(Sistema As CSistema, Dettaglio As IDettaglio, Movimento As DatMovDistinta, GGUIDPadre As String, Qta As Single, ByRef Righeminime As List(Of DataRow), ByRef Righemassime As List(Of DataRow), ByRef errore As CPocketSell.CErrore) As Boolean
    errore.Reset()
    Try
      Dim Table = Sistema.Tabella("SELECT * FROM " & Movimento.NomeTabella & " WHERE gguidp='" & Replace(GGUIDPadre, "'", "''") & "' and eli=0 ")
      For Each Rw As DataRow In Table.Rows
        ' Example: Qta 2 and row quantity 3 give Qtanew 6; a control of 5 adds to Righemassime.
        ' Qta -2 gives -6; with control 4, 4 + (-6) = -2 < 0 adds to Righeminime.
        Dim Qtanew As Single = Qta * Rw(Movimento.CampoQta)

        Dim TableQta As DataTable = Sistema.Tabella("SELECT " & Movimento.CampoQtaPadre & "," & Movimento.CampoQtaControllo & " FROM " & Movimento.NomeTabellaPadre & " WHERE gguid='" & Replace(Rw(Movimento.TGGUID) & "", "'", "''") & "' " & Movimento.Condizione)
        If TableQta.Rows.Count > 0 Then
          Dim QtaControllo As Single = TableQta.Rows(0)(Movimento.CampoQtaControllo)
          ' Movimento.Riga is added, not Rw, so the same movement row can appear once per child
          ' row that fails.
          If Qtanew > QtaControllo Then
            'QUANTITA MAGGIORE DEL PREVISTO
            Righemassime.Add(Movimento.Riga)
          End If
          If QtaControllo + Qtanew < 0 Then
            'QUANTITA MINORE DEL PREVISTO
            Righeminime.Add(Movimento.Riga)
          End If

          If Movimento.Movimento = DatMovDistinta.TipoMovimento.TuttiLivelliAlto Or Movimento.Movimento = DatMovDistinta.TipoMovimento.TuttiLivelliBasso Then
          End If
        End If
      Next
    Catch ex As Exception
      errore.CodiceErrore = "E375"
      errore.MessaggioErrore = ex.Message
      Return Nothing
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Same comparison as ControllaMuoviDistinta, but starting from Movimento.GGUID and
  ''' Movimento.ValoreQta. For the all-level movement types, each matched parent row is then checked
  ''' one level deeper, and both levels add to the same lists. On an exception it returns Nothing,
  ''' read as False, with E376.
  ''' </summary>
  Public Function ControllaDisponibilitaDistinta(Sistema As CSistema, Dettaglio As IDettaglio, Movimento As DatMovDistinta, ByRef Righeminime As List(Of DataRow), ByRef Righemassime As List(Of DataRow), ByRef errore As CPocketSell.CErrore) As Boolean
    errore.Reset()
    Try
      Dim Table = Sistema.Tabella("SELECT * FROM " & Movimento.NomeTabella & " WHERE gguidp='" & Replace(Movimento.GGUID, "'", "''") & "' and eli=0 ")
      For Each Rw As DataRow In Table.Rows
        Dim Qtanew As Single = Movimento.ValoreQta * Rw(Movimento.CampoQta)

        Dim TableQta As DataTable = Sistema.Tabella("SELECT gguid," & Movimento.CampoQtaPadre & "," & Movimento.CampoQtaControllo & " FROM " & Movimento.NomeTabellaPadre & " WHERE gguid='" & Replace(Rw(Movimento.TGGUID) & "", "'", "''") & "' " & Movimento.Condizione)
        If TableQta.Rows.Count > 0 Then
          Dim QtaControllo As Single = TableQta.Rows(0)(Movimento.CampoQtaControllo)
          If Qtanew > QtaControllo Then
            'QUANTITA MAGGIORE DEL PREVISTO
            Righemassime.Add(Movimento.Riga)
          End If
          If QtaControllo + Qtanew < 0 Then
            'QUANTITA MINORE DEL PREVISTO
            Righeminime.Add(Movimento.Riga)
          End If

          ' AndAlso limits the nested check to all-level types. That check scales its children by
          ' the parent's QtaControllo, not by Qtanew, and it resets errore before running.
          If (Movimento.Movimento = DatMovDistinta.TipoMovimento.TuttiLivelliAlto Or Movimento.Movimento = DatMovDistinta.TipoMovimento.TuttiLivelliBasso) AndAlso Not ControllaMuoviDistinta(Sistema, Dettaglio, Movimento, TableQta.Rows(0)("gguid"), QtaControllo, Righeminime, Righemassime, errore) Then
            Return False
          End If
        End If
      Next
    Catch ex As Exception
      errore.CodiceErrore = "E376"
      errore.MessaggioErrore = ex.Message
      Return Nothing
    End Try
    Return True
  End Function

End Class
