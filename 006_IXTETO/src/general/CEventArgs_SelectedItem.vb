' Event data holding one selected item, which is also stored alone in a Collection.
Namespace general
Class CEventArgs_SelectedItem

    Friend m_SelectedItem As Object
    Friend m_zList As New Collection

    Sub New(ByVal SelectedItem As Object)
        m_SelectedItem = SelectedItem
        m_zList.Add(m_SelectedItem)
    End Sub

End Class
End Namespace
