' Location node kinds, None plus location and container variants for local, global and scratch,
' and the scratch-request event delegate.
Imports IXTETO.general
Namespace UI_Shortcuts
    Friend Enum ELocationNodeType
        None
        LocalLocation
        GlobalLocation
        ScratchLocation
        LocalContainer
        GloablContainer
        ScratchContainer
    End Enum

    Friend Delegate Sub EventType_ScratchRequest(ByVal sender As Object, ByVal e As CEventArgs_ScratchRequest)
End Namespace
