' Applies bill-of-materials quantity movements to a parent table and gathers movement rows from a
' detail's additional tables. MovimentaDistintaBase reads the components under one parent gguid
' and adds the moved quantity, multiplied by each component's quantity, to the matching records.
' For the all-levels movement types it then hands each component to MuoviDistinta, which repeats
' the same update down the tree. EstraiRigheMovimentazione walks JSON parameters and passes each
' selected table to AggiungiMovimenti, which fills the two lists passed by reference.
Imports Newtonsoft.Json.Linq

Partial Class CDati
    ''' <summary>
    ''' Recursive step: the carried Qta is multiplied by each child's quantity. A parent moving 2
    ''' with a child row quantity of 3 adds 6 to the child and passes 6 further down. The descent
    ''' ends at a gguid with no rows, and any failure returns False at once.
    ''' </summary>
    Private Function MuoviDistinta(Sistema As CSistema, Movimento As DatMovDistinta, GGUIDPadre As String, Qta As Single, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' Only rows not flagged eliminated (eli=0) whose gguidp is the current parent are
            ' taken.
            Dim dt As DataTable = Sistema.Tabella("SELECT * FROM " & Movimento.NomeTabella & " WHERE gguidp='" & Replace(GGUIDPadre, "'", "''") & "' and eli=0")
            For Each Dr As DataRow In dt.Rows
                If Dr.RowState <> DataRowState.Deleted Then
                    Dim QtaMov As Single = Qta * Dr(Movimento.CampoQta)
                    ' The quantity field is incremented rather than overwritten, and
                    ' Movimento.Condizione is appended as given to narrow the WHERE clause.
                    Dim Sql As String = "UPDATE " & Movimento.NomeTabellaPadre & " SET tid=" & NT.NTID & ",ut='" & Replace(Sistema.NomeUtente, "'", "''") & "'," & Movimento.CampoQtaPadre & "=" & Movimento.CampoQtaPadre & "+" & NT.CONVI(QtaMov) & " WHERE gguid='" & Dr(Movimento.TGGUID) & "' " & Movimento.Condizione
                    If Not Sistema.EseguiSQL(Sql, errore, "117", False) Then
                        Return False
                    End If
                    ' The child's gguid becomes the new parent, so the grandchildren receive the
                    ' already multiplied quantity.
                    If Not MuoviDistinta(Sistema, Movimento, Dr(Movimento.TGGUID), QtaMov, errore) Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception in this walk is reported with code E031.
            errore.CodiceErrore = "E031"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function MovimentaDistintaBase(Sistema As CSistema, Movimento As DatMovDistinta, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            Dim dt As DataTable = Sistema.Tabella("SELECT * FROM " & Movimento.NomeTabella & " WHERE gguidp='" & Replace(Movimento.GGUID, "'", "''") & "' and eli=0")
            For Each Dr As DataRow In dt.Rows
                If Dr.RowState <> DataRowState.Deleted Then
                    Dim QtaMov As Single = Movimento.ValoreQta * Dr(Movimento.CampoQta)
                    Dim Sql As String = "UPDATE " & Movimento.NomeTabellaPadre & " SET tid=" & NT.NTID & ",ut='" & Replace(Sistema.NomeUtente, "'", "''") & "'," & Movimento.CampoQtaPadre & "=" & Movimento.CampoQtaPadre & "+ " & NT.CONVI(QtaMov) & " WHERE gguid='" & Dr(Movimento.TGGUID) & "' " & Movimento.Condizione
                    If Not Sistema.EseguiSQL(Sql, errore, "118", False) Then
                        Return False
                    End If
                    ' Single-level movement types stop after the direct components; only these two
                    ' types descend further.
                    If Movimento.Movimento = DatMovDistinta.TipoMovimento.TuttiLivelliAlto Or Movimento.Movimento = DatMovDistinta.TipoMovimento.TuttiLivelliBasso Then
                        If Not MuoviDistinta(Sistema, Movimento, Dr(Movimento.TGGUID), QtaMov, errore) Then
                            Return False
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            errore.CodiceErrore = "E032"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Sub EstraiRigheMovimentazione(Sistema As CSistema, Dettaglio As IDettaglio, Parametri As JArray, TabellaOriginale As Boolean, Inverti As Boolean, ByRef Movimentazioni As List(Of DatMovimentazioni), ByRef MovimentiDistinta As List(Of DatMovDistinta))
        Dim Righe As New List(Of DatMovimentazioni)
        For Each p As JObject In Parametri
            ' A parameter is used when either its MD or its M value is not "0".
            If p.Item("MD").ToString <> "0" Or p.Item("M").ToString <> "0" Then
                If Dettaglio.TabelleAggiuntive.ContainsKey(p.Item("TA").ToString) Then
                    Dim Tabella As DataTable
                    ' Chooses between the detail's live data table and its copy.
                    If TabellaOriginale Then
                        Tabella = Dettaglio.TabelleAggiuntive.Item(p.Item("TA").ToString).TabellaDati
                    Else
                        Tabella = Dettaglio.TabelleAggiuntive.Item(p.Item("TA").ToString).CopiaTabella
                    End If
                    ' On failure the error message is shown and the loop continues with the next
                    ' parameter.
                    If Not AggiungiMovimenti(Sistema, p, Movimentazioni, MovimentiDistinta, Tabella, Inverti, Dettaglio, Nothing, Errore) Then
                        FM.VisualizzaErrore(Errore.MessaggioErrore)
                    End If
                End If
            End If
        Next
    End Sub

End Class
