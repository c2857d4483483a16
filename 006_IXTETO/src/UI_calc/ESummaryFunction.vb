' Summary functions, None at zero; unlike EColSummaryType, it has Count.
Imports IXTETO.general
Namespace UI_calc
    Friend Enum ESummaryFunction
        None
        Sum
        Mean
        Median
        Highest
        Lowest
        Rms
        Count
    End Enum
End Namespace
