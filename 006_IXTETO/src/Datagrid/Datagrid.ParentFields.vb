Namespace Datagrid
    Partial Friend MustInherit Class CItem
        ''' <summary>
        ''' Column reference kept on each item; CItem_Old carries the same field.
        ''' </summary>
        Friend m_colParent As CColumn
    End Class

    Partial Friend Class CItem_Old
        Friend m_colParent As CColumn
    End Class

    Partial Friend Class CRow
        ''' <summary>
        ''' Rows reference a WGrid, as the drag-select and drag-resize data below also do.
        ''' </summary>
        Friend m_gridParent As WGrid
    End Class

    Partial Friend Class CDragSelectData
        Friend m_mpParent As WGrid
    End Class

    Partial Friend Class CColDragResizeDataObject
        ''' <summary>
        ''' Column drag-resize data keeps both a grid and a column, while the row drag-resize data
        ''' keeps only the grid.
        ''' </summary>
        Friend m_mpParent As WGrid
        Friend m_col As CColumn
    End Class

    Partial Friend Class CRowDragResizeDataObject
        Friend m_mpParent As WGrid
    End Class

    Partial Friend Class CEventArgs_ColEvents
        Friend m_col As CColumn
    End Class

    Partial Friend Class CEventArgs_LinkRequested
        Friend m_col As CColumn
    End Class

    Partial Friend Class CEventArgs_ColFilter
        Friend m_Filter As WComboBox_DropDownFilter
    End Class

    Partial Friend Class CFilterTermSupplier_CustomComparison
        ''' <summary>
        ''' This is the only Private field here, so only code inside
        ''' CFilterTermSupplier_CustomComparison can reach it.
        ''' </summary>
        Private m_dgParent As CDataGrid
    End Class
End Namespace
