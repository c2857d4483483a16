' Names a group of rights and collects right descriptions for it.
Namespace Store
Friend Class CRightsGroupDesc

    'a group of rights
    Friend m_zRights As New Collection
    Friend m_sName As String
    Public Sub New(ByVal sName As String)
        Me.m_sName = sName
    End Sub
    ''' <summary>
    ''' Appends a new description on every call, so a repeated right is stored twice; omitted
    ''' arguments take the defaults -1 and -9191919.
    ''' </summary>
    Friend Function AddRightDesc(ByVal pat As EPermActType, Optional ByVal uidElementType As Int64 = -1, Optional ByVal uidEnumType As Int64 = -1, Optional ByVal iState As Integer = -9191919) As CRightDesc
        Dim rd As New CRightDesc
        rd.m_iState = iState
        rd.m_pat = pat
        rd.m_uidElementType = uidElementType
        rd.m_uidEnumType = uidEnumType
        Me.m_zRights.Add(rd)
        Return rd
    End Function
End Class
End Namespace
