Namespace Element
    ''' <summary>
    ''' Stored field types, as CFieldDef.m_pt holds them: the same numbers as calc.EDataType.
    ''' </summary>
    Friend Enum PType As Short
        Str4000 = &H4
        [Enum] = &H20
        rdRelObjPtr = &H80
    End Enum
End Namespace
