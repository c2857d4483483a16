' Flags-attribute bits for object definitions from &H2 to &H200; &H1 is unused, and IsReadOnly
' aliases OnlyRead.
Namespace calc
    <System.FlagsAttribute()> _
    Friend Enum EObjDefFlags
        None = &H0
        OnlyRead = &H2
        Hidden = &H4
        NotBindableToGridColumn = &H8
        IsInvallid = &H10
        OverrideHiddenForParent = &H20
        NotBindabletoPage = &H40
        Enumeration = &H80
        PropMevesReadOnly = &H100
        HasNoGhost = &H200
        IsReadOnly = OnlyRead
    End Enum
End Namespace
