' Value representation: Obj (the zero default) or Str.
Imports IXTETO.general
Namespace UI_Table
    Friend Enum EValueTypes
        Obj
        Str
    End Enum
End Namespace
