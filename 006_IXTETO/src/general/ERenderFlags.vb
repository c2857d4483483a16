' Render bits Selected (&H2) and Inactive (&H4); no member is zero or &H1.
Namespace general
    Friend Enum ERenderFlags
        Selected = &H2
        Inactive = &H4
    End Enum
End Namespace
