' Picture alignment: Left (the zero default) or Middle.
Namespace UI_Step
    Public Enum EPicAlign
        Left
        Middle
    End Enum
End Namespace
