' Reads a sublist setting element once into fields: the node id it applies to, how the sublist is
' included, and whether its sheet is enabled. The node id doubles as the key.
Option Explicit On
Option Strict On

Imports IXTETO.General
Imports IXTETO.Element
Imports IXTETO.Store
Imports TestScript
Namespace Reports
Class CSublistSetting
    Friend m_eiidSublistSetting As CEIID
    Private m_SubListInclusion As ESubListInclusion
    Friend m_sNodeID As String
    Friend m_store As CStore
    Friend m_bSheetEnabled As Boolean = True

    Friend ReadOnly Property p_Inclusion() As ESubListInclusion
        Get
            Return m_SubListInclusion
        End Get
    End Property

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Public Sub New(ByVal store As CStore, ByVal eiidSublistSetting As CEIID)
        ' The element must be loaded because its fields are read straight away; later edits to it
        ' are not reflected here.
        gAssert(eiidSublistSetting.p_bIsOccupied)
        m_store = store
        Dim e As CElement
        m_eiidSublistSetting = eiidSublistSetting
        e = eiidSublistSetting.p_e
        m_sNodeID = e.p_fval_str("sNodeId")
        ' The inclusion is stored as an integer field and cast back to the enum.
        m_SubListInclusion = CType(e.p_fval_enum_i("eInclusion"), ESubListInclusion)
        m_bSheetEnabled = e.p_fval_bool("slsSheetEnabled")

    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    Friend ReadOnly Property p_sKey() As String
        Get
            Return m_sNodeID
        End Get
    End Property
End Class
End Namespace
