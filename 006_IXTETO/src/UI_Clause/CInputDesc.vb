' Describes one input slot: a marker, a hint, a control type, a typed format string and two uids.
' It can be copied, built from its four text/type parts, or round-tripped through a
' BinaryWriter/BinaryReader. WriteToBw and InitFromBr must keep the same field order after the
' leading tag.
Namespace UI_Clause
Friend Class CInputDesc
    Friend m_sMarker As String = ""
    Friend m_sHint As String = ""
    Friend m_type As EInputControlType = EInputControlType.None
    Friend m_sTypedFormat As String = ""
    Friend m_uidEtRef As Int64 = 0
    Private m_uidEnum As Int64 = 0

    Public Sub New(ByVal InputDesc As CInputDesc)
        Me.m_sMarker = InputDesc.m_sMarker
        Me.m_sHint = InputDesc.m_sHint
        Me.m_type = InputDesc.m_type
        Me.m_sTypedFormat = InputDesc.m_sTypedFormat
        Me.m_uidEtRef = InputDesc.m_uidEtRef
        Me.m_uidEnum = InputDesc.m_uidEnum
    End Sub
    Public Sub New()
    End Sub
    Public Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        ' Tag that InitFromBr checks before it reads the fields.
        bw.Write(129883002)
        ' BinaryWriter.Write(String) throws on Nothing, so the four string fields must not be set
        ' to Nothing before saving.
        bw.Write(Me.m_sMarker)
        bw.Write(Me.m_sHint)
        bw.Write(CInt(Me.m_type))
        bw.Write(Me.m_sTypedFormat)
        bw.Write(Me.m_uidEtRef)
        bw.Write(Me.m_uidEnum)
    End Sub
    Public Function InitFromBr(ByVal br As System.IO.BinaryReader) As Int32
        Dim n As Int32 = br.ReadInt32
        Select Case n
            ' Both tags read the identical layout. For any other tag nothing more is read and the
            ' fields keep their current values.
            Case 129883001 To 129883002
                Me.m_sMarker = br.ReadString
                Me.m_sHint = br.ReadString
                Me.m_type = CType(br.ReadInt32, EInputControlType)
                Me.m_sTypedFormat = br.ReadString
                Me.m_uidEtRef = br.ReadInt64
                Me.m_uidEnum = br.ReadInt64
        End Select
        ' The tag is returned so the caller can tell whether the fields were actually loaded.
        Return n
    End Function

    Public Property p_uidEnum() As Int64
        Get
            Return Me.m_uidEnum
        End Get
        Set(ByVal Value As Int64)
            Me.m_uidEnum = Value
        End Set
    End Property
    Public Sub New(ByVal sMarker As String, ByVal sHint As String, ByVal type As EInputControlType, ByVal sTypedFormat As String)
        Me.m_sMarker = sMarker
        Me.m_sHint = sHint
        Me.m_type = type
        Me.m_sTypedFormat = sTypedFormat
    End Sub


End Class
End Namespace
