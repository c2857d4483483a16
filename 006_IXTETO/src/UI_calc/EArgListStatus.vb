' Argument list completeness: Complete (zero default) or Incomplete.
Imports IXTETO.general
Namespace UI_calc
    Enum EArgListStatus
        Complete
        Incomplete
    End Enum
End Namespace
