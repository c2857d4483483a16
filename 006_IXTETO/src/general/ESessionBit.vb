' Session points: AfterOpen (zero) and BeforeClose.
Namespace general
    Public Enum ESessionBit
        AfterOpen
        BeforeClose
    End Enum
End Namespace
