' Manages a database kept as files on disk: two side folders holding copies of the data, semaphore
' files that lock access, and a backup folder. Creation clears any old files and then writes the
' semaphores and an empty data dictionary into each side. Restore takes a write lock on the backup
' semaphore, rebuilds the files and copies one backup folder into both sides. Connecting checks
' the dirty flag in the write semaphore and, if it is set, copies the readable side over the other
' one. All path properties read from m_DiskNames, and DorToEor turns low-level open results into
' the public result codes, asking for a disconnect on disk errors.
Option Explicit On
Option Strict On
Imports System.IO


Namespace Storage
''' <summary>
''' Disk-backed storage that also acts as the IDisconector for its semaphore files, so disk errors
''' found while using them can be sent back as a disconnect request.
''' </summary>
Friend Class CStorage_File
    Inherits CStorage
    Implements IXTETO.Element.IDisconector


    ''' <summary>
    ''' The base disconnect runs first. Completion is then reported straight away, because this
    ''' override starts no work of its own that would need to be waited for.
    ''' </summary>
    Public Overrides Sub DoBeginDisconnect()
        MyBase.DoBeginDisconnect()
        DisconnectionComplete()
    End Sub

    ''' <summary>
    ''' The default instance here is replaced in the constructor and in SetDataBaseName. Every path
    ''' property below reads through this object, so changing it changes every folder and file that
    ''' the class touches.
    ''' </summary>
    Dim m_DiskNames As New CDBNames()
    Friend m_zSemaphorFiles As New Collection


    ''' <summary>
    ''' Fills zBackupDirs with just the last path segment of each top-level folder found under
    ''' sBackupFolder. The caller must pass a collection that has already been created. The return
    ''' value is an error message, or empty on success.
    ''' </summary>
    Friend Function GetBackupFolders(ByVal sBackupFolder As String, ByRef zBackupDirs As Collection) As String
        Dim sError As String = ""
        Dim aFolders As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Try
            aFolders = My.Computer.FileSystem.GetDirectories(sBackupFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly)
        Catch ex As Exception
            ' On failure aFolders stays Nothing, so the loop below adds nothing and only the error
            ' message is returned.
            sError = general.SafeExMsg(ex, "Internal Error.")
        End Try

        If aFolders IsNot Nothing Then
            For Each sDir As String In aFolders
                ' Both separator styles are accepted, so paths using either forward or back
                ' slashes give the same folder name.
                Dim i32LastIndex As Int32 = sDir.LastIndexOfAny({"\"c, "/"c}) 'find last sepperator
                ' Only names with at least two characters after the last separator are kept. For
                ' example, a folder named a is skipped and a folder named ab is kept.
                If i32LastIndex >= 0 And i32LastIndex < sDir.Length - 2 Then
                    zBackupDirs.Add(sDir.Substring(i32LastIndex + 1))
                End If
            Next
        End If

        Return sError
    End Function
    ''' <summary>
    ''' Builds one CFileProperties for each entry under the backup folder and records its creation
    ''' time. The first lookup that fails stops the loop, and the caller then gets Nothing, with the
    ''' reason in sError.
    ''' </summary>
    Friend Function MakeListOfAvailableBackups(ByVal dbn As CDBNames, ByRef sError As String) As Collection

        Dim zFiles As New Collection
        Dim aFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

        ' sError is overwritten here, so any value the caller passed in is discarded.
        aFiles = general.SafeGetDirectories(dbn.m_sFolderBackup, sError)

        If sError = "" Then
            For Each sFile As String In aFiles
                Dim fp As general.CFileProperties = New general.CFileProperties
                fp.m_sName = sFile
                fp.m_sFolder = dbn.m_sFolderBackup
                ' The error from each creation-time lookup is checked right away. One unreadable
                ' entry therefore aborts the whole list instead of adding an entry with a bad
                ' date.
                fp.m_datetimeCreated = general.SafeGetCreationTime(dbn.m_sFolderBackup & "\" & sFile, sError)
                If sError <> "" Then Exit For
                zFiles.Add(fp)
            Next
        End If

        If sError = "" Then
            Return zFiles
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Reads the number after the last underscore. For example, db_12 gives 12. The names db_, db
    ''' and db_x each give -1: the first has nothing after the underscore, the second has no
    ''' underscore, and the third fails ConvertToNumber.
    ''' </summary>
    Friend Function GetBackupIDFromFileName(ByVal sBackupFile As String) As Int32

        Dim iRet As Int32 = CType(-1, Int32)

        Dim i32LastIndex As Int32 = sBackupFile.LastIndexOf("_"c) 'find last sepperator
        Dim sNum As String = ""

        ' The two range checks keep Substring from running when the underscore is the last
        ' character or is missing.
        If i32LastIndex < sBackupFile.Length - 1 And i32LastIndex >= 0 Then
            sNum = sBackupFile.Substring(i32LastIndex + 1)
            If Not general.ConvertToNumber(sNum, iRet) Then
                iRet = CType(-1, Int32)
            End If
        End If

        Return iRet

    End Function

    ''' <summary>
    ''' Lists the backup folders, reads each folder's creation time and sorts the array newest
    ''' first. sError must be empty on entry, or the folder scan is skipped. aBackups is only
    ''' resized when at least one folder exists.
    ''' </summary>
    Friend Overrides Function GetListOfAvailableBackups(ByRef aBackups() As backup.CBackup, ByRef sError As String) As IXTETO.general.EOpenResult

        Dim eRet As general.EOpenResult = general.EOpenResult.OK

        Dim i32File As Int32
        Dim zFolders As New Collection

        If sError = "" Then
            sError = GetBackupFolders(m_sFolderBackup, zFolders)
        End If

        ' An empty backup folder is reported as an error message, which also makes the sort below
        ' skip.
        If sError = "" AndAlso zFolders.Count = 0 Then
            sError = "There are no backups for this database."
        End If


        If zFolders.Count > 0 Then
            ReDim aBackups(zFolders.Count - 1)
        End If

        For i32File = 0 To zFolders.Count - 1
            aBackups(i32File) = New backup.CBackup()
            ' Collection is 1-based while the array is 0-based, so array slot i takes collection
            ' item i+1.
            aBackups(i32File).m_sFolder = zFolders.Item(i32File + 1).ToString()
            ' One failed creation-time lookup stops the loop. Later slots then stay Nothing, and
            ' the sort is skipped because sError is set.
            aBackups(i32File).m_datetimeCreationDate = IXTETO.general.SafeGetCreationTime(m_sFolderBackup & "\" & aBackups(i32File).m_sFolder, sError)
            If sError <> "" Then Exit For
        Next


        If sError = "" Then
            ' Bubble sort: each outer pass moves newer dates toward the front. For example, dates
            ' [Mon, Wed, Tue] become [Wed, Mon, Tue] and then [Wed, Tue, Mon]. The outer loop runs
            ' Length passes, which is enough for any order.
            For i32File = 0 To aBackups.Length - 1
                For i = 0 To aBackups.Length - 2
                    Dim i2 As Int32 = i + 1

                    Dim b1 = aBackups(i)
                    Dim b2 = aBackups(i2)

                    If b2.m_datetimeCreationDate > b1.m_datetimeCreationDate Then
                        aBackups(i) = b2
                        aBackups(i2) = b1
                    End If
                Next
            Next
        End If

        Return eRet

    End Function

    ''' <summary>
    ''' Replaces both sides with the contents of one backup folder while holding a write lock on the
    ''' backup semaphore. Each step runs only if no earlier step set sError. Backups are kept
    ''' because the clear and rebuild steps pass EIncludeRestore.No.
    ''' </summary>
    Friend Overrides Function RestoreFrom_val(ByVal sRestoreFromFolder As String, ByRef sError As String) As general.EOpenResult
        Dim eRet As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK

        Dim sm As CSemaphoreFile

        ' OpenSemaphoreFile sets sm to Nothing when it fails, so the lock is only released on the
        ' branch where it was actually taken.
        Dim dor As general.EDoOpenResult = Me.OpenSemaphoreFile(m_sFileBackupSemaphore, ELockType.Write, _
                                                                            IXTETO.Element.EOpenSpeed.Slow_Cancelable, sm)

        Dim sRestoreFromFullPath As String = m_sFolderBackup & "\" & sRestoreFromFolder

        If dor = general.EDoOpenResult.OK Then

            ' Clearing and then remaking the files gives fresh semaphores and empty dictionaries.
            ' The copies below then overwrite the dictionaries with the backup's files.
            sError = ClearExistingDataBaseFiles(Me.m_DiskNames, EIncludeRestore.No)
            If sError <> "" Then
                eRet = general.EOpenResult.GeneralFailure
            End If

            If sError = "" Then
                sError = MakeDataBaseFiles(EIncludeRestore.No)
                If sError <> "" Then
                    eRet = general.EOpenResult.GeneralFailure
                End If
            End If

            If sError = "" Then
                ' The same backup folder is copied into side 0 and then side 1, so both sides
                ' start out identical after a restore.
                sError = general.SafeCopyFolder(sRestoreFromFullPath, m_DiskNames.m_sFolderSide(0))
                If sError <> "" Then
                    eRet = general.EOpenResult.GeneralFailure
                End If
            End If

            If sError = "" Then
                sError = general.SafeCopyFolder(sRestoreFromFullPath, m_DiskNames.m_sFolderSide(1))
                If sError <> "" Then
                    eRet = general.EOpenResult.GeneralFailure
                End If
            End If

            ' The lock is always released. An unlock failure is reported only when no earlier step
            ' failed, so the first error message is the one kept.
            If CSemaphoreFile.CloseSemaphoreFile(sm) <> general.EOkDisconnectedResult.OK AndAlso sError = "" Then
                eRet = general.EOpenResult.GeneralFailure
                sError = "Error unlocking the data base after restore."
            End If

        Else
            eRet = IXTETO.general.EOpenResult.GeneralFailure
            sError = "Could not lock the data base for restore."
        End If

        Return eRet

    End Function
    ''' <summary>
    ''' Shared helper that makes sure the system path ends in a folder named after the database. If
    ''' it does not, it creates that folder and returns a CGrandPath for the new path.
    ''' </summary>
    Shared Function EnforeceSystemPathEnding(ByVal GrandPath As CGrandPath, ByVal sDatabase As String) As CGrandPath

        Dim dbn As New CDBNames(GrandPath.m_sPath, sDatabase)
        ' The database name is appended directly to m_sPathSystem, and the folder is created if it
        ' is missing. The reset path ends with a separator.
        If Not dbn.DoesSystemPathEndWithDatabaseName() Then
            Dim sPathSystem As String = dbn.m_sPathSystem & dbn.p_sDbName
            If Not My.Computer.FileSystem.DirectoryExists(sPathSystem) Then
                My.Computer.FileSystem.CreateDirectory(sPathSystem)
            End If
            dbn.ResetSystemPath(sPathSystem & Path.DirectorySeparatorChar)
        End If
        Return New CGrandPath(dbn.m_sPathSystem, EStorage.Disk)
    End Function
    ''' <summary>
    ''' Always Load in this class, which makes MirrorSideFolders show its wait dialog unless a
    ''' subclass overrides this property.
    ''' </summary>
    Public Overrides ReadOnly Property p_Volume As IXTETO.Element.EVolume
        Get
            Return IXTETO.Element.EVolume.Load
        End Get
    End Property

    ''' <summary>
    ''' Retries MyOpenFile every 500 ms for up to about 5 seconds while the storage stays connected.
    ''' If every try fails at once, tries happen near 0, 0.5, ... up to 5.0 seconds, which is about
    ''' eleven attempts. Callers only ever get OK or Failed back.
    ''' </summary>
    Friend Function WaitOpen_NonCancelable(ByVal sFile As String, ByVal mode As System.IO.FileMode, ByVal access As System.IO.FileAccess _
                                        , ByVal share As System.IO.FileShare, ByRef fsRet As System.IO.FileStream) As general.EDoOpenResult

        Dim eRet As general.EDoOpenResult = general.EDoOpenResult.OK

        Dim dtStart As DateTime = DateTime.UtcNow

        While True

            eRet = general.MyOpenFile(sFile, mode, access, share, fsRet)

            Select Case eRet
                Case general.EDoOpenResult.OK
                    Exit While

                ' Cancellation and disconnectable errors are not retried. They are folded into
                ' Failed, so callers of this method cannot tell them apart.
                Case general.EDoOpenResult.CancelledByUser, general.EDoOpenResult.DisonnectableError
                    eRet = general.EDoOpenResult.Failed
                    Exit While

                Case general.EDoOpenResult.Failed

                    If DateTime.UtcNow.CompareTo(dtStart.Add(TimeSpan.FromMilliseconds(5000))) < 0 Then

                        System.Threading.Thread.Sleep(500)

                        ' The connection is rechecked after each sleep, so a disconnect that
                        ' happens during the wait ends the retries early.
                        If Not p_bIsConnected Then
                            eRet = general.EDoOpenResult.Failed
                            Exit While
                        End If
                    Else
                        'if we tried for 5 seconds and still a problem then stop 
                        eRet = general.EDoOpenResult.Failed
                        Exit While
                    End If


            End Select

        End While

        Return eRet

    End Function

    ''' <summary>
    ''' Overridable wrapper that sends the open to the shared gWaitOpen. Subclasses can replace the
    ''' waiting behaviour here.
    ''' </summary>
    Friend Overridable Function WaitOpen(ByVal sFile As String, ByVal mode As System.IO.FileMode, ByVal access As System.IO.FileAccess _
                                        , ByVal share As System.IO.FileShare, ByRef fsRet As System.IO.FileStream) As general.EDoOpenResult

        Return IXTETO.general.gWaitOpen(sFile, mode, access, share, fsRet)
    End Function
    ''' <summary>
    ''' Creates or opens a semaphore file with an exclusive lock and writes i32Data at its start.
    ''' ArgumentException is rethrown as IOException so that callers such as MakeDataBaseFiles,
    ''' which catch IOException, handle it.
    ''' </summary>
    Friend Sub MakeSemaphore_io(ByVal sFile As String, Optional ByVal i32Data As Int32 = 0)
        Dim iFile As Int32 = CType(-1, Int32)
        Try

            iFile = FreeFile()
            FileOpen(iFile, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)

        Catch ex As ArgumentException
            iFile = CType(-1, Int32)
            Throw New IO.IOException(general.SafeExMsg(ex, "Internal Error."))
        End Try

        Try

            ' iFile is set back to -1 after a successful close, so the Finally block does not act
            ' on a handle that is already closed.
            If iFile > 0 Then
                FilePut(iFile, i32Data)
                general.CloseFile_io(iFile)
                iFile = -1
            End If

        Catch ex As ArgumentException
            Throw New IO.IOException(general.SafeExMsg(ex, "Internal Error."))
        Finally
            general.SafeCloseFile(iFile)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a low-level open result into a public result code. DisonnectableError also asks the
    ''' owner to disconnect before returning Disconnected. Values not listed here stop in gStop and
    ''' give GeneralFailure.
    ''' </summary>
    Public Function DorToEor(ByVal dor As general.EDoOpenResult) As IXTETO.general.EOpenResult

        Select Case dor
            Case IXTETO.general.EDoOpenResult.CancelledByUser
                Return IXTETO.general.EOpenResult.CancelledByUser
            Case IXTETO.general.EDoOpenResult.DisonnectableError
                Me.OnRequestDisconectForDiskError()
                Return IXTETO.general.EOpenResult.Disconnected
            Case IXTETO.general.EDoOpenResult.Failed
                Return IXTETO.general.EOpenResult.GeneralFailure
            Case IXTETO.general.EDoOpenResult.OK
                Return IXTETO.general.EOpenResult.OK
            Case Else
                general.gStop()
                Return IXTETO.general.EOpenResult.GeneralFailure
        End Select

    End Function


    Friend Function OpenSemaphoreFile(ByVal sFileSemaphore As String, ByVal LockType As ELockType, ByVal OpenSpeed As IXTETO.Element.EOpenSpeed _
                                      , ByRef SemaphoreFile As CSemaphoreFile) As IXTETO.general.EDoOpenResult

        Dim eRet As general.EDoOpenResult = IXTETO.general.EDoOpenResult.OK

        'this call does open file semaphore and lock it
        SemaphoreFile = New CSemaphoreFile(sFileSemaphore, Me)
        ' On failure the ByRef result is cleared to Nothing. This means a caller holds a semaphore
        ' object only if it was actually opened and locked.
        eRet = SemaphoreFile.Open(LockType, OpenSpeed)

        If eRet <> general.EDoOpenResult.OK Then
            SemaphoreFile = Nothing
        End If

        Return eRet

    End Function
    ''' <summary>
    ''' Picks the semaphore path for the requested kind and opens it. The caller must pass a
    ''' SemaphoreFile that is Nothing. With DisconnectOnFail.Yes, any failure, including a user
    ''' cancel, is reported as DisonnectableError.
    ''' </summary>
    Friend Function OpenSemaphoreFile_Att(ByVal Semaphore As ESemaphore, ByVal LockType As ELockType, ByVal OpenSpeed As IXTETO.Element.EOpenSpeed _
                                      , ByRef SemaphoreFile As CSemaphoreFile, Optional ByVal DisconnectOnFail As IXTETO.Element.EDisconnectOnFail = IXTETO.Element.EDisconnectOnFail.Yes) As IXTETO.general.EDoOpenResult
        'this call does open file semaphore and lock it

        general.gAssert(SemaphoreFile Is Nothing)
        Dim eRet As general.EDoOpenResult = IXTETO.general.EDoOpenResult.OK
        Dim sFileSempahore As String = ""

        Select Case Semaphore
            Case ESemaphore.SignPost
                sFileSempahore = m_sFileSignPostSemaphore
            Case ESemaphore.Write
                sFileSempahore = m_sFileWriteSemaphore
            Case ESemaphore.Backup
                sFileSempahore = m_sFileBackupSemaphore
        End Select

        eRet = OpenSemaphoreFile(sFileSempahore, LockType, OpenSpeed, SemaphoreFile)
        If eRet <> IXTETO.general.EDoOpenResult.OK And DisconnectOnFail = IXTETO.Element.EDisconnectOnFail.Yes Then
            eRet = IXTETO.general.EDoOpenResult.DisonnectableError
        End If

        Return eRet

    End Function

    ''' <summary>
    ''' Writes the dirty state as an Int32 at offset 0 of an open semaphore, then closes it. On
    ''' every path the reference ends up as Nothing, which the closing assertion requires.
    ''' </summary>
    Friend Function ChangeDirtyStateInReadHoldFileAndClose_Att(ByRef SemaphoreFile As CSemaphoreFile, ByVal DirtyState As IXTETO.Element.EDirtyState) As IXTETO.general.EOpenResult
        '-------------------------------------------------------------------------------------
        'writes the dirty state into the semaphore file and closes it
        '-------------------------------------------------------------------------------------
        general.gAssert(Not SemaphoreFile Is Nothing)

        Dim eRet As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
        Dim iVal As Int32
        Dim bErr As Boolean = False

        iVal = CType(DirtyState, Int32)

        Try

            ' Seeking to 0 first makes the write replace the stored state instead of adding after
            ' whatever was read before.
            SemaphoreFile.Seek_io(0)
            SemaphoreFile.FilePut_io(iVal)

        Catch ex As Exception
            bErr = True
        End Try

        If bErr Then
            ' After a failed write the semaphore is closed here. The check below then finds
            ' Nothing and treats the failure as a disk error that needs a disconnect.
            CSemaphoreFile.CloseSemaphoreFile(SemaphoreFile)
        End If


        If SemaphoreFile Is Nothing Then
            DisconnectFromDiskError()
            eRet = IXTETO.general.EOpenResult.Disconnected
        Else
            If CSemaphoreFile.CloseSemaphoreFile(SemaphoreFile) = IXTETO.general.EOkDisconnectedResult.Disconnected Then
                eRet = IXTETO.general.EOpenResult.Disconnected
            End If
        End If

        general.gAssert(SemaphoreFile Is Nothing)

        Return eRet

    End Function

    ''' <summary>
    ''' Closes a file handle that is above 0 and always sets it to -1 afterwards, so calling this
    ''' twice does nothing the second time. Any close exception is reported as Disconnected.
    ''' </summary>
    Friend Function CloseFile_Att(ByRef iFile As Int32) As general.EOkDisconnectedResult
        Dim eRet As general.EOkDisconnectedResult = IXTETO.general.EOkDisconnectedResult.OK

        If iFile > 0 Then
            Try
                IXTETO.general.CloseFile_io(iFile)
            Catch ex As Exception
                eRet = general.EOkDisconnectedResult.Disconnected
            End Try
            iFile = CType(-1, Integer)
        End If

        Return eRet
    End Function

    Friend Overrides Function ChangeDataDesign(ByVal db As IXTETO.Element.CDataBase, ByVal ddi As IXTETO.UI_DataDesign.CDataDictionaryImg _
                                               , ByRef sError As String) As IXTETO.general.EOpenResult
        'creates its own fake database object for the duration of this call so it can work and yet 
        'keep it out of the way of the one outside
        Dim eRet As general.EOpenResult = IXTETO.general.EOpenResult.OK

        ' A separate CDataBase is built on this storage with no environment context. Deletions and
        ' the session it opens stay apart from any database object the caller already holds.
        Dim SideDb As IXTETO.Element.CDataBase = New IXTETO.Element.CDataBase(Me, Nothing)
        Dim dd As IXTETO.Element.CDataDictionary = SideDb.m_DataDictionary

        eRet = SideDb.ConnectToInfrastructure(sError)

        If eRet = IXTETO.general.EOpenResult.OK Then

            ' A write session is needed before deleting elements. Its id is turned into a result
            ' code, so a failure to start stops the method here.
            Dim i32Session As Int32 = SideDb.StartWriteSession(True)
            eRet = IXTETO.general.idSessionToEor(i32Session)

            If eRet = IXTETO.general.EOpenResult.OK Then

                Dim ws As IXTETO.Element.CSession = SideDb.p_WriteableSession

                general.gAssert(Not SideDb.m_eSystem.p_bHeaderDirty, "system must be clean before starting a change in types")
                general.gAssert(Not SideDb.m_eSystem.p_bFieldsDirty, "system must be clean before starting a change in types")

                ' The image must have been built from the current dictionary version. A different
                ' version means another writer changed the design in the meantime, so the change
                ' is refused.
                If ddi.m_iOriginalDataDictionaryVersion = dd.p_iVersion Then

                    Try
                        'delete all the ones that are no longer needed
                        Dim TempEiidList As New IXTETO.Element.CEiidList()

                        eRet = ddi.GetToBeDeleted_AR_io(dd, TempEiidList, New Collection())

                        If eRet = IXTETO.general.EOpenResult.OK Then

                            'delete them
                            If eRet = IXTETO.general.EOpenResult.OK Then
                                For Each eiid As IXTETO.Element.CEIID In TempEiidList.m_zEiids
                                    ' Only occupied slots hold an element to delete. Empty entries
                                    ' in the list are skipped.
                                    If eiid.p_bIsOccupied Then
                                        eiid.p_e.Delete_AW()
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As IO.IOException
                        ' A disk failure while deleting disconnects the side database and skips
                        ' registering the design changer.
                        SideDb.Disconnect(general.SafeExMsg(ex, "Internal Error."))
                        eRet = IXTETO.general.EOpenResult.Disconnected
                    End Try

                    If eRet = IXTETO.general.EOpenResult.OK Then
                        ' The design changer is registered only when every deletion succeeded. The
                        ' write session is ended below either way.
                        SideDb.p_WriteableSessionIterface.SetDataDesignChanger(ddi)
                    End If

                Else
                    eRet = general.EOpenResult.GeneralFailure
                    sError = "Data design has been altered by another user. Please try again in a short while."
                End If

                ' The write session is ended on both the success and the refusal paths. Failing to
                ' end it is reported as Disconnected.
                If Not SideDb.EndWriteSession(-1) Then
                    eRet = IXTETO.general.EOpenResult.Disconnected
                End If


            End If
        End If

        ' The side database is torn down in every case, so it does not outlive this call.
        IXTETO.general.TearDownValue(SideDb)

        ' Any failure that left no message gets a generic one, so callers always have text to
        ' show.
        If eRet <> IXTETO.general.EOpenResult.OK And sError = "" Then
            sError = "Could not change the data design at this time. The data design may have been changed by another user."
        End If

        Return eRet

    End Function
    ''' <summary>
    ''' Holds the write semaphore with a write lock while it reads the dirty flag. If the flag is
    ''' Dirty, it reads the readable side from the signpost semaphore, copies that side over the
    ''' other, and marks the state Clean. Both semaphores are closed at the end, and DorToEor then
    ''' maps the result, asking for a disconnect on disk errors.
    ''' </summary>
    Friend Function VallidateSideIntegrity() As general.EOpenResult
        '----------------------------------------------------------------
        'confirms that both sides are identical and MIRRORS one side as necessary

        Dim di As IXTETO.Element.EDirtyState
        Dim eRet As IXTETO.general.EDoOpenResult = IXTETO.general.EDoOpenResult.OK
        Dim sFileSemaphoreWrite As CSemaphoreFile
        Dim sf As CSemaphoreFile

        ' DisconnectOnFail.No keeps the real failure code, so a user cancel stays a cancel instead
        ' of becoming a disconnect.
        eRet = OpenSemaphoreFile_Att(ESemaphore.Write, ELockType.Write, IXTETO.Element.EOpenSpeed.Slow_Cancelable, sf, IXTETO.Element.EDisconnectOnFail.No)
        If eRet = general.EDoOpenResult.OK Then

            eRet = sf.GetDirtyState(di)
            If eRet = IXTETO.general.EDoOpenResult.OK Then

                If di = IXTETO.Element.EDirtyState.Dirty Then
                    Dim i32HoldSide As Int32 = 0
                    Dim iNewReadSide As Int32 = CType(0, Int32)
                    Dim sError As String = ""

                    ' The signpost semaphore is opened for reading and stored in
                    ' sFileSemaphoreWrite, despite that variable's name.
                    eRet = OpenSemaphoreFile_Att(ESemaphore.SignPost, ELockType.Read, IXTETO.Element.EOpenSpeed.Slow_Cancelable, sFileSemaphoreWrite, IXTETO.Element.EDisconnectOnFail.No)

                    If eRet = IXTETO.general.EDoOpenResult.OK Then

                        eRet = sFileSemaphoreWrite.GetReadableSide(i32HoldSide)

                        If eRet = IXTETO.general.EDoOpenResult.OK Then

                            ' The signpost is closed before mirroring, so its read lock is not
                            ' held during the long file copy.
                            If CSemaphoreFile.CloseSemaphoreFile(sFileSemaphoreWrite) <> IXTETO.general.EOkDisconnectedResult.OK Then
                                eRet = IXTETO.general.EDoOpenResult.DisonnectableError
                            Else

                                eRet = MirrorSideFolders(i32HoldSide)

                                If eRet = general.EDoOpenResult.OK Then
                                    ' Clean is written only after the mirror succeeds. If the copy
                                    ' fails, the flag stays Dirty and the next check mirrors
                                    ' again.
                                    eRet = sf.SetAndCommitDirtyState(IXTETO.Element.EDirtyState.Clean)
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        End If

        CSemaphoreFile.CloseSemaphoreFile(sf)
        CSemaphoreFile.CloseSemaphoreFile(sFileSemaphoreWrite)

        Return DorToEor(eRet)

    End Function
    ''' <summary>
    ''' Deletes every file on the other side and then copies all files from iFromSide into it. Side
    ''' numbers are 0 or 1, and any value other than 0 copies into side 0. A failed delete returns
    ''' at once, while a failed copy is reported after the dialog closes.
    ''' </summary>
    Public Function MirrorSideFolders(ByVal iFromSide As Integer) As IXTETO.general.EDoOpenResult
        'mirrors one disk to the other by deleting all the files at the destination and replacing them with all the files
        'at the source

        Dim eRet As IXTETO.general.EDoOpenResult = IXTETO.general.EDoOpenResult.OK

        'tell the user to wait while we are fixing the files
        Dim dlg As UI_General.WGenericDlg_MsgBox = Nothing
        If Me.p_Volume = IXTETO.Element.EVolume.Load Then
            dlg = New UI_General.WGenericDlg_MsgBox(Nothing, "Data base files are being fixed.", "Please wait while data base files are refeshed - this may take a few minutes if the data base is very large.", MsgBoxStyle.OkOnly, Nothing)
            dlg.Show()
        End If

        Dim iToSide As Int32 = 0
        If iFromSide = 0 Then
            iToSide = 1
        End If

        Dim sError As String = ""

        'Nobody can be reading or writing while browsing the file folders, qed
        sError = general.SafeKill(Me(iToSide) & "*.*")
        If sError <> "" Then
            ' The wait dialog is closed on this early return as well, so it is not left open after
            ' an error.
            If dlg IsNot Nothing Then dlg.Close()
            Return IXTETO.general.EDoOpenResult.DisonnectableError
        End If

        sError = IXTETO.general.SafeCopyFiles(m_sFolderSide(iFromSide), "*.*", m_sFolderSide(iToSide))
        If sError <> "" Then eRet = IXTETO.general.EDoOpenResult.DisonnectableError

        If dlg IsNot Nothing Then
            dlg.Close()
            dlg = Nothing
        End If

        Return eRet
    End Function
    ''' <summary>
    ''' In VB the field initializers run after MyBase.New, so the default m_DiskNames is built first
    ''' and then replaced here. It is rebuilt from m_sPath, which is read after the base constructor
    ''' has run.
    ''' </summary>
    Public Sub New(ByVal sSystemPath As String, ByVal sDataBaseName As String, ByVal envContext As IXTETO.calc.IEnv)
        MyBase.New(sSystemPath, sDataBaseName, envContext)
        m_DiskNames = New CDBNames(m_sPath, sDataBaseName)
    End Sub

    ''' <summary>
    ''' Rebuilds every derived path for a new name. Any path already handed out for the old name is
    ''' not updated.
    ''' </summary>
    Public Sub SetDataBaseName(ByVal sDataBaseName As String)
        m_DiskNames = New CDBNames(m_sPath, sDataBaseName)
    End Sub

    ''' <summary>
    ''' Shared and driven only by dbn, so it can clear files for names other than this instance's.
    ''' Side 1 and the backup folder are removed only after side 0 is removed. The semaphores are
    ''' removed only if no folder deletion reported an error. The return value is an error message,
    ''' or empty on success.
    ''' </summary>
    Friend Shared Function ClearExistingDataBaseFiles(ByVal dbn As CDBNames, ByVal IncludeRestore As EIncludeRestore) As String

        'delete the data base directories
        Dim sError As String = ""

        If general.gKillDir(dbn.m_sFolderSide(0), sError) Then
            general.gKillDir(dbn.m_sFolderSide(1), sError)

            ' The backup folder is kept unless IncludeRestore is Yes, which lets a restore clear
            ' the sides without losing its own source.
            If sError = "" And IncludeRestore = EIncludeRestore.Yes Then
                general.gKillDir(dbn.m_sFolderBackup, sError)
            End If
        End If

        'delete the semaphore files
        If sError = "" Then
            Try
                IXTETO.general.SafeKill_io(dbn.m_sFileWritSemaphore)
                IXTETO.general.SafeKill_io(dbn.m_sFileSignPostSemaphore)

                If IncludeRestore = EIncludeRestore.Yes Then
                    IXTETO.general.SafeKill_io(dbn.m_sFileBackupSemaphore)
                End If

            Catch ex As Exception
                sError = "Can't Delete Old Database files." & vbCrLf & general.SafeExMsg(ex, "Internal Error.")
            End Try

        End If

        Return sError

    End Function
    ''' <summary>
    ''' Creates files in a fixed order: the semaphores, then the backup folder if requested, then
    ''' each side's folder, data dictionary and read semaphore. Both sides get an identical empty
    ''' design written at version 0. The first error stops the process and returns a message.
    ''' </summary>
    Friend Function MakeDataBaseFiles(ByVal IncludeRestore As EIncludeRestore) As String
        'make the data base files fresh and new for the first use

        Dim sError As String = ""
        Dim fs1 As FileStream = Nothing
        Try

            'create the semaphore files
            MakeSemaphore_io(m_sFileSignPostSemaphore)
            MakeSemaphore_io(m_sFileWriteSemaphore)
            If IncludeRestore = EIncludeRestore.Yes Then
                MakeSemaphore_io(m_sFileBackupSemaphore)
                MkDir(m_sFolderBackup)
            End If

            'create main directory
            MkDir(m_sFolderSide(0))

            'create side 1 data files
            fs1 = New FileStream(m_sFileDataDictionarySide(0), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            ' The empty design is written through a seekable changor over the new stream. It
            ' starts at version 0, with an empty element table and an empty collection.
            Dim chng As general.CChangor_Seekable = New general.CChangor_Seekable(fs1)
            IXTETO.Element.CDataDictionary.WriteDataDesignToChangor_io(chng, 0, New IXTETO.Element.CHashtable_Ets(), New Collection())
            fs1.Close()
            MakeSemaphore_io(m_sFileSideReadSemaphore(0))

            'create side 2 data files
            MkDir(m_sFolderSide(1))
            fs1 = New FileStream(m_sFileDataDictionarySide(1), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            chng = New general.CChangor_Seekable(fs1)
            IXTETO.Element.CDataDictionary.WriteDataDesignToChangor_io(chng, 0, New IXTETO.Element.CHashtable_Ets(), New Collection())
            fs1.Close()
            MakeSemaphore_io(m_sFileSideReadSemaphore(1))

        Catch ex As IO.IOException
            sError = "Can't Create System Folder or semaphores" & vbCrLf & general.SafeExMsg(ex, "Internal Error.")

        Catch dbd2 As general.CException_DbDisconnected
            sError = "Can't Create System Folder or semaphores"
        Finally
            ' Closes the stream if an exception happened after it was opened. On the normal path
            ' it was already closed above.
            If fs1 IsNot Nothing Then fs1.Close()
        End Try

        Return sError

    End Function

    Public Function DoesDataBaseAlreadyExist() As Boolean
        ' True when the Dir pattern finds at least one entry of this kind whose name starts with
        ' the database name in m_sPath.
        Return Dir(m_sPath + m_sName + "*", FileAttribute.Normal) <> ""
    End Function

    ''' <summary>
    ''' Creates the file layout for a new database, including its backup folder. An existing
    ''' database is cleared only when Overwrite is Yes. Otherwise AlreadyExists is returned and
    ''' nothing is touched.
    ''' </summary>
    Public Function CreateNewDatabaseShell(ByVal Overwrite As EOverWriteDb) As ECreationResult

        'after this point everything is good for a new database except for loading the data dictionary image and the starting data
        Dim eRet As ECreationResult = ECreationResult.OK

        general.gAssert(m_DiskNames IsNot Nothing)

        Dim sFirstFileName As String = ""
        Dim sNewDbName As String = m_sName
        Dim sError As String = ""

        ' The name is set again so that m_DiskNames matches m_sName before anything is cleared or
        ' created.
        SetDataBaseName(sNewDbName)


        sFirstFileName = Dir(m_sPath + sNewDbName + "*", FileAttribute.Normal)
        If sFirstFileName <> "" Then
            Dim iVbYes As Int32 = CType(vbYes, Int32)

            If Overwrite = EOverWriteDb.Yes Then
                ' Overwriting also clears backups, so the new database starts without any backups
                ' from the old one.
                sError = ClearExistingDataBaseFiles(Me.m_DiskNames, EIncludeRestore.Yes)
            Else
                eRet = ECreationResult.AlreadyExists
            End If

        End If

        If eRet = ECreationResult.OK Then

            If sError = "" Then
                sError = MakeDataBaseFiles(EIncludeRestore.Yes)
            End If

            If sError <> "" Then
                eRet = ECreationResult.GeneralFailure
            End If

        End If

        Return eRet

    End Function

    ''' <summary>
    ''' Opens the side's data dictionary file in Random mode and writes three Int32 values in order:
    ''' the file format version, -1 and 0. The return value is an error message, or empty on
    ''' success.
    ''' </summary>
    Private Function IntializeSideFile(ByVal iSide As Int32) As String

        Dim iFile As Int32 = CType(-1, Int32)

        Try

            iFile = FreeFile()
            FileOpen(iFile, m_sFileDataDictionarySide(iSide), OpenMode.Random, OpenAccess.Write, OpenShare.LockReadWrite)

            FilePut(iFile, IXTETO.Element.g_i32FileManagerFileFormatVersion)
            Dim i32Temp As Int32 = CType(-1, Int32)
            FilePut(iFile, i32Temp)
            Dim i32Zero As Int32 = 0
            FilePut(iFile, i32Zero)
            IXTETO.general.CloseFile_io(iFile)
            iFile = CType(-1, Int32)

        Catch ex As IO.IOException
            Return IXTETO.general.SafeExMsg(ex, "Internal Error.")

        Catch ex As IXTETO.general.CException_DbDisconnected
            Return IXTETO.general.SafeExMsg(ex, "Internal Error.")

        End Try


        general.SafeCloseFile(iFile)
        Return ""

    End Function


    Public ReadOnly Property m_sPathSystem As String
        Get
            Return m_DiskNames.m_sPathSystem
        End Get
    End Property


    ''' <summary>
    ''' Default indexed property, so Me(i) gives m_DiskNames(i) for side i.
    ''' </summary>
    Default ReadOnly Property m_sPathSide(ByVal iSide As Integer) As String
        Get
            Return m_DiskNames(iSide)
        End Get
    End Property

    ReadOnly Property m_sFolderSide(ByVal iSide As Integer) As String
        Get
            Return m_DiskNames.m_sFolderSide(iSide)
        End Get
    End Property
    ReadOnly Property m_sFolderBackup As String
        Get
            Return m_DiskNames.m_sFolderBackup
        End Get
    End Property
    ReadOnly Property m_sFileBackupSemaphore As String
        Get
            Return m_DiskNames.m_sFileBackupSemaphore
        End Get
    End Property


    ReadOnly Property m_sFileDirtyRecordSide(ByVal iSide As Integer) As String
        Get
            Return m_DiskNames.m_sFileDirtyRecordSide(iSide)
        End Get
    End Property
    ReadOnly Property m_sFileSideReadSemaphore(ByVal iSide As Integer) As String
        Get
            Return m_DiskNames.m_sFileSideReadSemaphore(iSide)
        End Get
    End Property

    ReadOnly Property m_sFileDataDictionarySide(ByVal iSide As Integer) As String
        Get
            Return m_DiskNames.m_sFileDataDictionarySide(iSide)
        End Get
    End Property
    ReadOnly Property m_sFolderSystem() As String
        Get
            Return m_DiskNames.m_sFolderSystem
        End Get
    End Property
    ReadOnly Property m_sFileSignPostSemaphore As String
        Get
            Return m_DiskNames.m_sFileSignPostSemaphore
        End Get
    End Property
    ''' <summary>
    ''' Reads m_sFileWritSemaphore from m_DiskNames. ClearExistingDataBaseFiles deletes that same
    ''' path.
    ''' </summary>
    ReadOnly Property m_sFileWriteSemaphore As String
        Get
            Return m_DiskNames.m_sFileWritSemaphore
        End Get
    End Property
    ''' <summary>
    ''' Connecting runs the side integrity check, so a database whose dirty flag was left set is
    ''' mirrored before it is used.
    ''' </summary>
    Public Function DoConnectToDatabaseShell() As IXTETO.general.EOpenResult
        Dim eRet As general.EOpenResult = VallidateSideIntegrity()

        Return eRet
    End Function

    Public Sub DisconnectFromDiskError() Implements IXTETO.Element.IDisconector.DisconnectFromDiskError
        Me.OnRequestDisconectForDiskError()
    End Sub
    Public Overrides Function MakeReadSession(ByVal db As IXTETO.Element.CDataBase) As IXTETO.Element.CSession
        Return New IXTETO.Element.CSession_Disk_Read(m_envContext, db, Me)
    End Function
    Public Overrides Function MakeNewWriteSession(ByVal db As IXTETO.Element.CDataBase) As IXTETO.Element.CSession
        Return New IXTETO.Element.CSession_Disk_Write(m_envContext, db, Me)
    End Function
    ''' <summary>
    ''' Builds a database on this storage and connects it. Any result other than OK gives
    ''' Attatched_NoInfrastructure and clears dbAttached, so the caller never gets a half-connected
    ''' database.
    ''' </summary>
    Protected Overrides Function DoAttachToDatabaseShellAndInfrastructure_io(ByRef dbAttached As IXTETO.Element.CDataBase) As EAttachState
        Dim eRet As EAttachState = EAttachState.NotAttached

        dbAttached = New IXTETO.Element.CDataBase(Me, m_envContext)

        Dim edbErr As general.EOpenResult = dbAttached.ConnectToInfrastructure("")

        Dim eor As general.EOpenResult = edbErr

        Select Case eor
            Case IXTETO.general.EOpenResult.OK
                eRet = EAttachState.Attatched_Full
            Case Else
                eRet = EAttachState.Attatched_NoInfrastructure
                dbAttached = Nothing

        End Select
        Return eRet
    End Function
    ''' <summary>
    ''' A new CGrandPath is built from m_sPath on each read.
    ''' </summary>
    Public Overrides ReadOnly Property p_GrandPath As IXTETO.Storage.CGrandPath
        Get
            Return New CGrandPath(m_sPath, EStorage.Disk)
        End Get
    End Property
End Class
End Namespace
