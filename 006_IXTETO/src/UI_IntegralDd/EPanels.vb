Namespace UI_IntegralDd
    ''' <summary>
    ''' Flags for the panels a property design page shows; SubTypesMask covers every type group.
    ''' </summary>
    <Flags()> Friend Enum EPanels
        None = 0
        RowTypeBits = 1
        Visbility = 2
        Help = 4
        FreezeOnCommit = 8
        SubTypes_Simple = 16
        SubTypes_ExtraStorage = 32
        SubTypes_Calculation = 64
        SubTypes_Spin = 128
        SubTypesMask = SubTypes_Simple Or SubTypes_ExtraStorage Or SubTypes_Calculation Or SubTypes_Spin
    End Enum
End Namespace
Namespace UI_IntegralDd
    ''' <summary>
    ''' Which help text the property design page shows for the chosen type.
    ''' </summary>
    Friend Enum EWksFieldIds
        kidTable_CaptionValueFd = 948347333
    End Enum
    Friend Enum EHelpType
        None
        Str
        Float
        Int
        D8
        Duration
        Bool
        File
        DocText
        AggReference
        Enumeration
        Title
        Id
        Table
        RefList
        CompositeList
        SpinTable
        ViewCalc
        Calc
    End Enum
End Namespace
