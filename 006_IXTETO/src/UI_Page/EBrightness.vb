' Two brightness levels, Dimn (the zero default) and Bright.
Imports IXTETO.general
Namespace UI_Page
    Friend Enum EBrightness
        Dimn
        Bright
    End Enum
End Namespace
