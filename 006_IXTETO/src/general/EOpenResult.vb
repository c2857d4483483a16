' Open results; ETryOpenResult inserts NoReadableSession and Invallid, so only OK (0) and
' Disconnected (3) share numbers and the two enums should be matched by name, not by integer cast.
Imports IXTETO.general
Namespace general
    Public Enum EOpenResult
        OK
        GeneralFailure
        CancelledByUser
        Disconnected
    End Enum
    Enum ETryOpenResult
        OK
        NoReadableSession
        GeneralFailure
        Disconnected
        Invallid
        CancelledByUser
    End Enum

End Namespace
