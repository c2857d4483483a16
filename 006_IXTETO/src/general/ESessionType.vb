' Session kind: REad (the zero default) or Write.
Namespace general
    Public Enum ESessionType
        REad
        Write
    End Enum
End Namespace
