' Public delegate for link events, passing the host and a CEventArgs_OnLink.
Imports IXTETO.general
Namespace UI_Step
    Public Delegate Sub EventType_OnLink(ByVal host As Object, ByVal e As CEventArgs_OnLink)
End Namespace
