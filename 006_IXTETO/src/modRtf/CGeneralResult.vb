Namespace modRtf

    ''' <summary>
    ''' An outcome with the message shown for it.
    ''' </summary>
    Friend Class CGeneralResult
        Friend m_Result As EGeneralResult
        Friend m_sMessage As String

        Public Sub New(ByVal Result As EGeneralResult, ByVal sMessage As String)
            m_Result = Result
            m_sMessage = sMessage
        End Sub
    End Class

    Friend Class CEVentArgs_ExtSigUsrAct
        Inherits System.EventArgs
    End Class

End Namespace
