' Text alignment: Left (the zero default) or Right.
Imports IXTETO.general
Namespace general
    Friend Enum ETextAllign
        Left
        Right
    End Enum
End Namespace
