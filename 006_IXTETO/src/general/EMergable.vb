' Two selector enums naming operations on mergeable composite targets and their sub-items, from
' name or id matching to SetName and BringUpToDate.
Namespace general
    Friend Enum EMergableCompositeTarget_f
        GetNameMatchSub
        GetIdMatchSub
        MakeNewEmpty
        MakeListOfNames
        AddNew
    End Enum
    Friend Enum EMergableSub_f
        GetCreationContextOne
        GetCreationContextTwo
        p_sTypeName
        p_sName
        p_id
        IsValidMatch
        GetListOfSubMergables
        SetName
        BringUpToDate
    End Enum
End Namespace
