' Yes/No switch; Yes is 0, so an unset value means Yes.
Namespace UI_Table
    Enum EApparant
        Yes
        No
    End Enum
End Namespace
