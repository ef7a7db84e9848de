' Stand-in for DevExpress (DevExpress.XtraPivotGrid): part of the DevExpress stand-in, written from the project's calls.
' A PivotGridControl groups the rows of its DataSource by the values of its row-area and column-area fields and
' shows, in a plain DataGridView, each data-area field's summary (sum, count, average, min, max) per group, with
' grand totals.
Imports System.ComponentModel
Imports DevExpress.Data.PivotGrid

Namespace DevExpress.XtraPivotGrid

    Public Enum PivotArea
        RowArea = 0
        ColumnArea = 1
        FilterArea = 2
        DataArea = 3
    End Enum

    Public Class PivotGridField
        Public Sub New()
        End Sub
        Public Sub New(fieldName As String, area As PivotArea)
            Me.FieldName = fieldName : Me.Area = area
        End Sub
        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public Property Name As String = ""
        Public Property Area As PivotArea = PivotArea.FilterArea
        Public Property AreaIndex As Integer
        Public Property Visible As Boolean = True
        Public Property SummaryType As PivotSummaryType = PivotSummaryType.Sum
        Public ReadOnly Property CellFormat As New DevExpress.Utils.FormatInfo
        Public ReadOnly Property ValueFormat As New DevExpress.Utils.FormatInfo
        Friend ReadOnly Property Titolo As String
            Get
                Return If(Caption <> "", Caption, FieldName)
            End Get
        End Property
    End Class

    Public Class PivotGridFieldCollection
        Inherits ObjectModel.Collection(Of PivotGridField)
        Public Overloads Function Add(fieldName As String, area As PivotArea) As PivotGridField
            Dim f As New PivotGridField(fieldName, area) With {.AreaIndex = Items.Where(Function(k) k.Area = area).Count}
            Add(f)
            Return f
        End Function
        Public Sub AddRange(fields As PivotGridField())
            For Each f In fields
                Add(f)
            Next
        End Sub
        Default Public Overloads ReadOnly Property Item(fieldName As String) As PivotGridField
            Get
                Return Items.FirstOrDefault(Function(f) f.FieldName = fieldName OrElse f.Name = fieldName)
            End Get
        End Property
    End Class

    Public Class PivotGridControl
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly _Dgv As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .BackgroundColor = Color.White}
        Private _DataSource As Object, _Sospeso As Integer

        Public Sub New()
            Controls.Add(_Dgv)
        End Sub

        Public ReadOnly Property Fields As New PivotGridFieldCollection

        Public Property DataSource As Object
            Get
                Return _DataSource
            End Get
            Set(value As Object)
                _DataSource = value : RefreshData()
            End Set
        End Property

        Public Sub BeginUpdate()
            _Sospeso += 1
        End Sub

        Public Sub EndUpdate()
            If _Sospeso > 0 Then _Sospeso -= 1
            If _Sospeso = 0 Then RefreshData()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub

        Private Function Area(a As PivotArea) As List(Of PivotGridField)
            Return Fields.Where(Function(f) f.Visible AndAlso f.Area = a).OrderBy(Function(f) f.AreaIndex).ToList
        End Function

        Private Shared Function Chiave(r As DataRow, campi As List(Of PivotGridField)) As String
            Return String.Join(" | ", campi.Select(Function(f) If(r.Table.Columns.Contains(f.FieldName), f.ValueFormat.GetDisplayText(r(f.FieldName)), "")))
        End Function

        ''' <summary>The summary of a data field over some rows.</summary>
        Private Shared Function Riassunto(righe As IEnumerable(Of DataRow), f As PivotGridField) As Object
            If f.SummaryType = PivotSummaryType.Count Then Return righe.Count
            Dim v = righe.Where(Function(r) r.Table.Columns.Contains(f.FieldName) AndAlso Not IsDBNull(r(f.FieldName))).Select(Function(r) Convert.ToDouble(r(f.FieldName))).ToList
            If v.Count = 0 Then Return Nothing
            Select Case f.SummaryType
                Case PivotSummaryType.Average : Return v.Average
                Case PivotSummaryType.Min : Return v.Min
                Case PivotSummaryType.Max : Return v.Max
            End Select
            ' Any summary type not handled above falls back to the sum in this stub, whereas
            ' DevExpress computes the others itself, such as StdDev and Var.
            Return v.Sum
        End Function

        ''' <summary>Recomputes the table: one line per row-area group, one column per column-area group and data field.</summary>
        Public Sub RefreshData()
            If _Sospeso > 0 Then Return
            _Dgv.DataSource = Nothing
            ' Only a DataTable or a DataView is read here, and any other DataSource leaves the
            ' grid empty, whereas DevExpress also binds lists and other IList data sources.
            Dim t = If(TypeOf _DataSource Is DataView, CType(_DataSource, DataView).ToTable, TryCast(_DataSource, DataTable))
            If t Is Nothing Then Return
            Dim righe = t.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).ToList
            Dim campiRiga = Area(PivotArea.RowArea), campiColonna = Area(PivotArea.ColumnArea), dati = Area(PivotArea.DataArea)
            If dati.Count = 0 Then Return
            ' Groups are ordered by their display text, so for example "10" sorts before "9".
            ' DevExpress sorts field values by the values themselves by default.
            Dim gruppiColonna = righe.Select(Function(r) Chiave(r, campiColonna)).Distinct.OrderBy(Function(k) k).ToList
            If campiColonna.Count = 0 Then gruppiColonna = New List(Of String) From {""}
            Dim risultato As New DataTable
            risultato.Columns.Add(String.Join(" | ", campiRiga.Select(Function(f) f.Titolo)))
            For Each g In gruppiColonna
                For Each d In dati
                    risultato.Columns.Add(If(g = "", d.Titolo, g & " - " & d.Titolo), GetType(String))
                Next
            Next
            If campiColonna.Count > 0 Then
                For Each d In dati
                    risultato.Columns.Add("Grand Total - " & d.Titolo, GetType(String))
                Next
            End If
            Dim aggiungi = Sub(titolo As String, gruppo As List(Of DataRow))
                               Dim valori As New List(Of Object) From {titolo}
                               For Each g In gruppiColonna
                                   Dim sotto = If(campiColonna.Count = 0, gruppo, gruppo.Where(Function(r) Chiave(r, campiColonna) = g).ToList)
                                   For Each d In dati
                                       valori.Add(d.CellFormat.GetDisplayText(Riassunto(sotto, d)))
                                   Next
                               Next
                               If campiColonna.Count > 0 Then
                                   For Each d In dati
                                       valori.Add(d.CellFormat.GetDisplayText(Riassunto(gruppo, d)))
                                   Next
                               End If
                               risultato.Rows.Add(valori.ToArray)
                           End Sub
            If campiRiga.Count > 0 Then
                For Each g In righe.GroupBy(Function(r) Chiave(r, campiRiga)).OrderBy(Function(k) k.Key)
                    aggiungi(g.Key, g.ToList)
                Next
            End If
            aggiungi("Grand Total", righe)
            _Dgv.DataSource = risultato
        End Sub
    End Class

End Namespace
