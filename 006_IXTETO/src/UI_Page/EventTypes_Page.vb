' Delegate signatures for page events, for in-situ edits, paragraph notices and value changes,
' each taking a sender and a typed argument object.
Imports IXTETO.general
Namespace UI_Page
    Friend Delegate Sub EventType_InSituEditEvent(ByVal sender As Object, ByVal e As CEventArgs_InsituEdit)
    Friend Delegate Sub EventType_Para(ByVal sender As Object, ByVal e As CEventArgs_Para)
    Friend Delegate Sub ValueChanged(ByVal sender As Object, ByVal e As CEventArgs_ValueChanged)
End Namespace
