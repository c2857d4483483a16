Imports IXTETO.Element
Namespace Reports
''' <summary>
''' A named shortcut to a tree address string.
''' </summary>
Class CTreeLink
    Friend m_sTreeAddress As String = ""
    Friend m_sName As String = ""
#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Public Sub New(ByVal sName As String, ByVal sTreeAddress As String)
        m_sName = sName
        m_sTreeAddress = sTreeAddress
    End Sub
#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    ''' <summary>
    ''' Leaves both name and address as "".
    ''' </summary>
    Public Sub New()
    End Sub
End Class
Friend Class CLocation
    Inherits CTreeLink

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    ''' <summary>
    ''' Reads the Name and Address fields of the location element. eiidLocation must yield a loaded
    ''' element.
    ''' </summary>
    Public Sub New(ByVal eiidLocation As CEIID)
        m_sName = eiidLocation.p_e.p_fval_str("Name")
        m_sTreeAddress = eiidLocation.p_e.p_fval_str("Address")
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Public Sub New(ByVal sName As String, ByVal sTreeAddress As String)
        MyBase.new(sName, sTreeAddress)
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

End Class
End Namespace
