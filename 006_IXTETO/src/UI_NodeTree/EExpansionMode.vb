' Serializable choice between single-path (zero) and multiple-path tree expansion.
Namespace UI_NodeTree
    <Serializable()> _
    Enum EExpansionMode
        SinglePath
        MultiplePath
    End Enum
End Namespace
