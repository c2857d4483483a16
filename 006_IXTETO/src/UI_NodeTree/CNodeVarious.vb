Option Explicit On
Option Strict On


Imports IXTETO.Element
Imports IXTETO.general.CMultiSafe
Imports IXTETO.general.modGeneral
Imports IXTETO.Persistent
Imports IXTETO.Reports
Imports IXTETO.UI_Shortcuts

Namespace UI_NodeTree
Partial Friend MustInherit Class CNode
#Region "Methods and Properties"
  Private m_RackOfNodes As CRackOfNodes
  Private m_nodeParent As CNode
  Private m_treeParent As CTree
  Private m_iTop As Integer
  Private m_iHeight As Integer
  Private m_iWidth As Integer
  Private m_NodeFlags As ENodeFlags
  Private m_sText As String = ""
  Private m_sKey As String = ""
  ''' <summary>
  ''' Shared by all nodes for generated keys.
  ''' </summary>
  Private Shared m_iNextKey As Integer = 0
  Public Enum EExpansionState
    None = 0
    Open = 1
    Closed = 2
    ClosedDummy = 3
  End Enum
  ''' <summary>
  ''' Each flag is a separate bit, so they combine in m_NodeFlags.
  ''' </summary>
  Public Enum ENodeFlags
    Expanded = 1       'Is the node expanded
    Selected = 2       'does it have the focus
    Targetted = 4      'is this node the target for drag/drop
    DummyExpander = 8  'is forced to have an expander even if there are no children
    Invallid = 16      'ocurs after node is removed from the treeview
  End Enum
#End Region
End Class
End Namespace
