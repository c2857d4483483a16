' Implements the write session for a store that keeps two copies ("sides") of its files. A
' signpost semaphore records which side readers use, and a dirty flag in the write semaphore marks
' the other side as out of date. On open, the session takes the write semaphore, reads the
' readable side, and repairs a dirty off side before working read-only on the readable side.
' Changes queued through PrimeWithWritables and SetDataDesignChanger are committed at close: they
' are written to the off side, the signpost is flipped to that side, and then the other side is
' brought level or a recovery file is left for the next open. The class also makes numbered
' backups and rewrites element instance files whose type layout changed.
Imports System.IO
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.Storage
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_General

Namespace Element

Friend Class CSession_Disk_Write
    Inherits CSession_Disk
    Implements IWritableSession

    ''' <summary>
    ''' Write semaphore held from a successful Att_DoOpen until Att_DoClose or DoAbort. It also
    ''' stores the dirty flag, read by GetDirtyState and set by SetAndCommitDirtyState, that says
    ''' whether the two sides may differ.
    ''' </summary>
    Private m_sfWrite As CSemaphoreFile
    ''' <summary>
    ''' Element file header and record changes handed in by PrimeWithWritables. They are written to
    ''' the off side in the first pass of the disk update, and again to the other side when that
    ''' side is updated by replaying writes rather than by copying files.
    ''' </summary>
    Private m_zElementFileChanges As Collection
    ''' <summary>
    ''' Collects element instances that need a unique key; PreCloseActions flushes it before the
    ''' base close actions run.
    ''' </summary>
    Private m_UniqueKeyHandler As New CUniqueKeyHandler
    ''' <summary>
    ''' Pending data design changes set through SetDataDesignChanger. They are applied once during
    ''' the disk update, and the field is cleared afterwards on both the success and failure paths.
    ''' </summary>
    Private m_ddiChanger As CDataDictionaryImg

    ''' <summary>
    ''' Copies the off side folder into a new numbered backup folder while holding the Backup
    ''' semaphore. The new ID is one above the highest existing ID. Folders more than five IDs below
    ''' it are deleted first: with existing IDs 2 through 7 the new backup is 8, folder 2 goes (8 -
    ''' 2 = 6 &gt; 5), and 3 through 8 remain.
    ''' </summary>
    Public Function Backup_val() As EOpenResult Implements IWritableSession.Backup_val
        Dim Result As EDoOpenResult = EDoOpenResult.OK
        Dim sfLock As CSemaphoreFile
        Dim sError As String = ""
        ' The backup runs only while this write lock is held; if it cannot be got, nothing is
        ' copied and the non-OK result falls through to the messages below.
        Result = m_StorageFile.OpenSemaphoreFile_Att(ESemaphore.Backup, ELockType.Write, EOpenSpeed.Slow_Cancelable, sfLock, EDisconnectOnFail.Yes)

        If Result = EDoOpenResult.OK Then
            If sError = "" Then
                Dim iBkUpID As Integer = 1
                Dim sGivenFolder As String = m_StorageFile.m_sFolderBackup
                Dim zBkupFolders As New Collection
                ' Entries are treated as names relative to the backup folder, since they are
                ' joined to m_sFolderBackup before deletion.
                sError = m_StorageFile.GetBackupFolders(sGivenFolder, zBkupFolders)
                If sError = "" Then
                    Dim iBkUp As Integer = 0
                    Dim iHighestBackUpID As Integer = 0
                    ' The first pass finds the highest existing ID so the new backup never reuses
                    ' one; with no folders the new ID is 1.
                    For Each BkupFolderpath As String In zBkupFolders
                        iBkUp = m_StorageFile.GetBackupIDFromFileName(BkupFolderpath)
                        If iHighestBackUpID < iBkUp Then iHighestBackUpID = iBkUp
                    Next
                    iBkUpID = iHighestBackUpID + 1

                    Dim iDif As Integer
                    Dim SuccfulSave As Boolean
                    Dim iSaveId As Integer

                    For Each BkupFolderpath As String In zBkupFolders
                        SuccfulSave = False
                        iSaveId = m_StorageFile.GetBackupIDFromFileName(BkupFolderpath)

                        ' Folders whose ID comes back below zero are never pruned.
                        If iSaveId >= 0 Then
                            iDif = iBkUpID - iSaveId
                            If iDif > 5 Then
                                SafeDeleteFolder(m_StorageFile.m_sFolderBackup & "\" & BkupFolderpath)
                            End If
                        End If
                    Next

                ' Any existing folder with the new ID's name is deleted first, so the copy does
                ' not merge into old content.
                Dim sBackFolder As String = m_StorageFile.m_sFolderBackup & "\BkUp_" & iBkUpID.ToString()
                SafeDeleteFolder(sBackFolder)
                ' The backup source is the off side folder, selected by p_iOffSide.
                sError = SafeCopyFolder(m_StorageFile.m_sFolderSide(p_iOffSide), sBackFolder)
                End If

            End If
            If sError <> "" Then Result = EDoOpenResult.Failed
            ' The backup lock is released whether or not the copy succeeded.
            CSemaphoreFile.CloseSemaphoreFile(sfLock)
        End If
        If Result <> EDoOpenResult.OK And sError = "" Then
            sError = "Unable to backup."

        End If
        ' A message is shown only for a Failed result. Other non-OK results return silently
        ' through DorToEor.
        If Result = EDoOpenResult.Failed And sError <> "" Then
            MyMsgBox(sError, MsgBoxStyle.OkOnly, "An error occured during backup.", Nothing)

        End If
        ' DorToEor maps the internal EDoOpenResult onto the EOpenResult that the interface
        ' returns.
        Return DorToEor(Result)

    End Function

    ''' <summary>
    ''' Keeps a reference to the caller's collection, so entries the caller adds before close are
    ''' still written.
    ''' </summary>
    Public Sub PrimeWithWritables(zElementFileChanges As Collection) Implements IWritableSession.PrimeWithWritables
        m_zElementFileChanges = zElementFileChanges
    End Sub

    Public Overrides Function bIsWriteable() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Copies each named file from one side folder to the other, overwriting. It stops at the first
    ''' failure and returns that error; files copied before the failure stay copied. An empty string
    ''' means every file was copied, which includes the case of an empty list.
    ''' </summary>
    Public Function SafeCopySideFiles(zSideFiles As Collection, iFromSide As Integer, iToSide As Integer) As String
        Dim sReturn As String = ""
        For Each sFileName As String In zSideFiles
            g_Log.Log("Coms", ell.Info, "    Copying - '" & sFileName & "'")
            Dim sFromFile As String = m_StorageFile.m_sFolderSide(iFromSide) & "\" & sFileName
            Dim sToFile As String = m_StorageFile.m_sFolderSide(iToSide) & "\" & sFileName
            sReturn = SafeCopyFile(sFromFile, sToFile, EOverwrite.Yes)
            If sReturn <> "" Then
                Exit For
            End If
        Next
        Return sReturn

    End Function

    ''' <summary>
    ''' Opens the write session in a fixed order. It takes the write semaphore, reads the readable
    ''' side from the signpost under a read lock, and repairs the off side if the dirty flag is set.
    ''' It then switches to the readable side read-only and reads the opening version. Every failure
    ''' jumps to errExit, which releases all three semaphores.
    ''' </summary>
    Friend Overrides Function Att_DoOpen(ByVal iOldDataDictionaryVersion As Integer, ByRef iSystemElementFieldsVersion As Integer, ByRef accseekNewDataDictionary As CAccessor_Seekable, ByRef sError As String) As EOpenResult
        Dim eDirtyState As EDirtyState

        Dim sfSignPost As CSemaphoreFile
        Dim sfOffSideLock As CSemaphoreFile
        Dim Result As EDoOpenResult = EDoOpenResult.OK
        ' A write session must start with no semaphore files held by this storage file.
        gAssert(m_StorageFile.m_zSemaphorFiles.Count = 0, "")

        Dim SignPostResult As EDoOpenResult = EDoOpenResult.OK
        ' The write semaphore stays open for the whole session; on this path it is only closed on
        ' failure.
        Result = m_StorageFile.OpenSemaphoreFile_Att(ESemaphore.Write, ELockType.Write, EOpenSpeed.Slow_Cancelable, m_sfWrite, EDisconnectOnFail.No)

        If Result = EDoOpenResult.OK Then
            SignPostResult = m_StorageFile.OpenSemaphoreFile_Att(ESemaphore.SignPost, ELockType.Read, EOpenSpeed.Slow_Cancelable, sfSignPost, EDisconnectOnFail.No)
            If SignPostResult = EDoOpenResult.OK Then
                ' The signpost is held only long enough to read the readable side, and it is
                ' closed before any repair work starts.
                SignPostResult = sfSignPost.GetReadableSide(p_iReadableSide)
                If SignPostResult = EDoOpenResult.OK Then
                    If CSemaphoreFile.CloseSemaphoreFile(sfSignPost) <> EOkDisconnectedResult.OK Then
                        SignPostResult = EDoOpenResult.DisonnectableError
                    Else
                        ' Dirty is left by a close that began its disk update but never marked the
                        ' sides clean. That includes a close that wrote a recovery file instead of
                        ' updating the other side.
                        Result = m_sfWrite.GetDirtyState(eDirtyState)
                        If Result = EDoOpenResult.OK Then

                            If eDirtyState = EDirtyState.Dirty Then
                                Dim bDidSideRecovery As Boolean
                                bDidSideRecovery = False
                                g_Log.Log("Coms", ell.Er, "Mirror dirty")
                                ' An exclusive lock on the off side's read semaphore keeps readers
                                ' off that side while it is overwritten.
                                Result = m_StorageFile.OpenSemaphoreFile(m_StorageFile.m_sFileSideReadSemaphore(p_iOffSide), ELockType.Write, EOpenSpeed.Slow_Cancelable, sfOffSideLock)
                                If Result <> EDoOpenResult.OK Then
                                    GoTo errExit
                                End If
                                ' The recovery file is kept beside the readable side and lists
                                ' only the files changed by the last close, so only those files
                                ' need copying.
                                If My.Computer.FileSystem.FileExists(m_StorageFile.m_sFileDirtyRecordSide(p_iReadableSide)) Then
                                    g_Log.Log("Coms", ell.Er, "Side Recovert file found. Recovering -")

                                    Dim srrecover As StreamReader = SafeOpenStreamReader(m_StorageFile.m_sFileDirtyRecordSide(p_iReadableSide))
                                    Dim sErrorcloseRecover As String = ""
                                    Dim sLine As String
                                    Dim zRecoverFiles As New Collection
                                    If srrecover Is Nothing Then GoTo errExit
                                    ' Each line is one file name relative to the side folders.
                                    While Not srrecover.EndOfStream
                                        sLine = srrecover.ReadLine()
                                        zRecoverFiles.Add(sLine)

                                    End While

                                    ' A copy error takes precedence over a close error, because
                                    ' sError is only replaced by the close error when it is still
                                    ' empty.
                                    sError = SafeCopySideFiles(zRecoverFiles, p_iReadableSide, p_iOffSide)
                                    sErrorcloseRecover = SafeCloseSreamReader(srrecover)
                                    If sErrorcloseRecover = "" Then
                                        bDidSideRecovery = True
                                    Else
                                        If sError = "" Then
                                            sError = sErrorcloseRecover
                                        End If
                                    End If
                                    ' The recovery file is deleted even when the copy failed. In
                                    ' that case the dirty flag stays set, so the next open finds
                                    ' no recovery file and copies the whole side.
                                    SafeKill(m_StorageFile.m_sFileDirtyRecordSide(p_iReadableSide))
                                    If sError <> "" Then GoTo errExit

                                End If
                                ' This runs when there was no recovery file or it could not be
                                ' closed cleanly: the off side's files are deleted and every file
                                ' is copied from the readable side.
                                If Not bDidSideRecovery Then

                                    g_Log.Log("Coms", ell.Er, "No side recovery via recover file so.... -  Copying whole side.")

                                    sError = SafeKill(m_StorageFile(p_iOffSide) & "*.*")
                                    If sError <> "" Then
                                        GoTo errExit

                                    End If
                                    sError = SafeCopyFiles(m_StorageFile.m_sFolderSide(p_iReadableSide), "*.*", m_StorageFile.m_sFolderSide(p_iOffSide))
                                    If sError <> "" Then GoTo errExit
                                End If

                                ' The flag is set to clean only after the off side matches the
                                ' readable side.
                                Result = m_sfWrite.SetAndCommitDirtyState(EDirtyState.Clean)
                                If Result <> EDoOpenResult.OK Then GoTo errExit


                                ' If the close reports a disconnect, Result and SignPostResult are
                                ' both still OK here, so errExit turns the outcome into Failed.
                                If CSemaphoreFile.CloseSemaphoreFile(sfOffSideLock) = EOkDisconnectedResult.Disconnected Then GoTo errExit
                                io_CloseSideFiles()
                                g_Log.Log("Coms", ell.Er, "Side Recovery - completed succesfully.")
                            End If
                            ' Reads come from the readable side in read-only mode; writes switch
                            ' to the off side only during the disk update at close.
                            SetActiveSide(ESide.Readble, EAccessMode.AccessReadOnly)

                            ' SignPostResult is reused to carry the outcome of the version read
                            ' into errExit.
                            SignPostResult = ReadOpeningVersion(iOldDataDictionaryVersion, iSystemElementFieldsVersion, accseekNewDataDictionary)
                            If SignPostResult = EDoOpenResult.OK Then
                                ' This is the only return that skips errExit, and it leaves
                                ' m_sfWrite open for the session.
                                SetSessionId()
                                Return EOpenResult.OK
                            End If
                        End If
                    End If
                End If
            End If
        End If
errExit:
        g_Log.Log("Coms", ell.Er, "Failed to open write session.")
        ' The first non-OK value of Result and SignPostResult is returned. If both are OK, as when
        ' a recovery copy only set sError, the result becomes Failed.
        If Result = EDoOpenResult.OK Then Result = SignPostResult
        If Result = EDoOpenResult.OK Then Result = EDoOpenResult.Failed
        ' All three semaphores are closed no matter how far the open got.
        CSemaphoreFile.CloseSemaphoreFile(m_sfWrite)
        CSemaphoreFile.CloseSemaphoreFile(sfSignPost)
        CSemaphoreFile.CloseSemaphoreFile(sfOffSideLock)

        Return DorToEor(Result)
    End Function

    ''' <summary>
    ''' Aborting releases the write semaphore after the base abort, without the disk update that
    ''' Att_DoClose performs.
    ''' </summary>
    Public Overrides Sub DoAbort()
        MyBase.DoAbort()
        CSemaphoreFile.CloseSemaphoreFile(m_sfWrite)

    End Sub

    ''' <summary>
    ''' Changes whose element type is no longer found are skipped. A header change writes its buffer
    ''' through a changor placed at the start of the file. A record change seeks to the record's
    ''' block and writes only the range that GetRecbitsOffesetStartAndLen gives for the changed
    ''' bits.
    ''' </summary>
    Private Sub WriteElementFileChangesToDisk_io(zElementFileChanges As Collection)
        If zElementFileChanges IsNot Nothing Then
            For Each ElementFileChange As CElementFileChange In m_zElementFileChanges
                Dim et As CElementType = m_dbs.GetElememtType(ElementFileChange.m_uidEt)
                If et IsNot Nothing Then
                    Dim Changor As CChangor
                    Select Case ElementFileChange.m_ChangedBit
                        Case EChangedBit.Header
                            Changor = GetElmentFileHeaderChangor_io(et)
                            If Changor IsNot Nothing Then
                                Changor.Write_io(ElementFileChange.m_buffer, 22)
                            End If
                        Case EChangedBit.Rec
                            Dim iBlockOffset As Integer = 0
                            Dim iBlockLen As Integer = 0
                            et.GetRecbitsOffesetStartAndLen(ElementFileChange.m_RecBits, iBlockOffset, iBlockLen)
                            Changor = GetElementRecChangor_io(et, ElementFileChange.m_iRec, ElementFileChange.m_RecBits)
                            If Changor IsNot Nothing Then
                                Changor.Write_io(ElementFileChange.m_buffer, iBlockOffset, iBlockLen)
                            End If
                    End Select
                End If
            Next
        End If
    End Sub

    Public Sub SetDataDesignChanger(ddiChanger As CDataDictionaryImg) Implements IWritableSession.SetDataDesignChanger
        m_ddiChanger = ddiChanger
    End Sub

    ''' <summary>
    ''' Commits the session in a fixed order. It marks the store dirty, writes everything to the off
    ''' side, and flips the signpost so that side becomes readable. It then brings the other side
    ''' level and marks the store clean. An interruption between the flip and the clean mark leaves
    ''' the flag dirty for Att_DoOpen to repair. Any failure releases all semaphores, closes side
    ''' files, disconnects the database and returns Disconnected.
    ''' </summary>
    Protected Overridable Function UpdateDiskImmageWithoutClosingWriteSemaphore_Att(ByRef sError As String) As EOkDisconnectedResult
        Dim sfOffSideLock As CSemaphoreFile
        Dim sfSignPost As CSemaphoreFile


        Dim RESULT As EDoOpenResult = EDoOpenResult.OK
        Dim bDtChanged As Boolean = False
        g_Log.Log("Write", ell.Info, "CSession_Disk_Write.DoClose - Start")
        Try
            'There aredissuse. stiull items in the memory cach tha tmay need to go to disk...
            RESULT = m_sfWrite.SetAndCommitDirtyState(EDirtyState.Dirty)
            If RESULT <> EDoOpenResult.OK Then GoTo errExit
            io_CloseSideFiles() 'close the page files before we write to them.

            ' The first pass writes only to the off side; g_bPass1 is true during this pass and
            ' set to false before the second.
            SetActiveSide(CSession_Disk.ESide.Off, EAccessMode.AccessReadWrite)
            g_bPass1 = True

            Dim zDeletedRecs As New Collection
            Dim zDeletedEiids As New Collection
            ' The deleted records and instances collected here are reused by the second pass when
            ' it replays writes instead of copying files.
            m_dbs.PrepareAndCommitElementInstanceChanges_ex(zDeletedEiids, zDeletedRecs)


            If m_zElementFileChanges IsNot Nothing Then
                WriteElementFileChangesToDisk_io(m_zElementFileChanges)
            End If

            ' Schema changes are applied before the format check below, which rebuilds instance
            ' files for types that carry an old definition.
            If m_ddiChanger IsNot Nothing Then
                m_ddiChanger.ApplyChangesToTypes_AR(m_dbs.m_DataDictionary)
                m_ddiChanger = Nothing
                m_dbs.CleanElementTree() 'failing to clean the tree after schema changes can cause confusions. like fields on the left hand window still try to use fldefs that dont exist anymore.
            End If

            Ex_EnsureElementTypeFileFormatIsUpToDate(ESidePhase.PhaseSideA)

            ' The file version is raised only when the dictionary changed. bDtChanged then makes
            ' the second pass copy whole changed files instead of replaying writes.
            If m_dbs.m_DataDictionary.p_bDirty Then
                m_dbs.m_DataDictionary.IncFileVersionSync()
                Dim changor As CChangor_Seekable
                changor = OpenDataDictionaryChangor_io()
                m_dbs.m_DataDictionary.SynchronizeToDisk_ex(changor)
                bDtChanged = True
            End If

            ' Closing the side files returns the files changed in this pass; that list drives both
            ' the recovery file and the copy.
            Dim zFilsChangeFiles As Collection = io_CloseSideFiles() ' - flush the changes from the pages to the side.
            g_Log.Log("Write", ell.Info, "CSession_Disk_Write.DoClose - Change Sides")
            ' The signpost is written under a write lock. After this, readers see the side that
            ' was just written.
            RESULT = m_StorageFile.OpenSemaphoreFile_Att(ESemaphore.SignPost, ELockType.Write, EOpenSpeed.Slow_Cancelable, sfSignPost, EDisconnectOnFail.No)
            If RESULT <> EDoOpenResult.OK Then GoTo errExit
            RESULT = sfSignPost.WriteReadableSide(p_iOffSide)
            If RESULT <> EDoOpenResult.OK Then GoTo errExit
            ' From here p_iReadableSide names the side just written, and the lock, recovery file
            ' and copies below work against p_iOffSide.
            p_iReadableSide = p_iOffSide
            If CSemaphoreFile.CloseSemaphoreFile(sfSignPost) <> EOkDisconnectedResult.OK Then
                RESULT = EDoOpenResult.DisonnectableError
                GoTo errExit
            End If


            Dim bLockedMirror As Boolean = True
            ' If the off side's read lock cannot be got, updating that side is deferred rather
            ' than failing the close.
            RESULT = m_StorageFile.OpenSemaphoreFile(m_StorageFile.m_sFileSideReadSemaphore(p_iOffSide), ELockType.Write, EOpenSpeed.Slow_NonCancelable, sfOffSideLock)

            ' Only a Failed result leads to a recovery file; any other non-OK result goes to
            ' errExit at the check below.
            If RESULT = EDoOpenResult.Failed Then

                g_Log.Log("Coms", ell.Er, "Unable to lock mirror. Creating recovery file")
                ' The file is named for the new readable side, which is where Att_DoOpen looks for
                ' it. Each changed file name is written on its own line.
                Dim swOutPut As StreamWriter = SafeOpenStreamWriter(m_StorageFile.m_sFileDirtyRecordSide(p_iReadableSide), EOpenStyle.Overwrite)
                g_Log.IncIndent()
                'runn past the file writing lik ehte side without waitting and write a recovery disk instructin file
                If swOutPut IsNot Nothing Then
                    For Each sLine As String In zFilsChangeFiles
                        g_Log.Log("Coms", ell.Er, sLine)
                        swOutPut.WriteLine(sLine)
                    Next
                    ' If the file is written, the close counts as successful with the flag left
                    ' dirty and no mirror lock held. If it is not, RESULT stays Failed and the
                    ' session disconnects.
                    If SafeCloseSreamWriter(swOutPut) Then
                        RESULT = EDoOpenResult.OK
                        bLockedMirror = False
                    End If
                End If
                g_Log.DecIndent()
            End If
            If RESULT <> EDoOpenResult.OK Then GoTo errExit
            If bLockedMirror Then
                SetActiveSide(CSession_Disk.ESide.Off, EAccessMode.AccessReadWrite)
                g_bPass1 = False
                ' After a dictionary change, the changed files are copied whole from the new
                ' readable side. Otherwise the same changes are written again onto the off side.
                If bDtChanged Then
                    sError = SafeCopySideFiles(zFilsChangeFiles, p_iReadableSide, p_iOffSide)
                    If sError <> "" Then GoTo errExit
                Else ' write only the fiels that would need to change.

                    ' Replays deleted record headers, deleted instances, instance file headers,
                    ' the dictionary if it is still dirty, and the element file changes.
                    m_dbs.m_DataDictionary.Ex_WriteDeletedRecHeaders(zDeletedRecs)

                    For Each eiid As CElement In zDeletedEiids 'DONT USE CONTAINSKEY - WE DONT WANT TO HAVE TO CREAte A oKEY UP FRONT.
                        eiid.Ex_WriteToDisk(Nothing)
                    Next
                    m_dbs.m_DataDictionary.Ex_WriteInstanceFileHeaders()

                    If m_dbs.m_DataDictionary.p_bDirty Then
                        Dim changor As CChangor_Seekable
                        changor = OpenDataDictionaryChangor_io()
                        m_dbs.m_DataDictionary.SynchronizeToDisk_ex(changor)
                    End If

                    If m_zElementFileChanges IsNot Nothing Then
                        WriteElementFileChangesToDisk_io(m_zElementFileChanges)
                    End If
                    io_CloseSideFiles()
                End If
                ' The flag is set to clean only after both sides match; the off-side lock is
                ' released after that.
                RESULT = m_sfWrite.SetAndCommitDirtyState(EDirtyState.Clean)
                If RESULT <> EDoOpenResult.OK Then GoTo errExit

                If CSemaphoreFile.CloseSemaphoreFile(sfOffSideLock) <> EOkDisconnectedResult.OK Then
                    RESULT = EDoOpenResult.DisonnectableError
                    GoTo errExit
                End If
            End If
            ' In-memory dirty flags are cleared only after both passes succeed; the error path
            ' leaves them untouched.
            m_dbs.m_DataDictionary.CleanAll()

            For Each eiid As CElement In zDeletedEiids
                eiid.SetRecAsClean()
            Next
            m_ddiChanger = Nothing
            g_Log.Log("Write", ell.Info, "CSession_Disk_Write.DoClose - End")
        Catch eIO As IOException
            RESULT = EDoOpenResult.DisonnectableError
            GoTo errExit
        Catch eDisk As CException_DbDisconnected
            RESULT = EDoOpenResult.DisonnectableError
            GoTo errExit
        End Try

        Return EOkDisconnectedResult.OK

errExit:
        ' The write semaphore is closed here as well, so a failed update leaves the session
        ' holding no locks.
        CSemaphoreFile.CloseSemaphoreFile(m_sfWrite)
        CSemaphoreFile.CloseSemaphoreFile(sfSignPost)
        CSemaphoreFile.CloseSemaphoreFile(sfOffSideLock)
        SafeCloseSideFiles()

        m_dbs.DisconnectFromDiskError()
        m_ddiChanger = Nothing
        Return EOkDisconnectedResult.Disconnected

    End Function

    ''' <summary>
    ''' Runs the instance file format check for every element type in the data dictionary.
    ''' </summary>
    Friend Sub Ex_EnsureElementTypeFileFormatIsUpToDate(ByVal SidePhase As ESidePhase)
        Dim et As CElementType
        Dim iter As IDictionaryEnumerator

        iter = m_dbs.m_DataDictionary.m_zTypes.GetEnumerator()
        While (iter.MoveNext())
            et = iter.Current
            EnsureInstanceFileFormatIsUptodate_ex(et, SidePhase)
        End While

    End Sub


    ''' <summary>
    ''' Throws IOException when no stream comes back, so a missing file is handled the same way as a
    ''' disk error.
    ''' </summary>
    Private Function GetElementFileSeekableAccessor_io(ByVal et As CElementType) As CAccessor_Seekable
        Dim fs As FileStream

        fs = OpenElementSideFilestream(et)
        If (fs Is Nothing) Then
            Throw New IOException()
        End If
        Return New CAccessor_Seekable(fs)

    End Function

    ''' <summary>
    ''' Rebuilds an instance file when the type has an old definition or m_idSessionHeaderSynched is
    ''' -2. A new header goes to a temp file. With an old definition, every record is copied from
    ''' the old layout into the new one. The temp file then replaces the real file, which is
    ''' reopened. Errors close the temp changor and throw CException_DbDisconnected; an IOException
    ''' also disconnects the database first.
    ''' </summary>
    Private Sub EnsureInstanceFileFormatIsUptodate_ex(ByVal et As CElementType, ByVal SidePhase As ESidePhase)
        Dim changor As CChangor_Seekable_Closeable

        Try
            If (et.m_etdOld IsNot Nothing) Or (et.m_idSessionHeaderSynched = -2) Then
                'Create a new Instance file.
                et.EnsureFileHeaderInitialized_io(Me)
                et.m_tmParent.p_bDirty = True
                et.m_sTmpFile = GetElementTypeFileFullPath(et.m_uid) & "t"
                ' FileShare.None gives this stream exclusive access. OpenOrCreate reuses any
                ' leftover temp file, which is then written from offset 0.
                Dim fs As New FileStream(et.m_sTmpFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)

                changor = New CChangor_Seekable_Closeable(fs)
                changor.SeekTo_io(0)

                et.Ex_WriteInstanceFileHeader(changor)

                If et.m_etdOld IsNot Nothing Then
                    Dim RelocatedAccessor As CAccessor_Seekable
                    RelocatedAccessor = GetElementFileSeekableAccessor_io(et)
                    Dim KeyFieldDef As CField
                    KeyFieldDef = Nothing

                    Dim bGenerateNewKey As Boolean
                    ' A new key is generated only when the type has become keyed. Old unkeyed and
                    ' new keyed gives (True Xor False) And True = True; both keyed gives False.
                    bGenerateNewKey = (et.p_bIsKeyed Xor et.m_etdOld.p_bIsKeyed) And et.p_bIsKeyed

                    ' The new field set reuses the old set's field object for every field id
                    ' present in both. Reading a record into FieldsFromOldEt therefore also fills
                    ' those fields for the write from FieldsBasedOnNewEt.
                    Dim FieldsFromOldEt As Dictionary(Of Integer, CField) = CElement.gInstanciateEmptyFieldsFromType(Nothing, et.m_etdOld, "")
                    Dim FieldsBasedOnNewEt As New Dictionary(Of Integer, CField)

                    For Each FieldDef As CFieldDef In et.m_ElementTypeDef.p_zFieldDefs

                        Dim field As CField
                        field = Nothing
                        If FieldsFromOldEt.ContainsKey(FieldDef.m_fid) Then
                            field = FieldsFromOldEt.Item(FieldDef.m_fid)
                        End If

                        ' Fields added to the type get their default, which is the same for every
                        ' record because they are never read from disk.
                        If field Is Nothing Then
                            field = New CField(p_db, FieldDef)
                            field.SetWithDefault()
                        End If
                        FieldsBasedOnNewEt.Add(FieldDef.m_fid, field)
                        If field.p_bIsKey And bGenerateNewKey Then
                            KeyFieldDef = field
                        End If

                    Next

                    Dim sKey As String = Nothing

                    Dim HeadData As New CHeaderData
                    ' Each record is read at the old definition's start offset and written at the
                    ' new definition's offset for the same index, so record numbers are kept.
                    For i_iRecNo As Integer = 0 To et.m_iNumberOfRecords - 1
                        g_Log.Log("Write", ell.Info, "Rec " & i_iRecNo.ToString().Trim())
                        g_Log.IncIndent()
                        Dim iRecNo As Integer
                        Dim recflags As ERecType
                        Dim iBlockCount As Integer
                        Dim iFirstBlock As Integer
                        RelocatedAccessor.SeekTo_io(et.m_etdOld.p_StartOfRecordd(i_iRecNo))
                        recflags = CElementType.ReadRec_io(RelocatedAccessor, iRecNo, HeadData, iFirstBlock, iBlockCount)
                        Dim FieldDatas As EElementFlags
                        Select Case recflags
                            Case ERecType.Loaded
                                RelocatedAccessor.SeekTo_io(et.m_etdOld.p_StartOfRecordd(i_iRecNo) + 120L)
                                CElement.ReadElementDataFromDisk_io(p_db, RelocatedAccessor, FieldDatas, FieldsFromOldEt, Nothing, EVerify.No)

                                If KeyFieldDef IsNot Nothing Then
                                    ' The generated key is the type name followed by the record
                                    ' number: a type named Item at record 7 gets "Item7". A
                                    ' loaded, occupied instance in memory is given the same key.
                                    KeyFieldDef.p_flstr = et.p_sName & iRecNo.ToString()
                                    Dim eNewSynchedInstantiation As CEIID
                                    eNewSynchedInstantiation = et.GetExistingEiid(iRecNo)
                                    If (eNewSynchedInstantiation IsNot Nothing) Then
                                        If eNewSynchedInstantiation.p_bIsOccupied Then
                                            eNewSynchedInstantiation.p_e.p_sKey = KeyFieldDef.p_flstr
                                        End If
                                    End If
                                End If

                                changor.SeekTo_io(et.m_ElementTypeDef.p_StartOfRecordd(i_iRecNo))
                                CElementHeader.WriteLoadedRecHeader_io(changor, HeadData, iRecNo)
                                changor.SeekTo_io(et.m_ElementTypeDef.p_StartOfRecordd(i_iRecNo) + 120L)

                                CElement.WriteElementDataToDiskk_WithoutGlobalization_ex(p_db, changor, FieldDatas, FieldsBasedOnNewEt, Nothing)


                            ' Empty records are written back as deleted records with the same
                            ' first block and block count.
                            Case ERecType.Empty
                                changor.SeekTo_io(et.m_ElementTypeDef.p_StartOfRecordd(i_iRecNo))
                                CElementType.io_WriteDeletedElementRecordd(changor, iFirstBlock, iBlockCount)
                            Case Else
                                gAssert(False, "file corruption")
                        End Select
                        g_Log.DecIndent()

                    Next i_iRecNo
                    ' The stream on the old file is closed before that file is deleted and
                    ' replaced.
                    io_CloseElementFile(et.m_uid)
                End If


                changor.close_io()

                Dim sNewFile As String = GetElementTypeFileFullPath(et.m_uid)
                ' The old file is deleted first because Rename does not overwrite an existing
                ' file.
                SafeKill(sNewFile)
                Rename(et.m_sTmpFile, sNewFile)
                et.m_sTmpFile = ""
                et.m_etdOld = Nothing

                ' Reopens the side stream on the rebuilt file so later writes in this session go
                ' to it.
                OpenElementSideFilestream(et)
            End If

        Catch eIO As IOException
            p_db.Disconnect("Disk access error")
            GoTo errExit
        Catch eDisk As CException_DbDisconnected
            GoTo errExit
        End Try

        Exit Sub
errExit:
        If changor IsNot Nothing Then changor.SafeClose()
        Throw New CException_DbDisconnected()
    End Sub

    ''' <summary>
    ''' Unique keys are assigned before the base close actions run.
    ''' </summary>
    Friend Overrides Sub PreCloseActions()
        FlushListOfEiidsRequiringUniueKey_AW()

        MyBase.PreCloseActions()
    End Sub

    ''' <summary>
    ''' Runs the disk update, and closes the write semaphore only if the update succeeded; on
    ''' failure it was already closed in errExit. The database's write session reference is cleared
    ''' either way, no semaphore files should remain held, and the result is True only on full
    ''' success.
    ''' </summary>
    Protected Overrides Function Att_DoClose(ByRef sError As String) As Boolean

        Dim RESULT As EOkDisconnectedResult = EOkDisconnectedResult.OK


        'There aredissuse. stiull items in the memory cach tha tmay need to go to disk...
        RESULT = UpdateDiskImmageWithoutClosingWriteSemaphore_Att(sError)

        If RESULT = EOkDisconnectedResult.OK Then
            If CSemaphoreFile.CloseSemaphoreFile(m_sfWrite) <> EOkDisconnectedResult.OK Then RESULT = EOkDisconnectedResult.Disconnected
        End If
        m_dbs.m_writesession = Nothing
        gAssert(m_StorageFile.m_zSemaphorFiles.Count = 0, "")
        Return RESULT = EOkDisconnectedResult.OK
    End Function

    Public Sub New(ByVal envContext As calc.IEnv, ByVal db As CDataBase, ByVal Storage_File As CStorage_File)
        MyBase.New(envContext, db, Storage_File)
    End Sub

    Public Overrides ReadOnly Property p_SessionType() As ESessionType
        Get
            Return ESessionType.Write
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the unique key handler, which holds the list until it is flushed.
    ''' </summary>
    Public Sub AddToListOfEiidsRequiringUniueKey_AW(ByVal eiid As CEIID) Implements IWritableSession.AddToListOfEiidsRequiringUniueKey_AW
        m_UniqueKeyHandler.AddToListOfEiidsRequiringUniueKey_AW(eiid)
    End Sub

    Public Sub FlushListOfEiidsRequiringUniueKey_AW() Implements IWritableSession.FlushListOfEiidsRequiringUniueKey_AW
        m_UniqueKeyHandler.FlushListOfEiidsRequiringUniueKey_AW()

    End Sub


    ''' <summary>
    ''' Returns a changor positioned at offset 0 of the element file, where header changes are
    ''' written.
    ''' </summary>
    Friend Function GetElmentFileHeaderChangor_io(et As CElementType) As CChangor_Seekable
        Dim fs As FileStream

        fs = OpenElementSideFilestream(et)
        If (fs Is Nothing) Then
            Throw New IOException()
        End If
        GetElmentFileHeaderChangor_io = New CChangor_Seekable(fs)
        GetElmentFileHeaderChangor_io.SeekTo_io(0)
    End Function


    ''' <summary>
    ''' Turns an IOException into a database disconnect followed by CException_DbDisconnected; other
    ''' exceptions pass through unchanged.
    ''' </summary>
    Public Function GetElmentFileHeaderChangor_ex(et As CElementType) As CChangor Implements IWritableSession.GetElmentFileHeaderChangor_ex
        Try
            Return GetElmentFileHeaderChangor_io(et)
        Catch ex As System.IO.IOException
            m_dbs.DisconnectFromDiskError()

            Throw New CException_DbDisconnected
        End Try
    End Function

    ''' <summary>
    ''' Positioned at offset 0 so SynchronizeToDisk_ex writes the dictionary from the start of its
    ''' side file.
    ''' </summary>
    Public Function OpenDataDictionaryChangor_io() As CChangor_Seekable
        Dim file As FileStream = OpenDataDictionarySideFileStream_io()

        OpenDataDictionaryChangor_io = New CChangor_Seekable(file)
        OpenDataDictionaryChangor_io.SeekTo_io(0)
    End Function

    ''' <summary>
    ''' The seek position comes from GetBlockValues for the record and its changed bits; the offset
    ''' it also returns is not used here.
    ''' </summary>
    Friend Function GetElementRecChangor_io(et As CElementType, iRec As Integer, RecBits As ERecBits) As CChangor_Seekable
        Dim fs As FileStream

        fs = OpenElementSideFilestream(et)
        If (fs Is Nothing) Then
            Throw New IOException()
        End If

        Dim iOffset As Integer
        Dim RecStart As Long
        GetElementRecChangor_io = New CChangor_Seekable(fs)
        iOffset = 0
        RecStart = 0
        et.GetBlockValues(iRec, RecBits, RecStart, iOffset)
        GetElementRecChangor_io.SeekTo_io(RecStart)
    End Function

    ''' <summary>
    ''' Same disconnect handling as the header variant, applied to record changors.
    ''' </summary>
    Public Function GetElementRecChangor_ex(et As CElementType, iRec As Integer, RecBits As ERecBits) As CChangor_Seekable Implements IWritableSession.GetElementRecChangor_ex
        Try
            Return GetElementRecChangor_io(et, iRec, RecBits)
        Catch ex As System.IO.IOException
            m_dbs.DisconnectFromDiskError()

            Throw New CException_DbDisconnected
        End Try
    End Function

End Class
End Namespace
