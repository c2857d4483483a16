' Vertical reference points, Top (0) through Bottom_3 (5), with no None member.
Namespace UI_Page
    Enum EYOrigin
        Top
        TopMargin
        Middle
        BottomMargin
        Bottom
        Bottom_3
    End Enum
End Namespace
