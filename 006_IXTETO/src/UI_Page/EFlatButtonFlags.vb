Namespace UI_Page
    ''' <summary>
    ''' NoBackGround: the button leaves its background unpainted.
    ''' </summary>
    Friend Enum EFlatButtonFlags
        None = 0
        NoBackGround = 1
    End Enum
End Namespace
