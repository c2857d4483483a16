Namespace Storage
    ''' <summary>
    ''' Holds a server's system path, password and port. The path keeps a trailing backslash whether
    ''' it is set through the property, through Setup or through a constructor.
    ''' </summary>
    Public Class CServerSetup
        Private m_sSystemPath As String = ""
        Public Property p_sSystemPath() As String
            Get
                Return m_sSystemPath
            End Get
            Set(ByVal sType As String)
                m_sSystemPath = sType
                EnsureSystemPathEndsInBackslash()
            End Set
        End Property

        Private Sub EnsureSystemPathEndsInBackslash()
            ' "C:\Data" becomes "C:\Data\", a path that already ends in "\" is left as it is, and
            ' an empty path stays empty rather than becoming "\".
            If m_sSystemPath.Length > 0 AndAlso m_sSystemPath.Chars(m_sSystemPath.Length - 1) <> "\" Then m_sSystemPath &= "\"
        End Sub

        Private m_sPassword As String = ""
        Public Property p_sPassword() As String
            Get
                Return m_sPassword
            End Get
            Set(ByVal sType As String)
                m_sPassword = sType
            End Set
        End Property

        ''' <summary>
        ''' The port starts at k_iServerPort_Default until Setup or the property changes it.
        ''' </summary>
        Private m_iPort As Integer = k_iServerPort_Default
        Public Property p_iPort() As Integer
            Get
                Return m_iPort
            End Get
            Set(ByVal sType As Integer)
                m_iPort = sType
            End Set
        End Property

        Public Sub New()
        End Sub

        Friend Sub Setup(ByVal sSystemPath As String, ByVal sPassword As String, ByVal iPort As Integer)
            m_sSystemPath = sSystemPath
            EnsureSystemPathEndsInBackslash()
            m_sPassword = sPassword
            m_iPort = iPort
        End Sub

        Friend Sub New(ByVal sSystemPath As String, ByVal sPassword As String, ByVal iPort As Integer)
            Setup(sSystemPath, sPassword, iPort)
        End Sub

        ''' <summary>
        ''' Reads the other object's private fields and runs Setup again. The result is a separate
        ''' object holding equal values.
        ''' </summary>
        Friend Sub New(ByVal ServerSetup As CServerSetup)
            Setup(ServerSetup.m_sSystemPath, ServerSetup.m_sPassword, ServerSetup.m_iPort)
        End Sub

    End Class
End Namespace
