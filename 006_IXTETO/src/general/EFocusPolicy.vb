' Whether a control TakesFocus (the zero default) or DoesNotTakeFocus.
Imports IXTETO.general
Namespace general
    Enum EFocusPolicy
        TakesFocus
        DoesNotTakeFocus
    End Enum

End Namespace
