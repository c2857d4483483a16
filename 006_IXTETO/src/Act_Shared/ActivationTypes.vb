' Declares outcome codes for activation and deactivation requests, each list bracketed by None and
' Max.
Namespace Act_Shared
    Public Enum EActivationResult
        None
        ServerNotFound
        Activated
        ActivationFailed
        Max
    End Enum
    Public Enum EDeActivationResult
        None
        ServerNotFound
        DeActivated
        DeActivationFailed
        Max
    End Enum
End Namespace
