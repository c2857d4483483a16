' Outcome of a cancelable action: OK (zero), Failed or CanelledByUser.
Imports IXTETO.general

Namespace general
    Friend Enum ECancelableResult
        OK
        Failed
        CanelledByUser
    End Enum
End Namespace
