Namespace Element
    ''' <summary>
    ''' Fixed property ids, above the random ids user fields get and following Id (123000000) and
    ''' ParentList (123000001).
    ''' </summary>
    Friend Enum EPredefinedPropertyIDs
        ObjSource = 123000002
        TitleKey = 123000003
        RefStr = 123000004
        UniqueStamp = 123000005
        LocalSiblings = 123000006
    End Enum
End Namespace
