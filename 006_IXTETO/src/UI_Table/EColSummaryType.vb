' Serializable column-summary kinds numbered from 1, so a zero value matches no member.
Imports IXTETO.general
Namespace UI_Table
    <Serializable()> _
    Friend Enum EColSummaryType
        Total = 1
        Mean = 2
        Highest = 3
        Lowest = 4
        RootMeanSquare = 5
        Median = 6
    End Enum
End Namespace
