' Yes/No user-warning switch; Yes is 0, so an unset value means Yes.
Namespace UI_IntegralDd

    Friend Enum EWithUserWarning
        Yes
        No
    End Enum
End Namespace
