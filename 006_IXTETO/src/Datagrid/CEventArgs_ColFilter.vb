' Pairs a drop-down filter control with an optional filter term supplier; the second constructor
' chains to the first, so the filter is stored by either constructor.
Namespace Datagrid

    Partial Friend Class CEventArgs_ColFilter
        Friend m_zMenuEntries As Collection
        Friend m_fts As CFilterTermSupplier

        Public Sub New(ByVal Filter As WComboBox_DropDownFilter)
            m_Filter = Filter
        End Sub

        Public Sub New(ByVal Filter As WComboBox_DropDownFilter, ByVal fts As CFilterTermSupplier)
            Me.New(Filter)
            m_fts = fts
        End Sub

    End Class

End Namespace
