' Built-in calc function identifiers in 70 sequential members: time units, list summaries,
' trigonometry, general maths, logic and list tests, text and number formatting, string handling
' and date parts.
Imports IXTETO.general
Namespace calc
    Friend Enum EFunctionType
        Days
        Hours
        Minutes
        Nott
        Seconds
        Weeks
        Mean
        ListHighest
        ListLowest
        Median
        RootMeanSquare
        Total
        ListCount
        Filter
        Member
        Sin
        Cos
        Tan
        ASin
        ACos
        ATan
        Sinh
        Cosh
        Tanh
        ASinh
        ACosh
        ATanh
        ATan2
        Abs
        Degrees
        Radians
        Exp
        Factorial
        RoundUp
        RoundDown
        Int
        Ln
        Log
        Log10
        Modulus
        Sign
        IsPositive
        Sqrt
        Now
        Truncate
        Iff
        Unique
        Contains
        LowestMember
        HighestMember
        FormatNumber
        FormatDateTime
        FormatDuration
        FormatFlag
        ToText
        Left
        Right
        Mid
        TexLen
        ToUpper
        ToLower
        WeekDay
        [Date]
        Month
        Year
        MonthDay
        PairHighest
        PairLowest
        Sort
        ''' <summary>
        ''' None is 69; a zero-initialised value reads Days, not None.
        ''' </summary>
        None
    End Enum
End Namespace
