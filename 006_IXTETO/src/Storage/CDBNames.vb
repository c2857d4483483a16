' Builds every file and folder path for one database's storage from two values: a container path
' and a database name. Init or the two-argument constructor must set both before any path property
' is read; after Clear or the empty constructor they are Nothing and the properties throw. Each
' path is composed from m_sPathSystem, which is the container path with its last character swapped
' for the platform separator. The per-side folders and files add a numbered suffix to the database
' name.
Imports IXTETO.Element

Namespace Storage
Friend Class CDBNames
    Dim m_sPathSystemContainer As String = Nothing
    Dim m_sDataBaseName As String
    ReadOnly Property p_sDbName() As String
        Get
            Return m_sDataBaseName
        End Get
    End Property
    ''' <summary>
    ''' Replaces only the container path and leaves the database name as it is, so every derived
    ''' path moves to the new location.
    ''' </summary>
    Sub ResetSystemPath(ByVal sSystemPath As String)
        m_sPathSystemContainer = sSystemPath
    End Sub
    ''' <summary>
    ''' For container "C:\Data\Db\" and name "Db", the folder is "C:\Data\Db" and the result is
    ''' True; a folder exactly equal to the name gives False because the length test is strict.
    ''' </summary>
    Function DoesSystemPathEndWithDatabaseName() As Boolean
        Return (m_sFolderSystem.Length > m_sDataBaseName.Length) AndAlso _
        (m_sFolderSystem.Substring(m_sFolderSystem.Length - m_sDataBaseName.Length) = m_sDataBaseName)
    End Function
    Sub Clear()
        m_sPathSystemContainer = Nothing
        m_sDataBaseName = Nothing
    End Sub
    Sub New()
        Clear()
    End Sub
    Sub New(ByVal sPathSystemContainer As String, ByVal sDataBaseName As String)
        Init(sPathSystemContainer, sDataBaseName)
    End Sub
    Sub Init(ByVal sPathSystemContainer As String, ByVal sDataBaseName As String)
        m_sPathSystemContainer = sPathSystemContainer
        m_sDataBaseName = sDataBaseName
    End Sub
#Region "Paths"
    ''' <summary>
    ''' For container "C:\Data\" this yields "C:\Data" plus the platform separator; on Windows that
    ''' is "C:\Data\".
    ''' </summary>
    ReadOnly Property m_sPathSystem() As String
        Get
            Return Me.m_sFolderSystem & IO.Path.DirectorySeparatorChar
        End Get
    End Property
    ''' <summary>
    ''' Being the Default property, it lets callers write names(iSide); with name "Db" and side 1 it
    ''' gives "C:\Data\Db_Side1\".
    ''' </summary>
    Default ReadOnly Property m_sPathSide(ByVal iSide As Integer) As String
        Get
            ' It appends a literal backslash rather than DirectorySeparatorChar, unlike
            ' m_sPathSystem.
            Return Me.m_sFolderSide(iSide) & "\"
        End Get
    End Property
#End Region
#Region "Folders"
    ReadOnly Property m_sFolderSide(ByVal iSide As Integer) As String
        Get
            Return Me.m_sPathSystem & Me.m_sDataBaseName & "_Side" & iSide.ToString()
        End Get
    End Property
    ReadOnly Property m_sFolderBackup() As String
        Get
            Return Me.m_sPathSystem & m_sDataBaseName & "_Backup"
        End Get
    End Property
    ReadOnly Property m_sFileBackupSemaphore() As String
        Get
            Return Me.m_sPathSystem & Me.m_sDataBaseName & "_backup." & g_sDataDictSemFileExtension
        End Get
    End Property
#End Region
#Region "Files"
    ReadOnly Property m_sFileDataDictionarySide(ByVal iSide As Integer) As String
        Get
            Return Me.m_sPathSide(iSide) & g_sDataDictionarySideFile
        End Get
    End Property
    ReadOnly Property m_sFileDirtyRecordSide(ByVal iSide As Integer) As String
        Get
            Return Me.m_sPathSide(iSide) & g_sDirtyRecordSideFile
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other semaphore files, this name does not include the database name, e.g.
    ''' "C:\Data\ReadSide1.sem".
    ''' </summary>
    ReadOnly Property m_sFileSideReadSemaphore(ByVal iSide As Integer) As String
        Get
            Return Me.m_sPathSystem & "ReadSide" & iSide.ToString() & ".sem"
        End Get
    End Property
#End Region
#Region "System Folder things bar m_sFlderSystem"
    ReadOnly Property m_sFolderSystem() As String
        Get
            ' Drops the final character, so the container path is expected to end with exactly one
            ' separator; an empty string makes Left get length -1 and throw.
            Return Left(m_sPathSystemContainer, m_sPathSystemContainer.Length - 1)
        End Get
    End Property
    ReadOnly Property m_sFileSignPostSemaphore() As String
        Get
            Return Me.m_sPathSystem & Me.m_sDataBaseName & "." & g_sDataBaseSignPostSemaphoreFileExtension
        End Get
    End Property
    ReadOnly Property m_sFileWritSemaphore() As String
        Get
            Return Me.m_sPathSystem & Me.m_sDataBaseName & "." & g_sDataBaseWriteSemaphoreFileExtension
        End Get
    End Property
#End Region

End Class
End Namespace
