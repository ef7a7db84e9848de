' Stand-in for DevExpress (DevExpress.Data): part of the DevExpress stand-in, written from the project's calls.
' The grid's column sort order and the pivot grid's summary kinds.

Namespace DevExpress.Data
    Public Enum ColumnSortOrder
        None = 0
        Ascending = 1
        Descending = 2
    End Enum
End Namespace

Namespace DevExpress.Data.PivotGrid
    Public Enum PivotSummaryType
        Count = 0
        Sum = 1
        Min = 2
        Max = 3
        Average = 4
    End Enum
End Namespace
