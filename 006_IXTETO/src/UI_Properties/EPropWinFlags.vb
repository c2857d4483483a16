' Combinable Flags-attribute options for a properties window, one bit each from &H1 to &H40; no
' member is zero.
Namespace UI_Properties
    <Flags()> _
    Friend Enum EPropWinFlags
        AutoUpdateTarget = &H1
        TableStyle = &H2
        HideTitle = &H4
        ContinuousWholeObjectCheck = &H8
        ObjectCreationMode = &H10
        Resizable = &H20
        ElemStyle = &H40
    End Enum
End Namespace
