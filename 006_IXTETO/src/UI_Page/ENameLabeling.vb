' Name labelling: None (zero default), SpacedLabel or Label.
Namespace UI_Page
    Friend Enum ENameLabeling
        None
        SpacedLabel
        Label
    End Enum
End Namespace
