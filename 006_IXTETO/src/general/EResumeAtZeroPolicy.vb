' When to resume at zero: Allways (the default), Never or IfMissed.
Namespace general
    Friend Enum EResumeAtZeroPolicy
        Allways
        Never
        IfMissed
    End Enum
End Namespace
