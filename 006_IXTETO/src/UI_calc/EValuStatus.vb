' Value load status: Empty (the zero default), Loaded or LoadedWithError.
Imports IXTETO.general
Namespace UI_calc
    Enum EValuStatus
        Empty
        Loaded
        LoadedWithError
    End Enum
End Namespace
