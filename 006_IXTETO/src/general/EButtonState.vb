' Button look: Flat (the zero default), Proud or Sunk.
Namespace general
    Friend Enum EButtonState
        Flat
        Proud
        Sunk
    End Enum
End Namespace
