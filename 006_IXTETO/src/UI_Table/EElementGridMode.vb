' Element grid visibility: Hidden (the zero default) or Showing.
Namespace UI_Table
    Friend Enum EElementGridMode
        Hidden
        Showing
    End Enum
End Namespace
