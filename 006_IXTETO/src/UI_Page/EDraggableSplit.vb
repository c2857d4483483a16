' Which split can be dragged; None is 2, not 0, so an unset value means Name.
Namespace UI_Page
    Friend Enum EDraggableSplit
        Name
        Hint
        None
    End Enum
End Namespace
