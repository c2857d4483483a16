' Relays a column sort change to subscribers by raising Event_SortChanged with this object as
' sender.
Namespace Datagrid
Friend Class CColEventRep
    Friend Event Event_SortChanged As EventType_ColEvents

    Friend Sub OnSortChanged(ByVal e As CEventArgs_ColEvents)
        RaiseEvent Event_SortChanged(Me, e)
    End Sub

End Class
End Namespace
