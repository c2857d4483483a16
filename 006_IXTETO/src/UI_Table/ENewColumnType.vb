' Kind of new column: Bound (the zero default) or Calc.
Namespace UI_Table
    Friend Enum ENewColumnType
        Bound
        Calc
    End Enum
End Namespace
