Namespace UI_Ref
    ''' <summary>
    ''' Image index passed when a command has no icon.
    ''' </summary>
    Friend Enum ECommandIDFlags
        CIDF_Nothing = -1
    End Enum
End Namespace
