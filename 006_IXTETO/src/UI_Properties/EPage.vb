' Two page selectors, One (the zero default) and Two.
Imports IXTETO.general

Namespace UI_Properties
    Enum EPage
        One
        Two
    End Enum
End Namespace
