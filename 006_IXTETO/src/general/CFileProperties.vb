Namespace general
    ''' <summary>
    ''' Name, folder and creation time of one file or folder, as a folder listing gives them.
    ''' </summary>
    Friend Class CFileProperties
        Friend m_sName As String = ""
        Friend m_sFolder As String = ""
        Friend m_datetimeCreated As DateTime
    End Class
End Namespace
