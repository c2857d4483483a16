' Formatter layout: SingleLine (the zero default) or MultiLine.
Namespace general
    Friend Enum EFormatterSize
        SingleLine
        MultiLine
    End Enum
End Namespace
