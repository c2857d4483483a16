Namespace UI_calc
    ''' <summary>
    ''' Which way the list wizard filters rows; None while no way is chosen.
    ''' </summary>
    Friend Enum EFilterType
        None
        All
        Preset
        Comparison
        Exp
    End Enum
End Namespace
