' Text-matching rule bits from &H1 to &H10, combinable with Or; none is zero.
Imports IXTETO.general
Namespace general
    Enum EComparisonRules
        none = &H0
        WildCard = &H1
        RegularExp = &H2
        CaseSensitive = &H4
        WholeCell = &H8
        Trim = &H10
    End Enum
End Namespace
