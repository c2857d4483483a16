' General result: OK (zero), Failed, Desconnected or NoReadSession.
Namespace general
    Friend Enum ERes
        OK
        Failed
        Desconnected
        NoReadSession
    End Enum
End Namespace
