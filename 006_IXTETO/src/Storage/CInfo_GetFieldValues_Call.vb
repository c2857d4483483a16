' Carries a field request for a GetFieldValues call. After the base fields, the request serialises
' itself.
Namespace Storage
''' <summary>
''' Container for the call info for the cmd 'GetFieldValues'
''' </summary>
''' <remarks></remarks>
Friend Class CInfo_GetFieldValues_Call : Inherits CInfo

    Friend m_FieldRequest As Element.CFieldRequest

    Public Overrides ReadOnly Property p_sDescription() As String
        Get
            ' The description comes from the request itself, so m_FieldRequest must be set before
            ' this is read.
            Return m_FieldRequest.p_sDescription
        End Get
    End Property

    Sub New(FieldRequest As Element.CFieldRequest)
        m_FieldRequest = FieldRequest
    End Sub

    Sub New()

    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        ' The request is rebuilt from the reader alone; envContext is not passed to it.
        m_FieldRequest = New Element.CFieldRequest(br)
    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        m_FieldRequest.WriteToBw_io(bw)
    End Sub


End Class
End Namespace
