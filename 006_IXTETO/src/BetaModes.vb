'These modes are used by the objects found in the session in progress in relation to the other objects
Public Enum ERunningRights
    None
    Full            'Feature is fully enabled
    Evaluation      'Feature is in demo mode
End Enum
'These modes are used by the server to store and represent the sessions current possible running mode
Public Enum EActivationType
    ''' <summary>
    ''' Evaluation and Full are in the opposite order from ERunningRights (Full is 2 here, 1
    ''' there), so convert by name, not by casting.
    ''' </summary>
    None
    Evaluation      'Feature is in demo mode
    Full            'Feature is fully enabled
End Enum

Public Enum EDisplayMode
    List
    Page
    All
End Enum
