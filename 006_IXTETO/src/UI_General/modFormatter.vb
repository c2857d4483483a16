' Builds display formatters. One function turns an element reference into its title, optionally
' wrapped as an "open" link. The MakeFormatter overloads pick a formatter class from a data type.
' The property-definition and field-definition overloads first derive the data type, then defer to
' the data-type overload.
Namespace UI_General
Friend Module modFormatter

    Friend Function GetFormattedLinkedTitle_try(ByVal eiid As IXTETO.Element.CEIID, ByRef sLinkedTitle As String, ByVal FormatAsLink As EFormatAsLink) As IXTETO.general.ETryOpenResult
        ' A Nothing eiid gives "Empty" with result OK. A failed load returns its result unchanged
        ' and adds no link markup.
        Dim tr As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        If Not eiid Is Nothing Then
            tr = eiid.EnsureLoadedReference_try(sLinkedTitle)
            If tr = IXTETO.general.ETryOpenResult.OK And FormatAsLink = EFormatAsLink.Yes Then
                If eiid.p_bIsOccupied Then
                    ' Only occupied references become links. For a title T the text becomes
                    ' "|<open link>|T|", and otherwise T is left as loaded.
                    sLinkedTitle = "|" & IXTETO.Store.CommandAndArgIntoLink("open", _
                        IXTETO.Store.EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(eiid, Nothing, Nothing)) & "|" & sLinkedTitle & "|"
                End If
            End If
        Else
            sLinkedTitle = "Empty"
        End If
        Return tr
    End Function
    Friend Function MakeFormatter(ByVal m_store As IXTETO.Store.CStore, ByVal cdt As IXTETO.calc.CDataType, ByVal sTypedFormat As String) As IXTETO.general.CFormatter
        ' In VB a string compared with Nothing is also equal to "", so both tests match the same
        ' inputs. A blank format is replaced by the empty typed format for the data type.
        If sTypedFormat = Nothing Or sTypedFormat = "" Then
            sTypedFormat = IXTETO.UI_Format.Format_GetEmptyTypedFormatString(IXTETO.UI_Format.DataTypeToFormatType(cdt.m_dt))
        End If
        Select Case cdt.m_dt
            Case IXTETO.calc.EDataType.Bool
                Return New IXTETO.general.CFormatter_IntBool(sTypedFormat)
            Case IXTETO.calc.EDataType.Float
                Return New IXTETO.UI_Format.CFormatter_Float(sTypedFormat)
            Case IXTETO.calc.EDataType.Int
                Return New IXTETO.general.CFormatter_Int(sTypedFormat)
            Case IXTETO.calc.EDataType.Str
                Return New IXTETO.general.CFormatter_str(IXTETO.general.ETextControlSize.AsPerFormat, sTypedFormat, cdt.p_StrLen)
            Case IXTETO.calc.EDataType.D8
                Return New IXTETO.UI_Format.CFormatterDate(sTypedFormat)
            Case IXTETO.calc.EDataType.Duration
                Return New IXTETO.UI_Format.CFormatter_Duration(sTypedFormat)
            Case IXTETO.calc.EDataType.Enumeration
                ' The enum type is looked up in the store by the data type's enum uid, and the
                ' cast throws if that entry is not a CEnumType.
                Dim et As IXTETO.Element.CEnumType = CType(m_store.p_dd(cdt.p_uidEnum), IXTETO.Element.CEnumType)
                Return New IXTETO.Store.CFormatter_CEnum(et)
            ' All reference and object kinds share one bound-reference formatter.
            Case IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.Obj, IXTETO.calc.EDataType.CompRefCol, IXTETO.calc.EDataType.ObjCollection, IXTETO.calc.EDataType.CompRefSolo
                Return New IXTETO.UI_Ref.CFormatter_BoundAgrRef(m_store, sTypedFormat)
            Case Else
                IXTETO.general.gStop()
        End Select
        ' Unsupported data types fall back to a formatter of type CFormatter_Nothing.
        Return New IXTETO.general.CFormatter_Nothing
    End Function
    Friend Function MakeFormatter(ByVal store As IXTETO.Store.CStore, ByVal pdTarget As IXTETO.calc.IPropDef, ByVal sTypedFormat As String) As IXTETO.general.CFormatter
        Dim cdt As IXTETO.calc.CDataType = pdTarget.MakeDataType
        ' A data type that is missing or carries an error text yields CFormatter_Nothing here.
        If Not cdt Is Nothing AndAlso cdt.p_sError = "" Then Return MakeFormatter(store, cdt, sTypedFormat)
        Return New IXTETO.general.CFormatter_Nothing
    End Function
    Friend Function MakeFormatter(ByVal store As IXTETO.Store.CStore, ByVal fdTarget As IXTETO.Element.CFieldDef, ByVal sTypedFormat As String) As IXTETO.general.CFormatter
        Dim cdt As IXTETO.calc.CDataType = fdTarget.PropDef_MakeDataType
        If Not cdt Is Nothing AndAlso cdt.p_sError = "" Then Return MakeFormatter(store, cdt, sTypedFormat)
        ' Unlike the property-definition overload, this one returns Nothing on a missing or
        ' erroneous data type, so callers must check for it.
        Return Nothing
    End Function
End Module
End Namespace
