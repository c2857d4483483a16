' Yes/No on including column summaries; Yes is the zero default.
Imports IXTETO.general
Namespace UI_Table
    Friend Enum EIncColSummaries
        Yes
        No
    End Enum
End Namespace
