' Calculation kinds: OpCalc (zero), CalcList, Term and None (3).
Namespace calc
    Friend Enum ECalcType
        OpCalc
        CalcList
        Term
        None
    End Enum
End Namespace
