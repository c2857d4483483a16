Namespace UI_Page
    ''' <summary>
    ''' Mirrors EXOrigin: edge, margin, middle, margin, edge.
    ''' </summary>
    Enum EYOrigin
        Top
        TopMargin
        Middle
        BottomMargin
        Bottom
    End Enum
End Namespace
