' On error, ThrowError (the zero default) or SupplyDefault.
Imports IXTETO.general
Namespace general
    Friend Enum EErrorResponse
        ThrowError
        SupplyDefault
    End Enum
End Namespace
