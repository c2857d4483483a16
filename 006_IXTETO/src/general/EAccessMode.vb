' Access level: AccessReadOnly (zero default) or AccessReadWrite.
Imports IXTETO.general
Namespace general
    Friend Enum EAccessMode
        AccessReadOnly
        AccessReadWrite
    End Enum
End Namespace
