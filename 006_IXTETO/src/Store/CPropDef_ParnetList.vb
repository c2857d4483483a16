' Defines the fixed, hard ParentList property of a row. Its data type is a collection of the given
' object definition, it shows the table icon, and it is kept out of grid column binding and object
' lists.
Namespace Store
Friend Class CPropDef_ParnetList
    Inherits calc.CPropDef_2


    Private m_odRef As calc.IObjDef = Nothing


    Public Overrides ReadOnly Property p_type() As calc.EPropType
        Get
            Return calc.EPropType.Simple
        End Get
    End Property

    Public Sub New(ByVal odRef As calc.IObjDef)

        ' odRef is dereferenced here before it is stored, so it must not be Nothing.
        MyBase.New(Element.modElement.k_fid_ElementType_ParentList, "ParentList", New calc.CDataType(calc.EDataType.ObjCollection, odRef.p_id), "The table which contains this row.", calc.modCalc.EPropertyHardness.Hard)
        Me.m_odRef = odRef

        Me.m_imgindIcon = EImageList.Table

    End Sub

    Public Overrides ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef

        Get
            Return Me.m_odRef
        End Get

    End Property

    Friend Overrides ReadOnly Property p_Flags() As calc.EPropDefFlags
        Get
            ' Adds two exclusion flags on top of whatever the base class reports.
            Return MyBase.p_Flags Or calc.EPropDefFlags.NotBindableToGridColumn Or calc.EPropDefFlags.NotInObjectList
        End Get
    End Property
End Class
End Namespace
