' Mouse press state: None (zero), DownOn or DownOff.
Namespace general
    Friend Enum EMousePressState
        None
        DownOn
        DownOff
    End Enum
End Namespace
