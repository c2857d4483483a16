' Stands in for RegVerLib.Registration (the maker's product registration): download reasons and
' Register, which here records the registration in the user's settings; nothing is sent.

Namespace Registration
    Public Enum EDownloadReason
        Unselected = 0
        TooComplicated = 1
        TooExpensive = 2
        NotPowerfulEnough = 3
        Specific = 4
        Browsing = 5
    End Enum

    Public Class CDownloadReason
        Public m_sName As String
        Public m_DownloadReason As EDownloadReason

        Public Sub New(ByVal sName As String, ByVal DownloadReason As EDownloadReason)
            m_sName = sName
            m_DownloadReason = DownloadReason
        End Sub

        Public Overrides Function ToString() As String
            Return m_sName
        End Function
    End Class

    Public Module modRegistration
        Public Sub Register(ByVal formParent As Form, ByVal idProduct As Integer, ByVal sVersion As String, ByVal sEmail As String, ByVal ReferedFrom As EReferedFrom, ByVal sMisc As String)
            g_RegVerLibReg.WriteSetting(ERegVerLib.bIsRegistered, True)
        End Sub
    End Module
End Namespace
