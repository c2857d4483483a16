' Help-location anchoring choices; the values run 0, 1, 2 rather than separate bits.
Imports IXTETO.general
Namespace UI_Help
    Friend Enum EPosFlags 'for help locations
        None
        AnchorToRight
        AnchorToBottom
    End Enum
End Namespace
