Imports System.IO

''' <summary>
''' A recorded act: an actor act or a command, the window or handler it is aimed at, whether the
''' player must acknowledge it, and its argument kept as type name, text and binary data.
''' </summary>
Public Class CActt
    Public m_ActType As EActType
    Public m_sTarget As String
    Public m_bAckRequired As Boolean
    Public m_idAct As String
    ''' <summary>
    ''' Empty when the act has no argument.
    ''' </summary>
    Public m_sArgType As String = ""
    Public m_textArg As String = ""
    Public m_bufferArg As Byte()

    Public Sub New(ByVal ActType As EActType, ByVal sTarget As String, ByVal bAckRequired As Boolean, ByVal idAct As String, ByVal arg As CActArg)
        m_ActType = ActType
        m_sTarget = sTarget
        m_bAckRequired = bAckRequired
        m_idAct = idAct
        If arg IsNot Nothing Then
            m_sArgType = arg.p_sType
            Dim ms As New MemoryStream
            Dim bw As New BinaryWriter(ms)
            arg.WriteToTextAndBw(m_textArg, bw)
            bw.Flush()
            m_bufferArg = ms.ToArray()
        End If
    End Sub

    ''' <summary>
    ''' Reads in the order WritToBw writes. A buffer length of -1 means no buffer.
    ''' </summary>
    Public Sub New(ByVal br As BinaryReader)
        m_ActType = CType(br.ReadInt32(), EActType)
        m_sTarget = br.ReadString()
        m_bAckRequired = br.ReadBoolean()
        m_idAct = br.ReadString()
        m_sArgType = br.ReadString()
        m_textArg = br.ReadString()
        Dim iLen As Integer = br.ReadInt32()
        If iLen >= 0 Then m_bufferArg = br.ReadBytes(iLen)
    End Sub

    Public Sub WritToBw(ByVal bw As BinaryWriter)
        bw.Write(CInt(m_ActType))
        bw.Write(m_sTarget)
        bw.Write(m_bAckRequired)
        bw.Write(m_idAct)
        bw.Write(m_sArgType)
        bw.Write(m_textArg)
        If m_bufferArg Is Nothing Then
            bw.Write(-1)
        Else
            bw.Write(m_bufferArg.Length)
            bw.Write(m_bufferArg)
        End If
    End Sub

    Public ReadOnly Property p_sDescription() As String
        Get
            Return m_ActType.ToString & " " & m_idAct & " (" & m_textArg & ") at '" & m_sTarget & "'"
        End Get
    End Property
End Class
