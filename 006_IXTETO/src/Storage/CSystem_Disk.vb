Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.calc

Namespace Storage
  ''' <summary>A System where the databases are folders on a local or shared disk.</summary>
  Friend Class CSystem_Disk
    Inherits CSystem

    Public Sub New(ByVal envContext As IEnv)
      MyBase.New(envContext)
    End Sub

    ''' <summary>
    ''' A new database gets its own folder, named after it, inside the chosen folder.
    ''' </summary>
    Friend Overrides Function QuallifyGrandPath(ByVal GrandPath As CGrandPath, ByVal sDatabase As String) As CGrandPath
      Return CStorage_File.EnforeceSystemPathEnding(GrandPath, sDatabase)
    End Function

    ''' <summary>Makes the database files, then the infrastructure, as the server does.</summary>
    Public Overrides Function CreateDataBaseShellAndInfrastructure(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String, ByVal OverWrite As EOverWriteDb, ByRef sGeneralError As String) As ECreationResult
      Dim f As New CStorage_File(GrandPath.m_sPath, sName, m_envContext)
      f.m_sLabel = "Creat"
      Dim cr As ECreationResult = f.CreateNewDatabaseShell(OverWrite)
      If cr = ECreationResult.OK Then
        Dim db As New CDataBase(f, Nothing)
        If db.CreateInfrastructure(sGeneralError) <> EOpenResult.OK Or sGeneralError <> "" Then
          cr = ECreationResult.GeneralFailure
        End If
      End If
      If cr = ECreationResult.GeneralFailure AndAlso sGeneralError = "" Then
        sGeneralError = "Unable to create the database files in '" & GrandPath.m_sPath & "'."
      End If
      Return cr
    End Function

    Public Overrides Function MakeNewEstablishedStorage(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String) As CStorage
      Dim storage As New CStorage_File(GrandPath.m_sPath, sName, m_envContext)
      storage.m_sLabel = "Disk"
      Return storage
    End Function

  End Class
End Namespace
