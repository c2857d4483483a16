Namespace calc
    ''' <summary>
    ''' An object (row) definition the calculator resolves against: its id, name, flags, ghost
    ''' and property definitions, looked up by id or by name.
    ''' </summary>
    Interface IObjDef
        ReadOnly Property p_id() As Int64
        ReadOnly Property p_sName() As String
        ReadOnly Property p_Flags() As EObjDefFlags
        ReadOnly Property p_odGhost() As IObjDef
        Default ReadOnly Property p_Prop(ByVal id As Int32) As IPropDef
        Default ReadOnly Property p_Prop(ByVal sName As String) As IPropDef
        ReadOnly Property p_zPropDefs() As Collection
    End Interface
End Namespace
