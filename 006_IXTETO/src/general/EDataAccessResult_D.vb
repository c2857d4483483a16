' Data access outcome: OK (zero), Disconnected or GeneralError.
Imports IXTETO.general
Namespace general
    Friend Enum EDataAccessResult_D
        OK
        Disconnected
        GeneralError
    End Enum
End Namespace
