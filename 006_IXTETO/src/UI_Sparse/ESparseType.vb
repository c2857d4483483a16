' Serializable choice between the Eiid (zero) and Pd sparse kinds.
Imports IXTETO.general
Namespace UI_Sparse
    <Serializable()> _
    Friend Enum ESparseType
        Eiid
        Pd
    End Enum
End Namespace
