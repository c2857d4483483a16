' State of a paragraph property; Empty is 3, so an unset value reads Ambiguous.
Namespace UI_Properties
    Friend Enum EParaPropState
        Ambiguous
        Explicit
        Invalid
        Empty
    End Enum
End Namespace
