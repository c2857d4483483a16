' Horizontal reference points for positioning; None is 5, so an unset value means Left.
Namespace UI_Page
    Enum EXOrigin
        Left
        LeftMargin
        Middle
        RightMargin
        Right
        None
        Right_3
    End Enum
End Namespace
