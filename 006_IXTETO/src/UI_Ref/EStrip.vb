' Yes/No stripping switch; Yes is 0, so an unset value means Yes.
Imports IXTETO.general
Namespace UI_Ref
    Friend Enum EStrip
        Yes
        No
    End Enum

End Namespace
