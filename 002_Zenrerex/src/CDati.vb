Imports DevExpress.XtraEditors.Repository
Imports System.Security.Cryptography
Imports Ionic.Zip
Imports TXTextControl
Imports NCalc
Imports System.Windows.Forms
Imports System.Xml.XPath

Imports DevExpress.XtraCharts
Imports DevExpress.XtraRichEdit
Imports MoonSharp.Interpreter
Imports FastColoredTextBoxNS
Imports DevExpress.XtraScheduler
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraReports.UI

Imports Newtonsoft

Partial Friend Class CDati

    Private ElencoValute As Dictionary(Of String, Object())

    Public Function CreaIndice(Sistema As CSistema, nomeindice As String, nometabella As String, nomecampo As String, errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try
            ' Indexes are created only for Access and SQL Server. Any other database type returns
            ' True without running a statement.
            If Sistema.TipoDB = TipoDataBase.Access Then
                ' Table and field names are lowercased, but the index name is passed as given.
                If Not Sistema.EseguiSQL("CREATE INDEX " & nomeindice & " ON " & LCase(nometabella) & " (" & LCase(nomecampo) & ")", errore, "87", False) Then
                    Return False
                End If
            End If
            If Sistema.TipoDB = TipoDataBase.SQLServer Then
                If Not Sistema.EseguiSQL("CREATE INDEX " & nomeindice & " ON " & LCase(nometabella) & " (" & LCase(nomecampo) & ")", errore, "87", False) Then
                    Return False
                End If
            End If

        Catch ex As Exception
            ' E373 covers exceptions only. A False from EseguiSQL returns directly, without
            ' setting this code.
            errore.CodiceErrore = "E373"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function

    Public Function EstraiLimitiGratis(Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As DataTable

        errore.Reset()
        Try

            Dim tb As New DataTable
            Dim BloccoNotifiche As Boolean
            Dim tbTabelle As DataTable
            Dim Col As DataColumn
            Dim Riga As DataRow
            Dim NomeGruppo As String
            Dim EtichattaGruppo As String
            Dim Limite As Single
            Dim ListaGruppi As Dictionary(Of String, DatGruppi)
            Dim tbGruppoTabelle As DataTable

            Col = New DataColumn
            Col.ColumnName = "dati"
            Col.DataType = Type.GetType("System.String")
            tb.Columns.Add(Col)
            Col = New DataColumn
            Col.ColumnName = "usato"
            Col.DataType = Type.GetType("System.Single")
            tb.Columns.Add(Col)
            Col = New DataColumn
            Col.ColumnName = "liberi"
            Col.DataType = Type.GetType("System.String")
            tb.Columns.Add(Col)
            Col = New DataColumn
            Col.ColumnName = "CC"
            Col.DataType = Type.GetType("System.Int32")
            tb.Columns.Add(Col)

            NomeGruppo = ""
            EtichattaGruppo = ""
            Limite = 0

            ListaGruppi = New Dictionary(Of String, DatGruppi)

            BloccoNotifiche = False
            tbTabelle = Sistema.Tabella("SELECT tablename,lgroup,tablelabel FROM so_tables WHERE eli=0")
            For Each Riga1 As DataRow In tbTabelle.Rows

                'ESCLUDE TUTTE LE TABELLE DI SISTEMA
                If Mid(Riga1("tablename"), 1, 3) = "so_" Or Mid(Riga1("tablename"), 1, 3) = "lo_" Then
                    Continue For
                End If

                BloccoNotifiche = True
                ' Tables whose name ends with NT.SuffissoRighe, compared without case, are not
                ' grouped or counted. A name that only contains the suffix elsewhere is still
                ' counted.
                If LCase(Riga1("tablename")).ToString.Contains(LCase(NT.SuffissoRighe)) Then
                    If Mid(LCase(Riga1("tablename")), Len(Riga1("tablename")) - Len(NT.SuffissoRighe) + 1) = LCase(NT.SuffissoRighe) Then
                        BloccoNotifiche = False
                    End If
                End If
                If BloccoNotifiche = True Then

                    NomeGruppo = ""
                    EtichattaGruppo = ""
                    Limite = 0

                    'PRENDI IL NOME DEL GRUPPO A CUI AFFERICE IL GRUPPO
                    'SE IN QUELLA TABELLA NON è SPECIFICATO PRENDE IL NOME STESSO DELLA TABELLA
                    If Riga1("lgroup") <> "" Then
                        NomeGruppo = Riga1("lgroup")
                        EtichattaGruppo = NomeGruppo
                        If Sistema.LimitiDati.TryGetValue(NomeGruppo, Nothing) Then
                            Limite = NT.Sistema.LimitiDati(NomeGruppo)
                        Else
                            'DEFAULT DI GRATIS
                            Limite = 10
                        End If
                    Else
                        NomeGruppo = Riga1("tablename")
                        EtichattaGruppo = Riga1("tablelabel")
                        'DEFAULT DI GRATIS
                        Limite = 10
                    End If

                    ' The first table seen for a group fixes its label and limit. Later tables of
                    ' the same group only add their names to the list.
                    If Not ListaGruppi.ContainsKey(NomeGruppo) Then
                        Dim Gruppo As New DatGruppi
                        Gruppo.NomeGruppo = NomeGruppo
                        Gruppo.EtichettaGruppo = EtichattaGruppo
                        Gruppo.Limite = Limite
                        Gruppo.Tabelle.Add(Riga1("tablename"))
                        ListaGruppi.Add(NomeGruppo, Gruppo)
                    Else
                        ListaGruppi(NomeGruppo).Tabelle.Add(Riga1("tablename"))
                    End If

                End If

            Next

            'CONTIAMO QUELLI IN USO
            Dim KK As List(Of String)
            ' The keys are copied into a list, so the loop reads the groups while Usato is updated
            ' on each entry. The result has one row per group.
            KK = New List(Of String)(ListaGruppi.Keys)

            'CICLIAMO I GRUPPPI
            For Each XX In KK

                'PER OGNI GRUPPO CICLIAMO LE SUE TABELLE PER CONTARE QUANTI RECORD CI SONO DENTRO
                For Each XY In ListaGruppi(XX).Tabelle

                    ' Empty table names are skipped instead of being queried.
                    If XY <> "" Then
                        ' Only rows with eli=0 are counted, and null gguid values are skipped. A
                        ' table with no such rows returns no row at all because of the HAVING
                        ' clause. The query runs through MMain.NT.Sistema, not the Sistema
                        ' argument.
                        tbGruppoTabelle = MMain.NT.Sistema.Tabella("SELECT Count(gguid) AS CG, eli FROM " & XY & " GROUP BY eli HAVING eli=0")
                        If tbGruppoTabelle.Rows.Count = 0 Then
                            ListaGruppi(XX).Usato = ListaGruppi(XX).Usato + 0
                        Else
                            ListaGruppi(XX).Usato += CType(tbGruppoTabelle.Rows(0).Item("CG"), Object)
                        End If
                    End If

                Next

                'UNA VOLTA CONTROLLATO TUTTO POSSIAMO METTERE NELLA TABELLA RETURN L'INTESTAZIONE TOTALE
                Riga = tb.NewRow
                Riga("dati") = ListaGruppi(XX).EtichettaGruppo
                Riga("usato") = ListaGruppi(XX).Usato
                ' The free count is Limite minus Usato and can go negative when a group is over
                ' its limit.
                Riga("liberi") = ListaGruppi(XX).Limite - ListaGruppi(XX).Usato
                Riga("CC") = 0
                ' liberi is stored as text, so these comparisons convert it back to a number. For
                ' example, a limit of 10 with 12 used gives -2 and CC 1 (full), 7 used gives 3 and
                ' CC 4 (nearly full), and 4 used gives 6 and CC 0.
                If Riga("liberi") <= 0 Then
                    Riga("CC") = 1
                ElseIf Riga("liberi") <= 5 Then
                    Riga("CC") = 4
                End If
                tb.Rows.Add(Riga)

            Next

            Return tb

        Catch ex As Exception
            errore.CodiceErrore = "E373"
            errore.MessaggioErrore = ex.Message
            ' On failure the caller gets Nothing, with E373 in errore.
            Return Nothing
        End Try

    End Function

    Public Function SostituizioneChiaviSpeciali(Sistema As CSistema, Stringa As String) As String

        ' *NOW* takes the current culture's date format.
        Return Replace(Replace(Replace(Replace(Stringa, "*NUSER*", Sistema.NomeUtente), "*NTID*", NT.NTID.ToString), "*NOW*", Now.ToString), "*LANG*", NT.Lingua)

    End Function


#Region "ABBINAMENTI"

    ''' <summary>
    ''' Returns an empty string when the template is empty, when no live parent record matches, or
    ''' on error. On error, E235 is set in MMain.Errore.
    ''' </summary>
    Public Function CreaAbbinamenti(Sistema As CSistema, NomeTabellaPadre As String, GGUIDPadre As String, Abbinamento As String) As String

        Dim Stringa As String

        Try
            If Abbinamento = "" Then Return ""

            'CICLA LE ABBREVIAZIONI che SONO in CONDIZIONI
            Stringa = Abbinamento

            ' Quotes in the GUID are doubled so the value stays inside its SQL literal.
            Dim tb As DataTable = Sistema.Tabella("SELECT * FROM " & NomeTabellaPadre & " WHERE gguid='" & Replace(GGUIDPadre, "'", "''") & "' AND eli=0")
            If tb.Rows.Count = 0 Then Return ""

            'prende i VALORI DEL RECORD PADRE PER EVENTUALI MACRO CAMPI
            Stringa = Me.CreaAbbinamenti(Sistema, tb.Rows(0), Stringa, True)

            'API PER EVENTUALI ASSOCIAZIONI DI IMMAGINI ESTERI
            Dim flagPassava As Boolean = False

            Dim coll As List(Of String) = NT.EstraiListaCondizioni(Stringa)
            For Each item In coll
                If Mid(item, 1, 1) = "{" Then
                    flagPassava = True
                    Exit For
                End If
            Next

            'CAPITA QUANDO NOI ABBIAMO unPAPA dentro logicamente in un macrocampo / ABBINAMENTO
            'una tabella che abbiamo perche abbiamo inserito nell'ABBINAMENTO (a differenza del LINK STD in cui ce l'ho dentro DI DEFAULT)
            'LO STAIONO PRENDENDO INTERAMANTE DAL GUID PADRE CHE NOI ABBIAMO DENTRO IN DI PREFERENZA AL GUID PADRE STD presente nella tabella in cui  stiamo lavorando
            'NOTA BENE IN TEORIA NON DOVREI MAI AVERE DENTRO ABBINAMENTO DUE TABELLE PADRE ERRATO !!!!!!
            '           SE IN UNA RIGA MOBILE FLUTTUAMO AD ALTRA DIVERSA (ESEMPIO I.V) E CI VENGA RICHIESTO SU UNA RIGA DI IT IL CAMPO ABBASTANZA STD DI CERCA ULTIMA I.V 
            'ALLORA POSSONO SCATTARE, a meno che le tabelle non abbiano lo stesso nome delle righe tipo  i.v i.v.l.1 ma allora sarebbe strutturalmente errato
            If flagPassava And tb.Rows(0)("gguidp") <> "" And tb.Rows(0)("tap") <> "" Then
                ' Braced markers are taken from the record that the parent points to through tap
                ' and gguidp. This happens only when both are set and that record is not deleted.
                Dim tb1 As DataTable = Sistema.Tabella("SELECT * FROM " & tb.Rows(0)("tap") & " WHERE gguid='" & Replace(tb.Rows(0)("gguidp").ToString, "'", "''") & "' AND eli=0")
                If tb1.Rows.Count > 0 Then

                    'CERCA IL CAMPO TRAMITE IL NOME DELLA TABELLA(DI LINK) STD
                    Dim NomeCampo As String = ""
                    For Each item In coll
                        If Mid(item, 1, 1) = "{" Then
                            ' Removes the enclosing braces, so "{nome}" becomes "nome". The name
                            ' must be a column of that record, or the method fails.
                            NomeCampo = Mid(item, 2, Len(item) - 2)
                            Stringa = Replace(Stringa, item, MMain.DB.ConvertiValoreRigaInStringa(Sistema, tb1.Rows(0).Table.Columns(NomeCampo), tb1.Rows(0).Item(NomeCampo), True))
                        End If
                    Next

                End If
            End If

            Stringa = Me.SostituizioneChiaviSpeciali(Sistema, Stringa)

            Return Stringa
        Catch ex As Exception
            ' MMain.Errore is reset and filled only on failure. A successful call leaves any
            ' earlier error in place.
            MMain.Errore.Reset()
            MMain.Errore.CodiceErrore = "E235"
            MMain.Errore.MessaggioErrore = ex.Message
        End Try

        Return ""

    End Function

    Public Function CreaAbbinamenti(Sistema As CSistema, Dettaglio As IDettaglio, Abbinamento As String) As String

        If Abbinamento = "" Then Return ""

        Try
            'CICLA LE ABBREVIAZIONI che SONO in CONDIZIONI
            Dim Stringa As String = Abbinamento
            Dim coll As List(Of String) = NT.EstraiListaCondizioni(Abbinamento)
            Dim CampoCells As String = ""
            Dim tipo As String = ""
            For Each item In coll
                tipo = Mid(item, 1, 1)
                If tipo = "$" Then
                    ' A "$" marker has no closing character, so one character less is trimmed.
                    CampoCells = Mid(item, 2, Len(item) - 1)
                Else
                    CampoCells = Mid(item, 2, Len(item) - 2)
                End If

                If tipo = "[" Then
                    ' In this version a field missing from ElencoCampi raises an error, and the
                    ' whole result becomes "" with E236. Braced markers are left untouched.
                    Stringa = Replace(Stringa, item, MMain.DB.ConvertiValoreCampoInStringa(Sistema, Dettaglio.ElencoCampi(CampoCells), Dettaglio.ElencoCampi(CampoCells).ValoreCampo, True))
                ElseIf tipo = "$" Then
                    'prova a controllare se è una costante di DB
                    If MMain.DB.Costanti.ContainsKey(item) Then
                        Stringa = Replace(Stringa, item, MMain.DB.Costanti.Item(item))
                        Continue For
                    End If
                    ' Replace changes every occurrence, so a marker listed twice finds nothing
                    ' left on its second pass.
                    Stringa = Replace(Stringa, item, NT.CPARAMETRO(item))
                End If

            Next

            Stringa = Me.SostituizioneChiaviSpeciali(Sistema, Stringa)

            Return Stringa
        Catch ex As Exception
            MMain.Errore.Reset()
            MMain.Errore.CodiceErrore = "E236"
            MMain.Errore.MessaggioErrore = ex.Message
        End Try

        Return ""

    End Function

    Public Function CreaAbbinamenti(Sistema As CSistema, Tabella As CTabella, Riga As DataRow, Abbinamento As String) As String

        If Abbinamento = "" Then Return ""

        Try
            'CICLA LE ABBREVIAZIONI che SONO in CONDIZIONI
            Dim Stringa As String = Abbinamento
            Dim coll As List(Of String) = NT.EstraiListaCondizioni(Abbinamento)
            Dim CampoCells As String = ""
            Dim tipo As String = ""
            For Each item In coll
                tipo = Mid(item, 1, 1)
                If tipo = "$" Then
                    CampoCells = Mid(item, 2, Len(item) - 1)
                Else
                    CampoCells = Mid(item, 2, Len(item) - 2)
                End If

                'IL FLAG DICE SEGNALA SE L'HA TROVATO SENZA DOVERLO CERCARE TRA I DETTAGLI(QUINDI LO PRENDE DALLA RIGA)
                'DI PREFERENZA, AMCHE DALLA TABELLA E POI DALLA RIGA

                If tipo = "[" Then
                    ' There is no column check here. An unknown bracketed name fails the call with
                    ' E237 and returns "".
                    Stringa = Replace(Stringa, item, MMain.DB.ConvertiValoreRigaInStringa(Sistema, Riga.Table.Columns(CampoCells), Riga(CampoCells), True))
                ElseIf tipo = "{" And Not IsNothing(Tabella.Dettaglio) Then
                    Stringa = Replace(Stringa, item, MMain.DB.ConvertiValoreCampoInStringa(Sistema, Tabella.Dettaglio.ElencoCampi(CampoCells), Tabella.Dettaglio.ElencoCampi(CampoCells).ValoreCampo, True))
                ElseIf tipo = "$" Then
                    'prova a controllare se è una costante di DB
                    If MMain.DB.Costanti.ContainsKey(item) Then
                        Stringa = Replace(Stringa, item, MMain.DB.Costanti.Item(item))
                        Continue For
                    End If
                    Stringa = Replace(Stringa, item, NT.CPARAMETRO(item))
                End If

            Next

            Stringa = Me.SostituizioneChiaviSpeciali(Sistema, Stringa)

            Return Stringa
        Catch ex As Exception
            MMain.Errore.Reset()
            MMain.Errore.CodiceErrore = "E237"
            MMain.Errore.MessaggioErrore = ex.Message
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' FormattaValore is passed through to each value conversion. The parent-record version always
    ''' calls this with True.
    ''' </summary>
    Public Function CreaAbbinamenti(Sistema As CSistema, Riga As DataRow, Abbinamento As String, Optional FormattaValore As Boolean = True) As String

        If Abbinamento = "" Then Return ""

        Try
            'CICLA LE ABBREVIAZIONI che SONO in CONDIZIONI
            Dim Stringa As String = Abbinamento
            Dim coll As List(Of String) = NT.EstraiListaCondizioni(Abbinamento)
            Dim CampoCells As String = ""
            Dim tipo As String = ""
            For Each item In coll
                tipo = Mid(item, 1, 1)
                If tipo = "$" Then
                    CampoCells = Mid(item, 2, Len(item) - 1)
                Else
                    CampoCells = Mid(item, 2, Len(item) - 2)
                End If

                'IL FLAG DICE SEGNALA SE L'HA TROVATO SENZA DOVERLO CERCARE TRA I DETTAGLI(QUINDI LO PRENDE DALLA RIGA)
                'DI PREFERENZA, AMCHE DALLA TABELLA E POI DALLA RIGA

                If tipo = "[" Then
                    ' Here, unlike the other versions, a bracketed name that is not a column is
                    ' left in the text unchanged.
                    If Riga.Table.Columns.Contains(CampoCells) Then
                        Stringa = Replace(Stringa, item, MMain.DB.ConvertiValoreRigaInStringa(Sistema, Riga.Table.Columns(CampoCells), Riga(CampoCells), FormattaValore))
                    End If
                ElseIf tipo = "$" Then
                    'prova a controllare se è una costante di DB
                    If MMain.DB.Costanti.ContainsKey(item) Then
                        Stringa = Replace(Stringa, item, MMain.DB.Costanti.Item(item))
                        Continue For
                    End If
                    Stringa = Replace(Stringa, item, NT.CPARAMETRO(item))
                End If

            Next

            Stringa = Me.SostituizioneChiaviSpeciali(Sistema, Stringa)

            Return Stringa
        Catch ex As Exception
            MMain.Errore.Reset()
            MMain.Errore.CodiceErrore = "E238"
            MMain.Errore.MessaggioErrore = ex.Message
        End Try

        Return ""

    End Function

#End Region

End Class
