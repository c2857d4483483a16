' Event data carrying the location id whose locations changed, stored as given.
Namespace Store
Friend Class CEVentArgs_LocationsChanged
    Inherits EventArgs
    Friend m_locId As UI_Shortcuts.CLocID
    Public Sub New(ByVal locId As UI_Shortcuts.CLocID)
        MyBase.New()
        Me.m_locId = locId
    End Sub
End Class
End Namespace
