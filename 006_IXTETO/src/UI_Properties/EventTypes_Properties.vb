' Delegate signatures for button clicks that carry a button name and for property requests.
Namespace UI_Properties
    Friend Delegate Sub EventType_BtnClick(ByVal sender As Object, ByVal e As CEventArgs_BtnName)
    Friend Delegate Sub EventType_PropertiesRequested(ByVal sender As Object, ByVal e As CEventArgs_PropertiesRequested)
End Namespace
