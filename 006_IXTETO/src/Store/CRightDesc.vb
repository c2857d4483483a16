Namespace Store
''' <summary>
''' One permission entry. AddRightDesc stores -1 for an omitted uid.
''' </summary>
Friend Class CRightDesc
    Public m_pat As EPermActType
    Public m_uidElementType As Int64   'the type for which this right applies
    Public m_uidEnumType As Int64 ' the type for which this right applies
    Public m_iState As Integer
End Class
End Namespace
