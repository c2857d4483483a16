' Pairs a session type with a session bit, both set by the constructor and readable within the
' assembly.
Namespace general
Public Class CSessionEventDesc
    Friend m_SessionType As ESessionType
    Friend m_SessionBit As ESessionBit

    Public Sub New(ByVal SessionType As ESessionType, ByVal SessionBit As ESessionBit)
        m_SessionType = SessionType
        m_SessionBit = SessionBit
    End Sub
End Class
End Namespace
