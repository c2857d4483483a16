' Popup style: Extender (the zero default) or SubOnly.
Namespace general
    Enum EPopupStyle
        Extender
        SubOnly
    End Enum
End Namespace
