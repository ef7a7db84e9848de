' Stand-in for DevExpress (DevExpress.Data): part of the DevExpress stand-in, written from the project's calls.
' Declared by part 2 (grids, pivot grid): the grid's column sort order and the pivot grid's summary kinds.
' The project's files never name them, so part 1 (which owns DevExpress.Data) has no reason to write them.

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
