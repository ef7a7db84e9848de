' Decides whether a table can be deleted by checking what still depends on it in the so_ metadata
' tables: forms, a master-of-repetitive relation, additional-table lists, its own fields, fields
' of type 20 in other tables, and named objects tied to it. With Estrai False, the first form,
' additional-table or subtable reference stops the check with an error code. With Estrai True,
' those references are instead added as entries to ListaOperazioni. Schemes, prints, scripts,
' archives and mails tied to the table are appended to the list in either mode. Any exception is
' reported as E249, so the caller only has to read the Boolean result and errore.
Imports Zenrerex.MMain
Imports CPocketSell
Imports System.Linq
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraCharts
Imports System.Web
Imports Ionic.Zip
Imports Zenrerex.CDati.CQueryHelper
Imports DevExpress.XtraPrinting.Export

Imports Zenrerex.CDati.CReplacer
Imports Zenrerex.CDati.CMD5
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Converters

Imports Zenrerex.EWR
Imports System.IO.Compression

Partial Friend Class CDati

#Region "Funzioni di Overload per Client PocketSell"


    ''' <summary>
    ''' Returns True when nothing blocks deletion. ListaOperazioni must already exist, since entries
    ''' are added to it and never created here. errore is reset first, so a True result leaves it as
    ''' Reset made it.
    ''' </summary>
    Public Function IsTabellaEliminabile(Sistema As CSistema, NomeTabella As String, Estrai As Boolean, ByRef ListaOperazioni As List(Of Object), ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' Non-superusers may not delete tables whose name starts with SO_ or LO_, or the table
            ' INFO, compared case-insensitively. A name shorter than three characters only yields
            ' a shorter prefix, so it cannot match.
            If MMain.NT.SuperU = False AndAlso
                             (UCase(Mid(NomeTabella, 1, 3)) = "SO_" _
                            Or UCase(Mid(NomeTabella, 1, 3)) = "LO_" _
                            Or UCase(NomeTabella) = "INFO") Then
                errore.CodiceErrore = "E243"
                errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE1") '"This table (starting with SO_ or LO_ or INFO) can not be deleted"
                Return False
            End If
            ' Only forms with eli=0 are loaded. This same table is scanned twice: here against the
            ' full name, and later against the base name of a rows table.
            Dim TblSelector As DataTable = Sistema.Tabella("SELECT * FROM so_forms WHERE eli=0 ORDER by ind") ' per controllare se devo cancellare un form che utilizza la tabella
            'Integrazione SelectorForm
            For Each rowSel As DataRow In TblSelector.Rows
                ' Only rows not marked Deleted are considered.
                If rowSel.RowState <> DataRowState.Deleted Then
                    Dim _param As Dictionary(Of String, Object)
                    _param = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(rowSel("param"))
                    ' A form built on this table blocks deletion with E244, naming the form,
                    ' unless the caller only wants the dependency list.
                    If UCase(rowSel("tablename")) = UCase(NomeTabella) Then
                        If Estrai = False Then
                            errore.CodiceErrore = "E244"
                            errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE2") & rowSel("formlabel")
                            Return False
                        Else
                            ' Every list entry has the same shape: the table name (NT), an empty
                            ' NC, the gguid of the dependent row, a numeric tipo, a translated
                            ' group label and a description. The tipo values used here are 14 for
                            ' forms, 15 for additional tables, 18 and 19 for field references, and
                            ' 20 to 26 for schemes, prints, scripts, archives and mails.
                            Dim DatiOp As New Dictionary(Of String, Object)
                            DatiOp.Add("NT", NomeTabella)
                            DatiOp.Add("NC", "")
                            DatiOp.Add("gguid", rowSel("gguid"))
                            DatiOp.Add("tipo", 14)
                            DatiOp.Add("group", MMain.NT.TR("FORMS"))
                            DatiOp.Add("desc", rowSel("formlabel"))
                            ListaOperazioni.Add(DatiOp)
                        End If
                    End If
                End If
            Next


            ' The check only applies to a name that ends with SuffissoRighe and is not the suffix
            ' itself. The length test keeps the Mid below from starting at position zero or
            ' before.
            If UCase(NomeTabella) <> UCase(MMain.NT.SuffissoRighe) And Len(NomeTabella) >= Len(MMain.NT.SuffissoRighe) Then
                Dim CiSo, TableName As String, TAB As DataTable
                ' Splits the name into suffix and base. With a suffix of "_R" and the name
                ' "ORDERS_R" (length 8), Mid starts at 8 - 2 + 1 = 7 and gives "_R", while
                ' TableName becomes the first 6 characters, "ORDERS".
                CiSo = UCase(Mid(NomeTabella, Len(NomeTabella) - Len(MMain.NT.SuffissoRighe) + 1))
                TableName = Mid(NomeTabella, 1, Len(NomeTabella) - Len(MMain.NT.SuffissoRighe))
                If UCase(MMain.NT.SuffissoRighe) = CiSo And TableName <> "" Then
                    ' Single quotes are doubled so the name stays inside the SQL literal, so O'X
                    ' becomes 'O''X'.
                    TAB = Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0 and tablename='" & TableName.Replace("'", "''") & "' ORDER by ind") ' per controllare se devo cancellare un master di rep
                    For Each rowSel As DataRow In TAB.Rows
                        If rowSel.RowState <> DataRowState.Deleted Then
                            Dim _param As Dictionary(Of String, Object)
                            _param = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(rowSel("param"))
                            ' A null or empty param is skipped. A so_tables entry for the base
                            ' name whose TTYPE is 4 blocks deletion with E245, and Estrai does not
                            ' change this.
                            If Not IsNothing(_param) Then
                                If _param.ContainsKey("TTYPE") Then
                                    ' The value comes out of the JSON as an Object, so this
                                    ' comparison is late-bound.
                                    If _param("TTYPE") = 4 Then
                                        errore.CodiceErrore = "E245"
                                        errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE3") '"This table can not be deleted becouse is the master of a repetitive tavle.")
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' A form of type TipoModulo.Documento on the base table blocks deletion with E246
                ' in both modes.
                If TableName <> "" Then
                    For Each rowSel As DataRow In TblSelector.Rows
                        If rowSel.RowState <> DataRowState.Deleted Then
                            If UCase(rowSel("tablename")) = UCase(TableName) Then
                                Dim _param As Dictionary(Of String, Object)
                                _param = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(rowSel("param"))
                                If rowSel("formtype") = TipoModulo.Documento Then
                                    errore.CodiceErrore = "E246"
                                    errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE3") '"This table can not be deleted becouse is the master of a repetitive tavle.")
                                    Return False
                                End If

                            End If
                        End If
                    Next
                End If
            End If

            ' Scans every active table definition for one that lists this table among its
            ' additional_tables.
            Dim TblTabelle As DataTable = Sistema.Tabella("SELECT * FROM so_tables WHERE eli=0 ORDER by ind") 'per controllare se devo cancellare una subtab


            For Each rowSel As DataRow In TblTabelle.Rows
                If rowSel.RowState <> DataRowState.Deleted Then
                    Dim _param As Dictionary(Of String, Object)
                    _param = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(rowSel("param"))
                    If Not IsNothing(_param) Then
                        If _param.ContainsKey("additionals_tables") Then
                            ' When deserialised into Dictionary(Of String, Object), Json.NET
                            ' leaves a JSON array as a JArray, so its items are enumerated and
                            ' cast as JValue and compared through ToString, ignoring case.
                            For Each sbtNtab As Newtonsoft.Json.Linq.JValue In _param("additionals_tables")
                                If UCase(sbtNtab.ToString) = UCase(NomeTabella) Then
                                    ' The reference is either a blocking E247 naming the owning
                                    ' table, or a tipo 15 entry whose description is the owning
                                    ' table.
                                    If Estrai = False Then
                                        errore.CodiceErrore = "E247"
                                        errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE4") & rowSel("tablename")
                                        Return False
                                    Else
                                        Dim DatiOp As New Dictionary(Of String, Object)
                                        DatiOp.Add("NT", NomeTabella)
                                        DatiOp.Add("NC", "")
                                        DatiOp.Add("gguid", rowSel("gguid"))
                                        DatiOp.Add("tipo", 15)
                                        DatiOp.Add("group", MMain.NT.TR("ADDICTIONALTABLE"))
                                        DatiOp.Add("desc", rowSel("tablename"))
                                        ListaOperazioni.Add(DatiOp)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            Dim TblCampi As DataTable
            ' Ensures the system-field confirmation is asked at most once per call, however many
            ' system fields the table has.
            Dim OkCancellaCampiSistema As Boolean = False


            ' If(NomeTabella, "") turns Nothing into an empty name, so the query runs instead of
            ' failing on Replace.
            TblCampi = Sistema.Tabella("SELECT * FROM so_fields WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "' ORDER by ind")
            For Each rowSel As DataRow In TblCampi.Rows
                If (rowSel.RowState <> DataRowState.Deleted) Then

                    ' Each field goes through IsCampoEliminabile with the same Estrai flag, list
                    ' and errore, so field-level entries end up in the same list. A False result
                    ' is returned as it stands, keeping whatever error that call set.
                    If IsCampoEliminabile(Sistema, NomeTabella, rowSel("fieldname"), Estrai, ListaOperazioni, errore, False) = False Then

                        Return False
                    End If
                    ' A field with a nonzero ofsystem needs admin options. An admin is asked once
                    ' and a No answer returns False without setting a code here. A non-admin gets
                    ' E248, naming the field.
                    If rowSel("ofsystem") <> 0 And OkCancellaCampiSistema = False Then
                        If Sistema.OpzioniAdmin Then
                            If MMain.NT.CBOX(MMain.NT.TR("DELFIELDSSYS"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Critico) = FMessaggio.TipoMessaggio.No Then Return False
                            OkCancellaCampiSistema = True
                        Else
                            errore.CodiceErrore = "E248"
                            errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE5") & rowSel("fieldname") & MMain.NT.TR("NODELETETABLE6")
                            Return False
                        End If
                    End If
                End If
            Next

            'controllo che non ci siano riferimenti ad altri campi (in altre tabelle)
            Dim TblAltriCampi As DataTable

            ' Fields of type 20 in every table are examined, because their param JSON may point at
            ' this table, either directly through ntab or inside the subtab array.
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_fields WHERE fieldtype=20")
            For Each rowSel As DataRow In TblAltriCampi.Rows
                If (rowSel.RowState <> DataRowState.Deleted) Then

                    Dim _param As Dictionary(Of String, Object)
                    _param = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(rowSel("param"))
                    If Not IsNothing(_param) AndAlso _param.Count > 0 Then
                        ' A direct ntab reference gives E247 or a tipo 18 entry, described as the
                        ' owning table and field.
                        If _param("ntab").ToString = NomeTabella Then
                            If Estrai = False Then
                                errore.CodiceErrore = "E247"
                                errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE4") & rowSel("tablename")
                                Return False
                            Else
                                Dim DatiOp As New Dictionary(Of String, Object)
                                DatiOp.Add("NT", NomeTabella)
                                DatiOp.Add("NC", "")
                                DatiOp.Add("gguid", rowSel("gguid"))
                                DatiOp.Add("tipo", 18)
                                DatiOp.Add("group", MMain.NT.TR("SUBTABLE"))
                                DatiOp.Add("desc", MMain.NT.TR("TABLE") & " " & rowSel("tablename") & " (" & rowSel("fieldname") & ")")
                                ListaOperazioni.Add(DatiOp)
                            End If
                        End If

                        ' Each subtab item is a JObject, and a matching ntab gives E247 or a tipo
                        ' 19 entry. The direct and subtab checks run independently, so one field
                        ' can add both entries.
                        For Each SubTAbs As Newtonsoft.Json.Linq.JObject In _param("subtab")
                            If SubTAbs("ntab").ToString = NomeTabella Then
                                If Estrai = False Then
                                    errore.CodiceErrore = "E247"
                                    errore.MessaggioErrore = MMain.NT.TR("NODELETETABLE4") & rowSel("tablename")
                                    Return False
                                Else
                                    Dim DatiOp As New Dictionary(Of String, Object)
                                    DatiOp.Add("NT", NomeTabella)
                                    DatiOp.Add("NC", "")
                                    DatiOp.Add("gguid", rowSel("gguid"))
                                    DatiOp.Add("tipo", 19)
                                    DatiOp.Add("group", MMain.NT.TR("SUBTABLE"))
                                    DatiOp.Add("desc", MMain.NT.TR("TABLE") & " " & rowSel("tablename") & " (" & rowSel("fieldname") & ")")
                                    ListaOperazioni.Add(DatiOp)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            'Schema mobile
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_schemesmo WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "'")
            ' The objects from here on never block deletion. Every matching row adds an entry
            ' whatever the value of Estrai: tipo 20 for mobile schemes.
            For Each rowSel As DataRow In TblAltriCampi.Rows
                Dim DatiOp As New Dictionary(Of String, Object)
                DatiOp.Add("NT", NomeTabella)
                DatiOp.Add("NC", "")
                DatiOp.Add("gguid", rowSel("gguid"))
                DatiOp.Add("tipo", 20)
                DatiOp.Add("group", MMain.NT.TR("MOBILESCHEMA"))
                DatiOp.Add("desc", rowSel("schemename"))
                ListaOperazioni.Add(DatiOp)
            Next
            'Schemi
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_schemes WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "'")
            ' Tipo 21 for so_schemes rows. These share the MOBILESCHEMA group label with the
            ' previous block, so only tipo tells them apart.
            For Each rowSel As DataRow In TblAltriCampi.Rows
                Dim DatiOp As New Dictionary(Of String, Object)
                DatiOp.Add("NT", NomeTabella)
                DatiOp.Add("NC", "")
                DatiOp.Add("gguid", rowSel("gguid"))
                DatiOp.Add("tipo", 21)
                DatiOp.Add("group", MMain.NT.TR("MOBILESCHEMA"))
                DatiOp.Add("desc", rowSel("schemename"))
                ListaOperazioni.Add(DatiOp)
            Next

            'Stampanti
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_prints WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "'")
            ' Tipo 22 for prints, described by printname.
            For Each rowSel As DataRow In TblAltriCampi.Rows
                Dim DatiOp As New Dictionary(Of String, Object)

                DatiOp.Add("NT", NomeTabella)
                DatiOp.Add("NC", "")
                DatiOp.Add("gguid", rowSel("gguid"))
                DatiOp.Add("tipo", 22)
                DatiOp.Add("group", MMain.NT.TR("PRINTER"))
                DatiOp.Add("desc", rowSel("printname"))
                ListaOperazioni.Add(DatiOp)
            Next
            'Script
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_scripts WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "'")
            ' Tipo 23 for so_scripts rows, described by scriptname.
            For Each rowSel As DataRow In TblAltriCampi.Rows
                Dim DatiOp As New Dictionary(Of String, Object)

                DatiOp.Add("NT", NomeTabella)
                DatiOp.Add("NC", "")
                DatiOp.Add("gguid", rowSel("gguid"))
                DatiOp.Add("tipo", 23)
                DatiOp.Add("group", MMain.NT.TR("SCRIPT"))
                DatiOp.Add("desc", rowSel("scriptname"))
                ListaOperazioni.Add(DatiOp)
            Next

            'SriptsLuA
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_scriptslua WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "'")
            ' Tipo 24 for so_scriptslua rows. These share the SCRIPT group with tipo 23.
            For Each rowSel As DataRow In TblAltriCampi.Rows
                Dim DatiOp As New Dictionary(Of String, Object)
                DatiOp.Add("NT", NomeTabella)
                DatiOp.Add("NC", "")
                DatiOp.Add("gguid", rowSel("gguid"))
                DatiOp.Add("tipo", 24)
                DatiOp.Add("group", MMain.NT.TR("SCRIPT"))
                DatiOp.Add("desc", rowSel("scriptname"))
                ListaOperazioni.Add(DatiOp)
            Next
            'archivi
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_archives WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "'")
            ' Tipo 25 for archives, described by archivename.
            For Each rowSel As DataRow In TblAltriCampi.Rows
                Dim DatiOp As New Dictionary(Of String, Object)
                DatiOp.Add("NT", NomeTabella)
                DatiOp.Add("NC", "")
                DatiOp.Add("gguid", rowSel("gguid"))
                DatiOp.Add("tipo", 25)
                DatiOp.Add("group", MMain.NT.TR("ARCHIVE"))
                DatiOp.Add("desc", rowSel("archivename"))
                ListaOperazioni.Add(DatiOp)
            Next
            'Messaggi
            TblAltriCampi = Sistema.Tabella("SELECT * FROM so_mails WHERE tablename='" & If(NomeTabella, "").Replace("'", "''") & "'")
            ' Tipo 26 for mail templates, described by mailname.
            For Each rowSel As DataRow In TblAltriCampi.Rows
                Dim DatiOp As New Dictionary(Of String, Object)
                DatiOp.Add("NT", NomeTabella)
                DatiOp.Add("NC", "")
                DatiOp.Add("gguid", rowSel("gguid"))
                DatiOp.Add("tipo", 26)
                DatiOp.Add("group", MMain.NT.TR("TEMPLATEMAIL"))
                DatiOp.Add("desc", rowSel("mailname"))
                ListaOperazioni.Add(DatiOp)
            Next

        Catch ex As Exception
            ' Any exception, including a failed query, JSON parse or cast, ends in E249 with the
            ' exception message. Entries already added to ListaOperazioni stay there.
            errore.CodiceErrore = "E249"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        ' Reached only when nothing blocked deletion. In extract mode the list now holds every
        ' dependent object found.
        Return True
    End Function


#End Region


End Class
