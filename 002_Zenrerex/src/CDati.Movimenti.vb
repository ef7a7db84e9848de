Imports DevExpress.DXperience.Demos
Imports DevExpress.XtraEditors.Filtering.Templates
Imports FastColoredTextBoxNS
Imports Ionic.Zip
Imports Newtonsoft.Json.Linq

Partial Friend Class CDati

    ''' <summary>
    ''' Turns the child rows in Tabella into pending quantity movements, steered by keys in
    ''' Parametro. When M is not "0" it adds entries to Movimentazioni, and when MD is not "0" it
    ''' adds entries to MovimentiDistinta. Both lists belong to the caller and are only appended to
    ''' or updated here. It returns False with code E034 in errore if any exception is raised.
    ''' </summary>
    Public Function AggiungiMovimenti(Sistema As CSistema, Parametro As JObject, Movimentazioni As List(Of DatMovimentazioni), MovimentiDistinta As List(Of DatMovDistinta), Tabella As DataTable, Inverti As Boolean, DettaglioPadre As IDettaglio, RigaPadre As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()
        Try
            ' A missing table means there is nothing to move. This counts as success and both
            ' lists are left untouched.
            If IsNothing(Tabella) Then

                Return True
            End If
            Dim NonTrovato As Boolean = False
            ' Parent movements are built only when M is set and the TR table, after NT.NPAR, is
            ' listed in Sistema.ListaTabelle. Because plain And is used, both sides are always
            ' evaluated.
            If Parametro.Item("M").ToString <> "0" And Sistema.ListaTabelle.Contains(NT.NPAR(Parametro.Item("TR").ToString)) Then
                Dim TAGGUID As String = NT.NPAR(Parametro.Item("TAGGUID").ToString)
                Dim TAQTA As String = NT.NPAR(Parametro.Item("TAQTA").ToString)
                Dim TR As String = NT.NPAR(Parametro.Item("TR").ToString)
                Dim TRQTA As String = NT.NPAR(Parametro.Item("TRQTA").ToString)
                Dim Condiz As String = Parametro.Item("SQLM").ToString
                ' The placeholders found in the SQLM condition are resolved per row further down.
                ' Those beginning with "[" take their value from the row itself, and those
                ' beginning with "{" from the parent.
                Dim Campi = NT.EstraiListaCondizioni(Condiz)
                For Each riga As DataRow In Tabella.Rows
                    ' The RowState test comes first through AndAlso, because reading fields of a
                    ' deleted DataRow throws. Only rows with eli = 0, a non-empty GGUID and a
                    ' non-zero quantity produce a movement.
                    If riga.RowState <> DataRowState.Deleted AndAlso (riga("eli") = 0 And riga(TAGGUID) <> "" And riga(TAQTA) <> 0) Then
                        Dim DBL As New DatMovimentazioni
                        DBL.NomeTabellaPadre = TR
                        DBL.GGUID = riga(TAGGUID)
                        DBL.ValoreQta = riga(TAQTA)
                        DBL.CampoQtaPadre = TRQTA
                        DBL.Riga = riga
                        DBL.Condizione = Condiz
                        For Each campo In Campi
                            Dim temp As String = NT.NPAR(campo)

                            'sostituisce con gli eventuali valori dal dataset
                            If Mid(campo, 1, 1) = "[" Then
                                If Tabella.Columns.Contains(temp) Then
                                    ' A placeholder whose column is missing from the table stays
                                    ' in the condition as literal text.
                                    DBL.Condizione = Replace(DBL.Condizione, campo, TestoCondizione(riga(temp)))
                                End If
                            End If
                            'sostituisce con gli eventuali valori dal padre
                            If Mid(campo, 1, 1) = "{" Then
                                ' Replace substitutes every occurrence of the placeholder. If
                                ' DettaglioPadre supplies the value, the RigaPadre substitution
                                ' below finds nothing left to replace, so DettaglioPadre takes
                                ' precedence.
                                If Not IsNothing(DettaglioPadre) Then
                                    If DettaglioPadre.ElencoCampi.ContainsKey(temp) Then
                                        DBL.Condizione = Replace(DBL.Condizione, campo, TestoCondizione(DettaglioPadre.ElencoCampi.Item(temp).ValoreCampo))
                                    End If
                                End If
                                If Not IsNothing(RigaPadre) Then

                                    If RigaPadre.Table.Columns.Contains(temp) Then
                                        DBL.Condizione = Replace(DBL.Condizione, campo, TestoCondizione(RigaPadre.Item(temp)))
                                    End If
                                End If

                            End If
                        Next


                        ' The condition is later appended right after a WHERE gguid='...' clause,
                        ' so it must start with AND. For example, "stato=1" becomes " AND
                        ' stato=1".
                        If DBL.Condizione <> "" Then
                            If UCase(Mid(Trim(DBL.Condizione), 1, 3)) <> "AND" Then
                                DBL.Condizione = " AND " + DBL.Condizione
                            End If
                        End If

                        ' M = "2" reverses the sign, and Inverti reverses it again. With a row
                        ' quantity of 5, M = "2" gives -5, and adding Inverti brings it back to 5.
                        If Parametro.Item("M").ToString = "2" Then DBL.ValoreQta = -DBL.ValoreQta

                        If Inverti Then DBL.ValoreQta = -DBL.ValoreQta

                        ' The flag is set to True when an existing entry with the same table,
                        ' GGUID, quantity field and resolved condition absorbs this row. A new
                        ' entry is added only when the flag stays False.
                        NonTrovato = False
                        For Each m In Movimentazioni
                            If m.NomeTabellaPadre = DBL.NomeTabellaPadre And m.GGUID = DBL.GGUID And m.CampoQtaPadre = DBL.CampoQtaPadre And m.Condizione = DBL.Condizione Then
                                ' With M = "3" the later row's value replaces the stored one
                                ' instead of being summed. For two matching rows of 3 and 4, M =
                                ' "1" yields 7 and M = "3" yields 4.
                                If Parametro.Item("M").ToString = "3" Then 'sostituisci
                                    m.ValoreQta = DBL.ValoreQta
                                Else
                                    m.ValoreQta += DBL.ValoreQta
                                End If
                                NonTrovato = True
                                Exit For
                            End If
                        Next
                        If Not NonTrovato Then
                            Movimentazioni.Add(DBL)
                        End If

                    End If
                Next
            End If

            ' Bill-of-materials movements need MD to be set and both the TR and TD tables to be
            ' listed in Sistema.ListaTabelle.
            If Parametro.Item("MD").ToString <> "0" And Sistema.ListaTabelle.Contains(NT.NPAR(Parametro.Item("TR").ToString)) And Sistema.ListaTabelle.Contains(NT.NPAR(Parametro.Item("TD").ToString)) Then
                Dim TAGGUID As String = NT.NPAR(Parametro.Item("TAGGUID").ToString)
                Dim TAQTA As String = NT.NPAR(Parametro.Item("TAQTA").ToString)
                Dim TD As String = NT.NPAR(Parametro.Item("TD").ToString)
                Dim TDQTA As String = NT.NPAR(Parametro.Item("TDQTA").ToString)
                Dim TDGGUID As String = NT.NPAR(Parametro.Item("TDGGUID").ToString)
                Dim TDCKQTA As String = NT.NPAR(Parametro.Item("TDCKQTA").ToString)
                Dim TR As String = NT.NPAR(Parametro.Item("TR").ToString)
                Dim TRQTA As String = NT.NPAR(Parametro.Item("TRQTA").ToString)
                Dim Condiz As String = Parametro.Item("SQLD").ToString
                Dim Campi = NT.EstraiListaCondizioni(Condiz)
                For Each riga As DataRow In Tabella.Rows
                    If riga.RowState <> DataRowState.Deleted AndAlso (riga("eli") = 0 And riga(TAGGUID) <> "" And riga(TAQTA) <> 0) Then
                        Dim DBL As New DatMovDistinta
                        DBL.NomeTabella = TD
                        DBL.GGUID = riga(TAGGUID)
                        DBL.ValoreQta = riga(TAQTA)

                        DBL.CampoQta = TDQTA
                        DBL.TGGUID = TDGGUID
                        ' The MD value is read as an integer and compared against
                        ' DatMovDistinta.TipoMovimento.
                        DBL.Movimento = Parametro.Item("MD").ToObject(Of Integer)
                        DBL.NomeTabellaPadre = TR
                        DBL.CampoQtaPadre = TRQTA
                        DBL.Inverti = Inverti
                        DBL.Riga = riga
                        DBL.CampoQtaControllo = TDCKQTA
                        ' The two "Basso" movement types are stored with the sign reversed.
                        ' Inverti may then flip it once more, just as in the block above.
                        If DBL.Movimento = DatMovDistinta.TipoMovimento.PrimoLivelloBasso Or DBL.Movimento = DatMovDistinta.TipoMovimento.TuttiLivelliBasso Then DBL.ValoreQta = -DBL.ValoreQta

                        If Inverti Then DBL.ValoreQta = -DBL.ValoreQta
                        DBL.Condizione = Condiz
                        For Each campo In Campi
                            Dim temp As String = NT.NPAR(campo)
                            'sostituisce con gli eventuali valori dal dataset
                            If Mid(campo, 1, 1) = "[" Then
                                If Tabella.Columns.Contains(temp) Then
                                    DBL.Condizione = Replace(DBL.Condizione, campo, TestoCondizione(riga(temp)))
                                End If
                            End If
                            'sostituisce con gli eventuali valori dal padre
                            If Mid(campo, 1, 1) = "{" Then
                                If Not IsNothing(DettaglioPadre) Then
                                    If DettaglioPadre.ElencoCampi.ContainsKey(temp) Then
                                        DBL.Condizione = Replace(DBL.Condizione, campo, TestoCondizione(DettaglioPadre.ElencoCampi.Item(temp).ValoreCampo))
                                    End If
                                End If
                                If Not IsNothing(RigaPadre) Then
                                    If RigaPadre.Table.Columns.Contains(temp) Then
                                        DBL.Condizione = Replace(DBL.Condizione, campo, TestoCondizione(RigaPadre.Item(temp)))
                                    End If
                                End If

                            End If

                        Next
                        ' Unlike parent movements, these entries are never merged, so every
                        ' qualifying row adds its own entry.
                        MovimentiDistinta.Add(DBL)

                    End If
                Next
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E034"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Doubles single quotes so that a value can sit inside a quoted SQL literal in the condition.
    ''' For example, O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function TestoCondizione(Valore As String) As String
        Return Replace(Valore, "'", "''")
    End Function

    ''' <summary>
    ''' Moves stock quantities for one document. It loads the header row by gguid, then loads the
    ''' child rows of each TA table linked by gguidp. It collects their movements through
    ''' AggiungiMovimenti, using the header row as parent, and applies them as UPDATEs or through
    ''' MovimentaDistintaBase. Finally it asks FM to refresh every parent table it touched.
    ''' </summary>
    Public Function MuoviStatiDocumento(Sistema As CSistema, NomeTabella As String, GGUIDPadre As String, Parametri As JArray, Inverti As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim Movimentazioni As New List(Of DatMovimentazioni)
            Dim MovimentiDistinta As New List(Of DatMovDistinta)
            Dim Tabella As DataTable = Nothing
            Dim ListaNomiTabelle As New List(Of String)
            Tabella = Sistema.Tabella("SELECT * FROM " & NomeTabella & " WHERE gguid='" & Replace(GGUIDPadre, "'", "''") & "'")
            ' An unknown document GGUID is not an error: nothing is moved and True is returned.
            If Tabella.Rows.Count = 0 Then Return True
            For Each parametro As JObject In Parametri
                ' A parameter is processed if either mode is active. AggiungiMovimenti then checks
                ' M and MD separately.
                If parametro.Item("MD").ToString <> "0" Or parametro.Item("M").ToString <> "0" Then
                    Dim tab As DataTable = Sistema.Tabella("SELECT * FROM " & parametro.Item("TA").ToString & " WHERE gguidp='" & Replace(GGUIDPadre, "'", "''") & "'")
                    ' The same two lists are passed for every parameter, so parent movements from
                    ' different TA tables that share a key are merged together.
                    If Not AggiungiMovimenti(Sistema, parametro, Movimentazioni, MovimentiDistinta, tab, Inverti, Nothing, Tabella.Rows(0), errore) Then
                        Return False
                    End If
                End If
            Next

            If Movimentazioni.Count > 0 Then
                For Each m In Movimentazioni
                    ' Totals that cancel out, such as +3 and -3 on the same key, are skipped
                    ' entirely. Their table is then not recorded for refresh.
                    If m.ValoreQta <> 0 Then
                        If Not ListaNomiTabelle.Contains(m.NomeTabellaPadre) Then ListaNomiTabelle.Add(m.NomeTabellaPadre)
                        ' The quantity field is increased by ValoreQta relative to its current
                        ' value rather than overwritten. The UPDATE also stamps tid with NT.NTID
                        ' and ut with the current user name, and the row is limited by gguid plus
                        ' the resolved condition.
                        If Not Sistema.EseguiSQL("UPDATE " & m.NomeTabellaPadre & " SET tid=" & NT.NTID & ",ut='" & Replace(Sistema.NomeUtente, "'", "''") & "'," & m.CampoQtaPadre & "=" & m.CampoQtaPadre & "+" & NT.CONVI(m.ValoreQta) & " WHERE gguid='" & Replace(m.GGUID, "'", "''") & "' " & m.Condizione, errore, "120", False) Then
                            Return False
                        End If
                    End If
                Next
            End If

            If MovimentiDistinta.Count > 0 Then
                For Each m In MovimentiDistinta
                    If m.ValoreQta <> 0 Then
                        If Not ListaNomiTabelle.Contains(m.NomeTabellaPadre) Then ListaNomiTabelle.Add(m.NomeTabellaPadre)
                        ' Each non-zero bill-of-materials entry is handed to
                        ' MovimentaDistintaBase, and its parent table is recorded for refresh.
                        If Not MovimentaDistintaBase(Sistema, m, errore) Then
                            Return False
                        End If
                    End If
                Next
            End If
            ' The refresh runs only when FM is set. Each touched table is refreshed once, since
            ' ListaNomiTabelle holds no duplicates, and the first failure ends the method with
            ' False.
            If Not IsNothing(FM) Then
                For Each nomeTab As String In ListaNomiTabelle
                    If Not FM.ForzaAggiornaAnagrafica(nomeTab, errore) Then
                        Return False
                    End If
                Next
            End If

        Catch ex As Exception
            ' E035 marks exceptions raised here. Failures inside AggiungiMovimenti or EseguiSQL
            ' are returned with whatever errore those calls set.
            errore.CodiceErrore = "E035"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

End Class
