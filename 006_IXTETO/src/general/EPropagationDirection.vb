' Propagation direction: Left (the zero default) or Right.
Namespace general
    Friend Enum EPropagationDirection
        Left
        Right
    End Enum
End Namespace
