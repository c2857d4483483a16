' Properties page layout: Table (zero default) or individual Controls.
Namespace UI_Properties
    Friend Enum EPageStyle
        Table
        Controls
    End Enum
End Namespace
