' Two display states, Minimized (the zero default) and MAximized.
Namespace UI_Page
    Friend Enum EMinimizedState
        Minimized
        MAximized
    End Enum
End Namespace
