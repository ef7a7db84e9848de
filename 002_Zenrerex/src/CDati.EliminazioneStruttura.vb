' Deletes user-defined tables and fields, together with their entries in the so_tables and
' so_fields metadata tables. The two Pre routines first ask a check routine whether the element
' can be removed, and that routine collects a list of dependent operations. If the list is empty
' the user gets a yes/no question; otherwise a read-only grid lists the affected elements. Only
' after the user accepts do they call the matching deletion routine. The deletion routines remove
' the metadata rows, drop the physical table or columns, and then run the collected operations
' through EseguiOperazioneEliminazione. Each routine resets the shared error object, stops at the
' first failed step and reports failure by returning False.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraEditors.Winforms
Imports DevExpress.XtraEditors.Controls
Imports System.Text.RegularExpressions
Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports System.Data.SqlClient
Imports DevExpress.XtraScheduler
Imports Newtonsoft.Json


Partial Class CDati

    Public Function PreEliminaCampo(Sistema As CSistema, Riga As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Lista As List(Of Object)
        errore.Reset()
        Try
            Lista = New List(Of Object)
            ' IsCampoEliminabile fills Lista with one dictionary per element that depends on the
            ' field. A False result ends the method with whatever errore then holds.
            If Not IsCampoEliminabile(NT.Sistema, Riga("tablename"), Riga("fieldname"), True, Lista, errore, True) Then Return False

            ' An empty list means nothing else refers to the field, so a plain yes/no question is
            ' enough, and answering No leaves everything untouched.
            If Lista.Count = 0 Then
                If NT.CBOX(NT.TR("DELETEFIELDDEF"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then Return False
            Else
                ' Otherwise the dependent elements are listed in a dialog with buttons, settings
                ' and row selection switched off, so the user can only read them and then accept
                ' or close.
                Dim F As New FSceltaSuTabella
                F.TableLayoutPanel2.ColumnStyles.Item(3).Width = 135
                F.Width = 600
                F.Text = NT.TR("ELEMENTCHANGE")
                F.CTabella1.VisualizzaBottoni = False
                F.CTabella1.VisualizzaBottoniSettaggi = False
                F.CTabella1.VistaGriglia.OptionsView.ShowIndicator = False
                F.CTabella1.DisattivaSelezione = True
                ' The backing table has two text columns and an integer CC. Only gruppo and
                ' descrizione get grid columns here.
                Dim tb As System.Data.DataTable = New System.Data.DataTable
                Dim cl As DataColumn
                cl = New DataColumn()
                cl.ColumnName = "gruppo"
                cl.DataType = System.Type.GetType("System.String")
                tb.Columns.Add(cl)
                cl = New DataColumn()
                cl.ColumnName = "descrizione"
                cl.DataType = System.Type.GetType("System.String")
                tb.Columns.Add(cl)
                cl = New DataColumn()
                cl.ColumnName = "CC"
                cl.DataType = System.Type.GetType("System.Int32")
                tb.Columns.Add(cl)
                Dim gCol As GridColumn = AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CCampo(TipoCampo.Testo, "gruppo", NT.TR("GROUP"), 0), False, errore, False)
                gCol.OptionsColumn.FixedWidth = True
                gCol.Width = 150
                If IsNothing(gCol) Then
                    Return False
                End If
                If IsNothing(AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CCampo(TipoCampo.Testo, "descrizione", NT.TR("DESCRIPTION"), 0), False, errore, False)) Then Return False

                Dim R As DataRow

                ' Each entry must be a dictionary holding the keys "group", "desc" and "tipo". A
                ' missing key makes Item throw, which ends in the Catch below.
                For Each dizionario As Dictionary(Of String, Object) In Lista
                    R = tb.NewRow
                    R.Item("gruppo") = dizionario.Item("group")
                    R.Item("descrizione") = dizionario.Item("desc")
                    R.Item("CC") = 0
                    ' CC becomes 3 for tipo 1, 2 or 3 and stays 0 otherwise. For example, tipo 2
                    ' gives 3 and tipo 7 gives 0.
                    If dizionario.Item("tipo") = 1 Or dizionario.Item("tipo") = 2 Or dizionario.Item("tipo") = 3 Then
                        R.Item("CC") = 3
                    End If

                    tb.Rows.Add(R)
                Next
                F.CTabella1.TabellaDati = tb
                F.ShowDialog()
                ' Closing the dialog with X counts as a refusal, so nothing is deleted.
                If F.ChiusoConX Then Return False
            End If
            Dim NomeCampo As String = Riga.Item("fieldname")
            Dim NomeTabella As String = Riga.Item("tablename")

            ' The field type decides which companion columns EliminaCampo drops, and Lista is
            ' passed on so the dependent operations run after the drop.
            If Not EliminaCampo(NT.Sistema, Riga.Item("tablename"), Riga.Item("fieldname"), Riga.Item("fieldtype"), Lista, errore) Then Return False

            Return True

        Catch ex As Exception
            ' Any exception from the check, the dialog or the deletion is turned into this error
            ' code, with the exception text as the message.
            errore.CodiceErrore = "E249Y"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
    End Function

    Public Function PreEliminaTabella(Sistema As CSistema, Riga As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean
        Dim Lista As List(Of Object)
        errore.Reset()
        Try
            Dim NomeTabella As String = Riga.Item("tablename")
            Lista = New List(Of Object)

            ' The check fills Lista with dictionaries that describe the elements affected by
            ' removing the table. A False result stops before any dialog.
            If Not IsTabellaEliminabile(NT.Sistema, NomeTabella, True, Lista, errore) Then Return False

            Dim LTable As New List(Of Dictionary(Of String, Object))
            Dim LField As New List(Of Dictionary(Of String, Object))

            ' Splits Lista into fields of other tables (NT differs, NC not empty) and entries for
            ' this table itself (NT equal, NC empty). For table "A", {NT:"B", NC:"x"} goes to
            ' LField and {NT:"A", NC:""} to LTable. {NT:"A", NC:"x"} goes to neither, so it is not
            ' shown.
            For Each dizionario As Dictionary(Of String, Object) In Lista
                If dizionario.Item("NT") <> NomeTabella And dizionario.Item("NC") <> "" Then
                    LField.Add(dizionario)
                End If
                If dizionario.Item("NT") = NomeTabella And dizionario.Item("NC") = "" Then
                    LTable.Add(dizionario)
                End If
            Next

            ' With nothing to show, the user only confirms the deletion through a question with a
            ' critical icon.
            If LTable.Count = 0 And LField.Count = 0 Then
                If NT.CBOX(NT.TR("DELETECOMPTABLE"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico) = FMessaggio.TipoMessaggio.No Then Return False
            Else
                Dim F As New FSceltaSuTabella
                F.TableLayoutPanel2.ColumnStyles.Item(3).Width = 135
                F.Width = 600
                F.Text = NT.TR("ELEMENTCHANGE")
                F.CTabella1.VisualizzaBottoni = False
                F.CTabella1.VisualizzaBottoniSettaggi = False
                F.CTabella1.DisattivaSelezione = True
                F.CTabella1.VistaGriglia.OptionsView.ShowIndicator = False

                Dim tb As System.Data.DataTable = New System.Data.DataTable
                Dim myCol As DataColumn
                myCol = New DataColumn()
                myCol.ColumnName = "gruppo"
                myCol.DataType = System.Type.GetType("System.String")
                tb.Columns.Add(myCol)
                myCol = New DataColumn()
                myCol.ColumnName = "descrizione"
                myCol.DataType = System.Type.GetType("System.String")
                tb.Columns.Add(myCol)
                myCol = New DataColumn()
                myCol.ColumnName = "CC"
                myCol.DataType = System.Type.GetType("System.Int32")
                tb.Columns.Add(myCol)
                Dim gCol As GridColumn = AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CCampo(TipoCampo.Testo, "gruppo", NT.TR("GROUP"), 0), False, errore, False)

                gCol.OptionsColumn.FixedWidth = True
                gCol.Width = 150
                If IsNothing(gCol) Then
                    Return False
                End If
                If IsNothing(AggiungiColonnaGriglia(NT.Sistema, F.CTabella1.VistaGriglia, F.CTabella1, New CCampo(TipoCampo.Testo, "descrizione", NT.TR("DESCRIPTION"), 0), False, errore, False)) Then Return False
                ' Each group is preceded by a header row with CC 5 and an empty description.
                If LTable.Count > 0 Then
                    Dim R As DataRow
                    R = tb.NewRow
                    R.Item("gruppo") = NT.TR("TABLE")
                    R.Item("descrizione") = ""
                    R.Item("CC") = 5
                    tb.Rows.Add(R)

                    For Each dizionario As Dictionary(Of String, Object) In LTable

                        R = tb.NewRow
                        R.Item("gruppo") = dizionario.Item("group")
                        R.Item("descrizione") = dizionario.Item("desc")
                        R.Item("CC") = 0
                        ' Unlike the field path, tipo 18 also gets CC 3 here.
                        If dizionario.Item("tipo") = 1 Or dizionario.Item("tipo") = 2 Or dizionario.Item("tipo") = 3 Or dizionario.Item("tipo") = 18 Then
                            R.Item("CC") = 3
                        End If

                        tb.Rows.Add(R)
                    Next
                End If

                If LField.Count > 0 Then

                    Dim R2 As DataRow
                    R2 = tb.NewRow
                    R2.Item("gruppo") = NT.TR("FIELDS")
                    R2.Item("descrizione") = ""
                    R2.Item("CC") = 5
                    tb.Rows.Add(R2)


                    For Each dizionario As Dictionary(Of String, Object) In LField
                        Dim R As DataRow
                        R = tb.NewRow
                        ' Field rows are prefixed with the field name, because they belong to
                        ' other tables. For example, field "x" with group "g" shows as "x - g".
                        R.Item("gruppo") = dizionario.Item("NC") & " - " & dizionario.Item("group")
                        R.Item("descrizione") = dizionario.Item("desc")
                        R.Item("CC") = 0
                        If dizionario.Item("tipo") = 1 Or dizionario.Item("tipo") = 2 Or dizionario.Item("tipo") = 3 Or dizionario.Item("tipo") = 18 Then
                            R.Item("CC") = 3
                        End If

                        tb.Rows.Add(R)
                    Next
                End If

                F.CTabella1.TabellaDati = tb
                F.ShowDialog()
                If F.ChiusoConX Then Return False
            End If

            ' Before anything is removed, a snapshot of the table's metadata is kept as a rewind
            ' package. "tables" holds its so_tables rows and "fields" its so_fields rows. Each row
            ' is stored as a column name to value dictionary, with every value passed through
            ' DB.ControllaNull.
            Dim rewData As New Dictionary(Of String, Object)
            rewData.Add("tables", New List(Of Object))
            rewData.Add("fields", New List(Of Object))

            ' Single quotes in the name are doubled so the name can sit inside the SQL string
            ' literal.
            Dim t As DataTable = NT.Sistema.Tabella("SELECT * FROM so_tables where tablename='" & Replace(NomeTabella, "'", "''") & "'")


            For Each rw As DataRow In t.Rows
                Dim rigaDati As New Dictionary(Of String, Object)
                For Each cl As DataColumn In t.Columns
                    rigaDati.Add(cl.ColumnName, DB.ControllaNull(cl, rw.Item(cl.ColumnName)))
                Next
                rewData.Item("tables").Add(rigaDati)
            Next

            t = NT.Sistema.Tabella("SELECT * FROM so_fields where tablename='" & Replace(NomeTabella, "'", "''") & "'")
            For Each rw As DataRow In t.Rows
                Dim rigaDati As New Dictionary(Of String, Object)
                For Each cl As DataColumn In t.Columns
                    rigaDati.Add(cl.ColumnName, DB.ControllaNull(cl, rw.Item(cl.ColumnName)))
                Next
                rewData.Item("fields").Add(rigaDati)
            Next

            ' The package is saved before the deletion, so it captures the metadata as it was.
            NT.SalvaPacchettoRewind(NT.Sistema, rewData, NT.TR("DELETETABLE2") & " (" & NomeTabella & ")", errore)

            ' Lista is passed on so the deletion runs the same dependent operations that were
            ' collected for the dialog.
            If Not DB.EliminaTabella(NT.Sistema, NomeTabella, Lista, errore) Then Return False



            Return True

        Catch ex As Exception
            errore.CodiceErrore = "E249W"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The order is: cloud registration, field metadata, table metadata, the physical table, then
    ''' the dependent operations. The metadata rows and the table are already gone when a dependent
    ''' operation fails.
    ''' </summary>
    Public Function EliminaTabella(Sistema As CSistema, NomeTabella As String, ByRef ListaOperazioni As List(Of Object), ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try

            ' On cloud systems the table name is first added to the clean box with kind "1". If
            ' that fails, nothing is deleted.
            If Sistema.Cloud Then
                If Not AggiungiACleanBOX(Sistema, NomeTabella, "1", errore) Then Return False
            End If

            ' Each EseguiSQL call gets its own code string, so a failure can be traced to the
            ' exact step.
            If Not Sistema.EseguiSQL("DELETE FROM so_fields WHERE tablename='" & Replace(NomeTabella, "'", "''") & "'", errore, "25", False) Then Return False

            If Not Sistema.EseguiSQL("DELETE FROM so_tables WHERE tablename='" & Replace(NomeTabella, "'", "''") & "'", errore, "26", False) Then Return False
            ' The table name is concatenated without quotes or brackets, so it must be a valid
            ' unquoted identifier.
            If Not Sistema.EseguiSQL("DROP TABLE " & NomeTabella, errore, "27", False) Then Return False

            ' The filter matches the split in PreEliminaTabella, so only the operations that were
            ' listed to the user are executed. Entries for fields of this same table are skipped,
            ' since dropping the table already removes those fields.
            For Each dizionario As Dictionary(Of String, Object) In ListaOperazioni
                If dizionario.Item("NT") <> NomeTabella And dizionario.Item("NC") <> "" Then
                    If Not EseguiOperazioneEliminazione(Sistema, dizionario, errore) Then Return False
                End If
                If dizionario.Item("NT") = NomeTabella And dizionario.Item("NC") = "" Then
                    If Not EseguiOperazioneEliminazione(Sistema, dizionario, errore) Then Return False
                End If
            Next

        Catch ex As Exception
            errore.CodiceErrore = "E249X"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Removes one field in this order: cloud registration, metadata row, main column, companion
    ''' columns, then the dependent operations.
    ''' </summary>
    Public Function EliminaCampo(Sistema As CSistema, NomeTabella As String, NomeCampo As String, TCampo As TipoCampo, ListaOperazioni As List(Of Object), ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            If Sistema.Cloud Then
                ' Cloud systems register the field as "table|field" with kind "2" before anything
                ' is removed.
                If Not AggiungiACleanBOX(Sistema, NomeTabella & "|" & NomeCampo, "2", errore) Then Return False
            End If

            If Not Sistema.EseguiSQL("DELETE FROM so_fields WHERE tablename='" & Replace(NomeTabella, "'", "''") & "' AND fieldname='" & Replace(NomeCampo, "'", "''") & "'", errore, "100", False) Then Return False

            ' Separatore and Pulsante fields own no data column, so only their metadata row is
            ' removed. Every other type drops the bracketed column named after the field.
            Select Case TCampo
                Case TipoCampo.Separatore
                Case TipoCampo.Pulsante
                Case Else
                    If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN [" & NomeCampo & "]", errore, "29", False) Then Return False
            End Select

            ' Some types keep extra columns whose names are the field name with a prefix. Image
            ' and signature keep thumb_, file keeps file_, subtable and tree keep gguid_, document
            ' state keeps dat_, and geographic position keeps dat_, lat_ and lng_. For example, an
            ' Immagine field "Foto" drops [Foto] and then thumb_Foto. The types in the first Case
            ' have no extra column.
            Select Case TCampo
                Case TipoCampo.Testo, TipoCampo.Nota, TipoCampo.NumeroIntero, TipoCampo.NumeroVirgola, TipoCampo.Data, TipoCampo.Check, TipoCampo.Valuta, TipoCampo.Percentuale, TipoCampo.ContatoreGlobale, TipoCampo.Separatore
                Case TipoCampo.Immagine, TipoCampo.Firma
                    If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN thumb_" & NomeCampo, errore, "30", False) Then Return False
                Case TipoCampo.File
                    If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN file_" & NomeCampo, errore, "31", False) Then Return False
                Case TipoCampo.SottoTabella, TipoCampo.Albero
                    If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN gguid_" & NomeCampo, errore, "32", False) Then Return False
                Case TipoCampo.StatoDocumento
                    If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN dat_" & NomeCampo, errore, "33", False) Then Return False
                Case TipoCampo.PosizioneGeografica
                    If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN dat_" & NomeCampo, errore, "34", False) Then Return False
                    If Not Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN lat_" & NomeCampo, errore, "35", False) Then Return False
                    If Not NT.Sistema.EseguiSQL("ALTER TABLE " & NomeTabella & " DROP COLUMN lng_" & NomeCampo, errore, "36", False) Then Return False
            End Select

            ' Unlike the table path, every collected operation runs with no filter. The first
            ' failure stops the loop, and the columns already dropped stay dropped.
            For Each dizionario As Dictionary(Of String, Object) In ListaOperazioni
                If Not EseguiOperazioneEliminazione(Sistema, dizionario, errore) Then Return False
            Next

        Catch ex As Exception
            errore.CodiceErrore = "E249L"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function



End Class
