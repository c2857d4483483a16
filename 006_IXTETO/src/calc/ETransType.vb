' Transaction kinds: Resolution (zero), MarkingNonGarbage, GetField and VerifyParent.
Namespace calc
    Friend Enum ETransType
        Resolution
        MarkingNonGarbage
        GetField
        VerifyParent
    End Enum
End Namespace
