' Button press and hover combinations plus Toggled; UnpressedOff is zero.
Namespace general
    Friend Enum EButtonPressOverState
        UnpressedOff
        UnpressedOver
        PressedOff
        PressedOver
        Toggled
    End Enum
End Namespace
