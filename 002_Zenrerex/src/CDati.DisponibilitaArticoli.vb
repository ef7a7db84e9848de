' Checks a document's rows against configured availability rules before saving and returns False
' when a rule blocks the save or the user declines to go on. For each entry of OperazioniStati, it
' first applies the JSON rules in element 4 to the document's additional tables. It then uses the
' flags in element 1 to compare the movements in element 2 with their parent record's quantity,
' and hands the element 3 movements to ControllaDisponibilitaDistinta. Offending rows get column
' CC set to 4. Quantity findings are collected and shown as yes/no prompts only after the whole
' scan. Failures come back through errore: E000 for a blocking or refused rule, E377 for any
' exception.
Imports BCrypt.Net
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSpreadsheet.Menu
Imports DevExpress.XtraLayout.Utils
Imports DevExpress.XtraSpreadsheet.Model
Imports Zenrerex.DynamicQuery
Imports System.Data.SqlClient

Partial Friend Class CDati

#Region "MovimentiNelDB"

    Public Function ControllaDisponibilitaArticoli(ByVal Sistema As CSistema, ByVal Dettaglio As IDettaglio, OperazioniStati As List(Of Object()), MovimentazioniTotali As List(Of DatMovimentazioni), MovimentiDistintaTotali As List(Of DatMovDistinta), ByRef errore As CPocketSell.CErrore) As Boolean
        ' Clearing errore first means a True result never carries a code left over from an earlier
        ' call.
        errore.Reset()

        Try
            Dim DisponibilitaTotale As New List(Of Object())

            For Each o As Object() In OperazioniStati
                Dim Stato As CCampoControllo = o(0)
                ' The quantity checks on element 1 sit inside this test too, so a state whose
                ' element 4 is Nothing gets no checks at all.
                If IsNothing(o(4)) = False Then
                    For Each Item As JObject In o(4)
                        ' A rule whose TA key names no additional table of this document is
                        ' skipped without error.
                        If Dettaglio.TabelleAggiuntive.ContainsKey(Item.Item("TA").ToString) Then
                            Dim RowsDel As New List(Of DataRow)
                            Dim Tabella As DataTable = Dettaglio.TabelleAggiuntive(Item.Item("TA").ToString).TabellaDati

                            For Each r As DataRow In Tabella.Rows
                                ' Deleted rows are skipped because reading their values would
                                ' throw.
                                If r.RowState <> DataRowState.Deleted Then
                                    ' A rule with an empty MES message flags no rows, so it can
                                    ' never block the save.
                                    If Item.Item("MES").ToString <> "" Then
                                        ' Each case keeps a row that meets the condition and adds
                                        ' one that fails it to RowsDel. The Continue For moves on
                                        ' to the next row, not the next rule.
                                        Select Case CInt(Item.Item("REG"))
                                            Case 1 'Uguale
                                                If DB.ConvertiValoreRigaInStringa(Sistema, Tabella.Columns(Item.Item("TAQTA").ToString), r.Item(Item.Item("TAQTA").ToString), False) = Item.Item("VAL1").ToString Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 2 'Diverso
                                                If DB.ConvertiValoreRigaInStringa(Sistema, Tabella.Columns(Item.Item("TAQTA").ToString), r.Item(Item.Item("TAQTA").ToString), False) <> Item.Item("VAL1").ToString Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 3 'Minore
                                                If (r.Item(Item.Item("TAQTA").ToString)) < CDbl(NT.CONVI(Item.Item("VAL1").ToString)) Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 4 'Minore o uguale
                                                If (r.Item(Item.Item("TAQTA").ToString)) <= CDbl(NT.CONVI(Item.Item("VAL1").ToString)) Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 5 'Maggiore
                                                If (r.Item(Item.Item("TAQTA").ToString)) > CDbl(NT.CONVI(Item.Item("VAL1").ToString)) Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 6 'Maggiore o uguale
                                                If (r.Item(Item.Item("TAQTA").ToString)) >= CDbl(NT.CONVI(Item.Item("VAL1").ToString)) Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 7 'Compreso tra valori V1-V2
                                                ' This keeps only values strictly between VAL1 and
                                                ' VAL2. With VAL1=10 and VAL2=20, a value of 15 is
                                                ' kept, while 10 or 20 is flagged.
                                                If Not ((r.Item(Item.Item("TAQTA").ToString)) <= CDbl(NT.CONVI(Item.Item("VAL1").ToString)) Or (r.Item(Item.Item("TAQTA").ToString)) >= CDbl(NT.CONVI(Item.Item("VAL2").ToString))) Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 8 'Non compreso tra valori V1-V2
                                                ' This is the reverse of case 7, so the bounds count
                                                ' as outside. With VAL1=10 and VAL2=20, a value of
                                                ' 10 is kept and 15 is flagged.
                                                If Not ((r.Item(Item.Item("TAQTA").ToString)) > CDbl(NT.CONVI(Item.Item("VAL1").ToString)) And (r.Item(Item.Item("TAQTA").ToString)) < CDbl(NT.CONVI(Item.Item("VAL2").ToString))) Then
                                                Else : RowsDel.Add(r) : Continue For : End If
                                            Case 9 'Contiene
                                                ' The text comparison uses the same string
                                                ' conversion as cases 1 and 2, so VAL1 must match
                                                ' that format.
                                                If DB.ConvertiValoreRigaInStringa(Sistema, Tabella.Columns(Item.Item("TAQTA").ToString), r.Item(Item.Item("TAQTA").ToString), False).Contains(Item.Item("VAL1").ToString) = False Then : RowsDel.Add(r) : End If
                                            ' An unknown REG code flags nothing.
                                            Case Else : Continue For : End Select
                                    End If
                                End If
                            Next

                            ' All rows that broke this rule are marked before the outcome is
                            ' decided, so they stay marked even after a return.
                            If RowsDel.Count > 0 Then
                                For Each r As DataRow In RowsDel
                                    r.Item("CC") = 4
                                Next
                                ' TSAV=0 makes the rule blocking, and MES itself becomes the error
                                ' text. Any other value turns it into a warning the user may
                                ' accept.
                                If CInt(Item.Item("TSAV")) = 0 Then
                                    errore.CodiceErrore = "E000"
                                    errore.MessaggioErrore = Item.Item("MES").ToString
                                    Return False
                                Else
                                    ' Answering Yes goes on to the next rule. Answering No stops
                                    ' with the STOPSAVE text in place of MES.
                                    If NT.CBOX(CStr(Item.Item("MES")), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then
                                        errore.CodiceErrore = "E000"
                                        errore.MessaggioErrore = NT.TR("STOPSAVE")
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    Next

                    'Controllo Tabelle
                    Dim dispTabellaNeg As New List(Of DataRow)
                    ' Each entry this state adds holds these two lists; they are made new after
                    ' each entry, so that it shows only the rows its own check found.
                    Dim dispTabellaPos As New List(Of DataRow)
                    ' Each element 1 setting can request the parent-quantity check (CKTAQTA), the
                    ' distinta check (CKTDQTA), or both. Each requested check adds its own entry
                    ' to DisponibilitaTotale.
                    For Each Item As JObject In o(1)
                        If Item("CKTAQTA").ToObject(Of Integer)() = 1 Then
                            For Each MovDett As DatMovimentazioni In o(2) 'ciclo tutti i movimenti
                                ' Single quotes in the GGUID are doubled so it fits inside the
                                ' literal. Condizione is appended after the closing quote, so it
                                ' is either empty or a clause that continues the WHERE.
                                Dim Movimento As DataTable = Sistema.Tabella("SELECT " & MovDett.CampoQtaPadre & " FROM " & MovDett.NomeTabellaPadre & " WHERE gguid='" & Replace(MovDett.GGUID, "'", "''") & "' " & MovDett.Condizione)
                                If Movimento.Rows.Count > 0 Then
                                    ' Only the first returned row is used. A movement with no
                                    ' matching parent row is neither positive nor negative.
                                    Dim QtaPadre As Single = Movimento.Rows(0).Item(MovDett.CampoQtaPadre)
                                    ' If the moved quantity exceeds the parent's, the row goes to
                                    ' the MAX list. With QtaPadre=5 and ValoreQta=8, the row is
                                    ' added here.
                                    If MovDett.ValoreQta > QtaPadre Then
                                        dispTabellaPos.Add(MovDett.Riga) 'disponibilita tabella positiva
                                    End If
                                    ' If the parent quantity would drop below zero, the row goes
                                    ' to the MIN list. With QtaPadre=5 and ValoreQta=-7, the sum
                                    ' is -2, so the row is added here.
                                    If QtaPadre + MovDett.ValoreQta < 0 Then
                                        dispTabellaNeg.Add(MovDett.Riga) 'disponibilita tabella negativa
                                    End If
                                End If
                            Next
                            ' Entry layout is: MIN message, MAX message, negative rows, positive
                            ' rows. The final loop reads these by position.
                            DisponibilitaTotale.Add({Item.Item("MSAMIN").ToString, Item.Item("MSAMAX").ToString, dispTabellaNeg, dispTabellaPos})
                            dispTabellaNeg = New List(Of DataRow) : dispTabellaPos = New List(Of DataRow)
                        End If
                        If Item("CKTDQTA").ToObject(Of Integer)() = 1 Then
                            For Each MovDett As DatMovDistinta In o(3)
                                ' The two lists are passed in for ControllaDisponibilitaDistinta
                                ' to fill. A False from it ends the check at once, leaving errore
                                ' as that call set it.
                                If Not ControllaDisponibilitaDistinta(Sistema, Dettaglio, MovDett, dispTabellaNeg, dispTabellaPos, errore) Then Return False
                            Next
                            DisponibilitaTotale.Add({Item.Item("MSDMIN").ToString, Item.Item("MSDMAX").ToString, dispTabellaNeg, dispTabellaPos})
                            dispTabellaNeg = New List(Of DataRow) : dispTabellaPos = New List(Of DataRow)
                        End If
                    Next
                End If
            Next

            ' Prompts wait until every state has been scanned, so no user question is asked before
            ' all table and distinta data have been read.
            For Each oo() As Object In DisponibilitaTotale
                ' A finding with an empty message is ignored completely, and its rows are not
                ' marked.
                If CStr(oo(0)) <> "" And CType(oo(2), List(Of DataRow)).Count > 0 Then
                    For Each r In CType(oo(2), List(Of DataRow))
                        r.Item("CC") = 4
                    Next
                    If NT.CBOX(CStr(oo(0)), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then
                        errore.CodiceErrore = "E000"
                        errore.MessaggioErrore = NT.TR("STOPSAVE")
                        Return False
                    End If
                End If
                ' This is the MAX counterpart. It pairs element 1's message with the positive list
                ' in element 3, and No stops the save in the same way.
                If CStr(oo(1)) <> "" And CType(oo(3), List(Of DataRow)).Count > 0 Then
                    For Each r In CType(oo(3), List(Of DataRow))
                        r.Item("CC") = 4
                    Next
                    If NT.CBOX(CStr(oo(1)), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then
                        errore.CodiceErrore = "E000"
                        errore.MessaggioErrore = NT.TR("STOPSAVE")
                        Return False
                    End If
                End If
            Next
            ' Reached only when no rule was blocking and the user answered Yes to every prompt.
            Return True
        Catch ex As Exception
            ' Any exception, including a missing JSON key or a failed conversion while comparing
            ' values, becomes E377 with the exception's message.
            errore.CodiceErrore = "E377"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
