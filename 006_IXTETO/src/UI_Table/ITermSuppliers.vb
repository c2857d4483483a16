' Declares the element double-click delegate and three supplier interfaces. One yields a sub-list
' property definition, one a table term with a back-add flag, and one a term with its
' object-definition context and a validity flag.
Imports IXTETO.calc
Namespace UI_Table
    Friend Delegate Sub EventType_EiidDblClicked(ByVal sender As Object, ByVal e As CEventArgs_EiidDblClicked)

    Friend Interface ISubListSupplier
        ReadOnly Property p_pdSubList() As IXTETO.calc.IPropDef
    End Interface

    Friend Interface ITableTermSupplier
        ReadOnly Property p_termTable() As IXTETO.calc.CTerm
        ''' <summary>
        ''' Resolves the host IObj for a given row element.
        ''' </summary>
        Function GetHostObject(ByVal re As CRow_Element) As IXTETO.calc.IObj
        ReadOnly Property p_bAddBack() As Boolean
    End Interface

    Friend Interface ITermSuplier
        ReadOnly Property p_term() As IXTETO.calc.CTerm
        ReadOnly Property p_iobjContext() As IXTETO.calc.IObjDef
        ReadOnly Property p_bIsVallid() As Boolean
        ''' <summary>
        ''' The only read-write member of the three interfaces.
        ''' </summary>
        Property p_bBackAdder() As Boolean
    End Interface
End Namespace
