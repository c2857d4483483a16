' Yes/No switch in the help namespace; Yes is 0, so an unset value reads Yes.
Namespace UI_Help
    Friend Enum EWithDontShow
        Yes
        No
    End Enum
End Namespace
