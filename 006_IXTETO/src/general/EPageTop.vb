' Yes/No page-top switch; Yes is zero.
Imports IXTETO.general
Namespace general
    Friend Enum EPageTop
        Yes
        No
    End Enum
End Namespace
