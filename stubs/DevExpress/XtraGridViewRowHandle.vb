' Stand-in for DevExpress (DevExpress.XtraGrid.Views.Grid): part of the DevExpress stand-in, written from the
' project's calls. Members the project's grid control (CTabella) calls that the grid stand-in lacks.

Namespace DevExpress.XtraGrid.Views.Grid

    Partial Public Class GridView
        ''' <summary>The handle of the shown row holding the data source's row at this index, or InvalidRowHandle.</summary>
        Public Function GetRowHandle(dataSourceIndex As Integer) As Integer
            If _Tabella Is Nothing OrElse dataSourceIndex < 0 OrElse dataSourceIndex >= _Tabella.Rows.Count Then Return GridControl.InvalidRowHandle
            Return GetRowHandleOf(_Tabella.Rows(dataSourceIndex))
        End Function
    End Class

End Namespace
