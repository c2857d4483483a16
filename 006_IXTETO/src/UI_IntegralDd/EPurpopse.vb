' Two purposes, Colomn (the zero default) and Page.
Imports IXTETO.general
Namespace UI_IntegralDd
    Enum EPurpopse
        Colomn
        Page
    End Enum
End Namespace
