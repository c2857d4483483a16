' Selection mode: [Single] (the zero default) or Multiple.
Namespace general
    Enum ESelectionMode
        [Single]
        Multiple
    End Enum

End Namespace
