' List summary kinds: Mean (zero default), Total, StandardDeviation, RootMeanSquared, Highest and
' Lowest.
Namespace calc.functions
    Enum EListSummaryType
        Mean
        Total
        StandardDeviation
        RootMeanSquared
        Highest
        Lowest
    End Enum
End Namespace
