Imports IXTETO.general
Namespace general
    ''' <summary>
    ''' AsPerUserPolicy is 0, so an unset value follows the user policy.
    ''' </summary>
    Friend Enum ERecalculateInstruction
        AsPerUserPolicy
        Yes_OverridingUserPolicy
        No_OverridingUserPolicy
        Refresh 'recalcs to a hard state and then rebinds too
    End Enum

End Namespace
