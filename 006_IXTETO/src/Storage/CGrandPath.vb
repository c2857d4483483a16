Imports System.IO
Imports IXTETO.General

Namespace Storage
  ''' <summary>Describes the location of a database. This is different from the file system notion of path because
  ''' it identifies a place to look for the database rather than the location of the database itself. For example,
  '''  the path points to the network address of the server that holds the database. Or it points to a root object that holds the database.</summary>
  Friend Class CGrandPath
    Implements IPrevious


    ''' <summary>
    ''' Stored as Int32 by WriteToBw_io, so the numeric value of each EStorage member is part of the
    ''' saved format.
    ''' </summary>
    Friend m_GrandPathType As EStorage = EStorage.None
    Friend m_sPath As String = ""
    Friend m_iPort As Integer = k_iServerPort_Default
    Friend m_sPassword As String = ""



    ''' <summary>
    ''' Rebuilds a path from the layout that WriteToBw_io writes and returns it as IPrevious.
    ''' </summary>
    Public Shared Function BrFactory(ByVal br As BinaryReader) As IPrevious
      Return New CGrandPath(br)
    End Function

    Public Sub New(ByVal GrandPath As CGrandPath)
      m_GrandPathType = GrandPath.m_GrandPathType
      m_sPath = GrandPath.m_sPath
      m_iPort = GrandPath.m_iPort
      m_sPassword = GrandPath.m_sPassword
    End Sub

    ''' <summary>
    ''' The read order must match WriteToBw_io: type, path, port, password. Changing one side alone
    ''' misreads every later field.
    ''' </summary>
    Public Sub New(ByVal br As BinaryReader)
      m_GrandPathType = DirectCast(br.ReadInt32, EStorage)
      m_sPath = br.ReadString
      m_iPort = br.ReadInt32
      m_sPassword = br.ReadString
    End Sub

    Public ReadOnly Property p_sFull() As String
      Get
        Dim s As String = m_sPath
        ' Port and password are shown only for Server paths. For example, "host" on port 11000
        ' with an empty password gives host(11000) - ''.
        If m_GrandPathType = EStorage.Server Then s &= "(" & m_iPort.ToString & ") - '" & m_sPassword & "'"
        Return s
      End Get
    End Property

    ''' <summary>
    ''' The port keeps its 11000 default and the password stays empty.
    ''' </summary>
    Public Sub New(ByVal sPath As String, Optional ByVal GrandPathType As EStorage = EStorage.Disk)
      m_GrandPathType = GrandPathType
      m_sPath = sPath
    End Sub


    ''' <summary>
    ''' This overload always makes a Server path.
    ''' </summary>
    Public Sub New(ByVal sPath As String, ByVal sPassword As String, Optional ByVal iPort As Integer = k_iServerPort_Default)
      m_GrandPathType = EStorage.Server
      m_sPath = sPath
      m_iPort = iPort
      m_sPassword = sPassword
    End Sub

    Public Overrides Function ToString() As String
      Return m_sPath
    End Function

    ''' <summary>
    ''' Port and password are included whatever the type, so an empty password gives "db#11000#".
    ''' </summary>
    Public ReadOnly Property p_sSigniature() As String Implements IPrevious.p_sSigniature
      Get
        Return m_sPath & "#" & m_iPort.ToString & "#" & m_sPassword
      End Get
    End Property

    Public Sub WriteToBw_io(ByVal bw As BinaryWriter) Implements IPrevious.WriteToBw_io
      bw.Write(CType(m_GrandPathType, Integer))
      bw.Write(m_sPath)
      bw.Write(m_iPort)
      bw.Write(m_sPassword)
    End Sub

  End Class

End Namespace
