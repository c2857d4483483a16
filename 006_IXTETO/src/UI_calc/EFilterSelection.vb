' Filter choice: All (zero), Filtered or an [Error] marker.
Imports IXTETO.general
Namespace UI_calc
    Enum EFilterSelection
        All
        Filtered
        [Error]
    End Enum
End Namespace
