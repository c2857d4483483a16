' Field resolution outcomes and error responses, plus the one-line Yes/No EGhost, whose No is
' IEnv.GetObjDef's default.
Namespace calc
    Friend Enum EFieldRes
        Bad
        List
        GoodObj
    End Enum
    Friend Enum EFieldDefErrorResponse
        ThrowTermResolutionEx
        None
    End Enum
    Enum EGhost : Yes : No : End Enum
End Namespace
