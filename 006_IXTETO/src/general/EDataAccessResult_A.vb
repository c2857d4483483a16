' Data access outcome: OK (zero), DisconnectableError or GeneralError.
Imports IXTETO.general
Namespace general
    Friend Enum EDataAccessResult_A
        OK
        DisconnectableError
        GeneralError
    End Enum
End Namespace
