' Where a node goes: sorted into natural order (zero default) or appended at the end.
Namespace UI_NodeTree
    Friend Enum EAddMode
        SortedToNaturalOrder
        AtEnd
    End Enum
End Namespace
