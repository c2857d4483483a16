Namespace UI_calc
    ''' <summary>
    ''' Whether a WValue edits a typed expression (NonFunc) or a function call (Func).
    ''' </summary>
    Friend Enum EValueMode
        NonFunc
        Func
    End Enum
End Namespace
