' Locates a database by a storage root (CGrandPath) plus a database name, and builds display
' addresses and a signature from the two. It round-trips through a BinaryReader/BinaryWriter with
' the root written first and the name second, so BrFactory and the reader constructor must consume
' the fields in that same order.
Imports IXTETO.Storage

Friend Class CDbLocator : Implements IXTETO.general.IPrevious
    Friend m_GrandPath As CGrandPath
    Friend m_sName As String = ""
    Public Shared Function BrFactory(ByVal br As IO.BinaryReader) As IXTETO.general.IPrevious
        Return New CDbLocator(br)
    End Function
    Public ReadOnly Property p_sAddress() As String
        Get
            ' Disk roots are joined to the name as they are; any other root type is shown as
            ' "\\root\name", e.g. root "srv" and name "db" give "\\srv\db".
            If m_GrandPath.m_GrandPathType = EStorage.Disk Then
                Return m_GrandPath.m_sPath & m_sName
            End If
            Return "\\" & m_GrandPath.m_sPath & "\" & m_sName
        End Get
    End Property
    Public ReadOnly Property p_sShortAddresss() As String
        Get
            Dim s2 As String = p_sAddress
            ' Keeps the result at most 32 characters: a 40-character address becomes "..." plus
            ' its last 29 characters.
            If s2.Length > 32 Then
                s2 = "..." + s2.Substring(s2.Length - 29)
            End If
            Return s2
        End Get
    End Property

    Public Sub New(ByVal br As IO.BinaryReader)
        m_GrandPath = New CGrandPath(br)
        m_sName = br.ReadString
    End Sub
    Public Sub New(ByVal GrandPath As CGrandPath, ByVal sName As String)
        ' Stores a new CGrandPath built from the argument rather than keeping the caller's
        ' instance.
        m_GrandPath = New CGrandPath(GrandPath)
        m_sName = sName
    End Sub
    Public Sub New(ByVal GrandPathType As EStorage, ByVal sPath As String, ByVal sName As String)
        m_GrandPath = New CGrandPath(sPath, GrandPathType)
        m_sName = sName
    End Sub
    Public Sub New(ByVal sPath As String, ByVal sName As String, ByVal iPort As Integer, ByVal sPassword As String)
        ' Nothing for an Integer is 0, so a port of 0 selects k_iServerPort_Default.
        If iPort = Nothing Then iPort = k_iServerPort_Default
        m_GrandPath = New CGrandPath(sPath, sPassword, iPort)
        m_sName = sName
    End Sub
    Public Overrides Function ToString() As String
        Return m_sName
    End Function
    Public ReadOnly Property p_sSigniature() As String Implements IXTETO.general.IPrevious.p_sSigniature
        Get
            Return m_GrandPath.p_sSigniature + "#" + m_sName
        End Get
    End Property
    Public Sub WriteToBw_io(ByVal bw As IO.BinaryWriter) Implements IXTETO.general.IPrevious.WriteToBw_io
        m_GrandPath.WriteToBw_io(bw)
        bw.Write(m_sName)
    End Sub
End Class
