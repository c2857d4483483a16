Imports System.IO
Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.UI_General
Imports IXTETO.Macro
Imports IXTETO.UI_Commands
Imports IXTETO.calc

Namespace Storage
  ''' <summary>Provides services to manage creation, opening and closing of databases.</summary>
  Friend MustInherit Class CSystem
    Protected m_envContext As IEnv

    Public Sub New(ByVal envContext As IEnv)
      m_envContext = envContext
    End Sub

    ''' <summary>Do whatever is necessary to Quit the application without locking up.</summary>
    Public Overridable Sub Quit()
    End Sub

    ''' <summary>
    ''' The base version ignores sDatabase and hands back the same object.
    ''' </summary>
    Friend Overridable Function QuallifyGrandPath(ByVal GrandPath As CGrandPath, ByVal sDatabase As String) As CGrandPath
      Return GrandPath
    End Function

    ''' <summary>
    ''' Creation takes two passes. It first tries without overwriting, and only on AlreadyExists
    ''' does it decide whether to try again with overwrite.
    ''' </summary>
    Friend Overridable Function CreateDataBaseShellAndInfrastructure(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String, ByVal OverridePreExistance As EOverridePreExistance) As ECreationResult
      Dim cr As ECreationResult = ECreationResult.OK
      Dim sGeneralError As String = ""
      cr = CreateDataBaseShellAndInfrastructure(MsgQueRentryManagement, GrandPath, sName, EOverWriteDb.No, sGeneralError)
      If cr = ECreationResult.AlreadyExists Then
        ' The user is asked only when no macro is running. During a macro, an Ask setting
        ' overwrites the existing database without a prompt.
        If OverridePreExistance = EOverridePreExistance.Ask And g_MacroManager.p_mode = CMacroManager.EMode.None Then
          If MyMsgBox("'" & sName & "' already exists. Do you want to overwrite it?", MsgBoxStyle.YesNo, "Database exists.", Nothing) = MsgBoxResult.No Then
            cr = ECreationResult.CancelledByUser
          Else
            OverridePreExistance = EOverridePreExistance.Yes
          End If
        ElseIf OverridePreExistance = EOverridePreExistance.Ask Then
          OverridePreExistance = EOverridePreExistance.Yes
        End If

        ' After a No answer cr is CancelledByUser, so this second pass is skipped.
        If OverridePreExistance = EOverridePreExistance.Yes Then
          cr = CreateDataBaseShellAndInfrastructure(MsgQueRentryManagement, GrandPath, sName, EOverWriteDb.Yes, sGeneralError)
        End If
      End If
      ' Only GeneralFailure shows a message, using the text from whichever create call ran last.
      ' Cancel and AlreadyExists return silently.
      If cr = ECreationResult.GeneralFailure Then
        MyMsgBox(sGeneralError, MsgBoxStyle.OkOnly, "Unable to create new '" & sName & "'", Nothing)
      End If
      Return cr
    End Function


    ''' <remarks>At mimimum, creates a shell CDatabase with a shell CDatabase_DataDictionary
    ''' and writes it to disk with a root folder and structure sDA.dat and sDb.dat</remarks>
    Public MustOverride Function CreateDataBaseShellAndInfrastructure(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String, ByVal OverWrite As EOverWriteDb, ByRef sGeneralError As String) As ECreationResult

    ''' <remarks>At mimimum, creates a shell CDatabase with a shell CDatabase_DataDictionary
    ''' and writes it to disk with a root folder and structure sDA.dat and sDb.dat</remarks>
    Public MustOverride Function MakeNewEstablishedStorage(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String) As CStorage

    ''' <summary>make sure theres a shell ready to attach to an existing database</summary>
    Friend Function AttachToDatabaseShellAndInfrastructure(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String, ByRef sError As String, ByRef storageAttached As CStorage, ByRef dbAttached As CDataBase) As EAttachState
      ' NotAttached is returned when no storage could be made or when attaching throws an
      ' IOException.
      Dim eState As EAttachState = EAttachState.NotAttached
      Dim storage As CStorage = MakeNewEstablishedStorage(MsgQueRentryManagement, GrandPath, sName)
      If storage IsNot Nothing Then
        Try
          ' Only IOException is caught; any other exception reaches the caller.
          eState = storage.AttachToDatabaseShellAndInfrastructure_io(dbAttached) 'save info in storage and make sure the infrastructure is in place
        Catch exIO As IOException
          sError = exIO.Message
          dbAttached = Nothing
          eState = EAttachState.NotAttached
        End Try
        ' storageAttached is set only in the two attached states. On NotAttached it keeps whatever
        ' the caller passed in.
        Select Case eState
          Case EAttachState.Attatched_Full
            storageAttached = storage
          ' The storage is usable but there is no database object, so dbAttached is cleared.
          Case EAttachState.Attatched_NoInfrastructure
            dbAttached = Nothing
            storageAttached = storage
          Case EAttachState.NotAttached
            ' A storage that failed to attach is disconnected before it is dropped.
            storage.BeginDisconnect("Failed to attach to database on server.", ECause.Elective)
            storage = Nothing
            dbAttached = Nothing
          Case Else : gStop()
        End Select
      Else
        eState = EAttachState.NotAttached
      End If
      Return eState
    End Function

  End Class

End Namespace
