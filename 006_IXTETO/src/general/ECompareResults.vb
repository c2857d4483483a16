' Comparison outcome with GreaterThan as 0, unlike CompareTo's negative, zero or positive
' convention.
Imports IXTETO.general
Namespace general
    Friend Enum ECompareResults
        GreaterThan
        EqualTo
        LessThan
    End Enum
End Namespace
