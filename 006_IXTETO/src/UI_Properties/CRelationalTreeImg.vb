' Data holder for one node of a relational tree: its name, its open state, its child nodes and
' selection markers.
Option Strict Off
Option Explicit On 
Imports IXTETO.Properties

Namespace UI_Properties
Friend Class CRelationalTreeImg
    Friend m_sName As String = ""
    Friend m_RelationalState As ERelationalState = ERelationalState.Closed
    Friend m_zSubRleationals As New Collection
    Friend m_bThisSelected As Boolean = False
    Friend m_sSelectedSubRelational As String = ""
End Class
End Namespace
