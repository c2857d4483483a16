' Paragraph layout flags; the single bit &H1 marks column splits as visible.
Namespace UI_Page
    Friend Enum EParaLayoutFlags
        None = &H0
        ColSplitsVisible = &H1
    End Enum
End Namespace
