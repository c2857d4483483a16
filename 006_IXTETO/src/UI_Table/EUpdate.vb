' Update scope, where CalcAndBind = Calc Or Bind = 1 Or 2 = 3; All and CalcsAndContent alias 3,
' Values aliases 1 and ValueSeperators aliases 2.
Imports IXTETO.general

Namespace UI_Table
    Enum EUpdate
        None
        Calc
        Bind
        CalcAndBind = Calc Or Bind
        All = CalcAndBind
        CalcsAndContent = CalcAndBind
        Values = Calc
        ValueSeperators = Bind
    End Enum

End Namespace
