' Part to print: Left (the zero default), Right or None (2).
Namespace UI_Tabbed
    Friend Enum EPrintPart
        Left
        Right
        None
    End Enum
End Namespace
