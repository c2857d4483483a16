' Declares the enums the reports code uses for globality, sheet enabling, sub types, type-manager
' creation, and the scope, source and kind of a view.
Namespace Reports

#Region "General Enums"

    Friend Enum EGlobality
        [Global]
        Local
        Ambiguous
    End Enum
    Friend Enum ESheetEnabled
        Yes
        No
    End Enum
    Friend Enum ESubType
        Calculation
        Bound
    End Enum
    Friend Enum ETypeMagangerEnsurance
        Create
        None
    End Enum
    Friend Enum EViewScope
        [Global]
        Local
    End Enum
    Friend Enum EViewSource
        InstanceField
        ListField
    End Enum
    Friend Enum EViewType
        Instance
        List
        Message
        Disconnected
        Tablet
        Help
        None
        Grid
        Tabs
    End Enum

#End Region

End Namespace
