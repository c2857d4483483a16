' Event data for column events; it carries the column passed to its constructor.
Namespace Datagrid
Partial Friend Class CEventArgs_ColEvents
    Inherits EventArgs
    Sub New(ByVal col As CColumn)
        m_col = col
    End Sub
End Class
End Namespace
