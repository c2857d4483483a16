' Defines a soft property whose value is a fixed object supplied at construction. The data type is
' derived from that value and decides the property kind. For references and collections, it also
' gives the referenced object definition, which is looked up through the stored environment on
' each access.
Namespace Store
Friend Class CPropDef_Value
    Inherits calc.CPropDef_2

    Friend m_env As calc.IEnv

    Friend m_value As Object

    Public Sub New(ByVal env As calc.IEnv, ByVal idPropDef As Integer, ByVal sPropDef As String, ByVal value As Object, ByVal sHint As String)
        MyBase.New(idPropDef, sPropDef, calc.modCalc.gGetFullDataType(value), sHint, calc.modCalc.EPropertyHardness.Soft)
        Me.m_env = env
        Me.m_value = value
    End Sub

    Public Overrides ReadOnly Property p_type() As calc.EPropType
        Get
            ' Single references (aggregate, object, solo component) report ObjRef, component and
            ' object collections report CompList, and every other data type is Simple.
            Select Case Me.m_DataType.m_dt
                Case calc.EDataType.AggReference, calc.EDataType.Obj, calc.EDataType.CompRefSolo
                    Return calc.EPropType.ObjRef
                Case calc.EDataType.CompRefCol, calc.EDataType.ObjCollection
                    Return calc.EPropType.CompList
                Case Else
                    Return calc.EPropType.Simple
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Returns the stored value unchanged and always reports OK; the update arguments are not used.
    ''' </summary>
    Public Overrides Function Try_GetValue(ByRef Value As Object, ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        Value = Me.m_value
        Return general.ETryOpenResult.OK
    End Function

    Public Overrides ReadOnly Property p_RefObjDef() As calc.IObjDef
        Get
            ' Both reference kinds resolve the element type uid held in the data type through the
            ' environment.
            Select Case Me.m_DataType.m_dt
                Case calc.EDataType.AggReference, calc.EDataType.Obj, calc.EDataType.CompRefSolo
                    Return Me.m_env.GetObjDef(Me.m_DataType.p_uidElementType, calc.EGhost.No)
                Case calc.EDataType.CompRefCol, calc.EDataType.ObjCollection
                    Return Me.m_env.GetObjDef(Me.m_DataType.p_uidElementType, calc.EGhost.No)
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

End Class
End Namespace
