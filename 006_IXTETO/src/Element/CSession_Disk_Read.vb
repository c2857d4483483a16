Option Strict On
Option Explicit On 
Imports ixteto.Parser
Imports IXTETO.General
Imports IXTETO.Storage
Imports IXTETO.Calc

Namespace Element
Friend Class CSession_Disk_Read
    Inherits CSession_Disk

    '==================================================================================================================================================================================================================
    Private m_sfReadableSide As CSemaphoreFile


    '------------------------------------------------------------------------------------------------------------------------------------------------------
    'Att_DoOpen
    Friend Overrides Function Att_DoOpen(ByVal iOldDataDictionaryVersion As Integer, ByRef iSystemElementFieldsVersion As Integer, ByRef accseekNewDataDictionary As CAccessor_Seekable, ByRef sError As String) As EOpenResult
        Dim edr As EDoOpenResult = EDoOpenResult.OK

        gAssert(m_StorageFile.m_zSemaphorFiles.Count = 0, "") 'This function is called only right after opening the original DbDotDb.

        'LOCK DATABASE'S SIGNPOST SEMAPHORE.
        'Lock the signpost semaphore, determine the readable side, unlock the signpost semaphore, lock the sems semaphore of the readable side.
        'Note that the code reading or writing the file pointer in the signpost sem file does so only within the lock of the signpost semaphor.
        Dim sfSignpost As CSemaphoreFile
        edr = m_StorageFile.OpenSemaphoreFile_Att(ESemaphore.SignPost, ELockType.Read, EOpenSpeed.Slow_Cancelable, sfSignpost, EDisconnectOnFail.No)
        If edr = EDoOpenResult.OK Then

            'DETERMINE THE READABLE SIDE.
            edr = sfSignpost.GetReadableSide(Me.p_iReadableSide)
            If edr = EDoOpenResult.OK Then
                'LOCK THE SIDE FILE SEMAPHORE.
                edr = m_StorageFile.OpenSemaphoreFile(m_StorageFile.m_sFileSideReadSemaphore(Me.p_iReadableSide), ELockType.Read, EOpenSpeed.Quick, Me.m_sfReadableSide)
                If edr = EDoOpenResult.OK Then

                    'UNLOCK THE SIGNPOST SEMAPHORE.
                    'Do it last so the write side cannot get into this side again.
                    If CSemaphoreFile.CloseSemaphoreFile(sfSignpost) <> EOkDisconnectedResult.OK Then
                        edr = EDoOpenResult.DisonnectableError
                    Else
                        SetActiveSide(CSession_Disk.ESide.Readble, EAccessMode.AccessReadOnly)

                        'READ THE VERSIONS FOR DICTIONARY AND SYSTEM ELEMENT FIELD.
                        edr = ReadOpeningVersion(iOldDataDictionaryVersion, iSystemElementFieldsVersion, accseekNewDataDictionary)
                        If edr = EDoOpenResult.OK Then
                            SetSessionId()
                            Return EOpenResult.OK
                        End If
                    End If
                End If
            End If
        End If

        'Make sure the semaphore files are closed if there's an error.
        CSemaphoreFile.CloseSemaphoreFile(Me.m_sfReadableSide)
        CSemaphoreFile.CloseSemaphoreFile(sfSignpost)
        Return DorToEor(edr)
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------
    'Att_DoClose
    Protected Overrides Function Att_DoClose(ByRef sError As String) As Boolean
        Dim edr As EDoOpenResult = EDoOpenResult.OK

        Try
            'Close the main file
            io_CloseSideFiles()

            'Close the side semaphore files
            If Not (Me.m_sfReadableSide Is Nothing) Then
                Me.m_sfReadableSide.close_io()
                Me.m_sfReadableSide = Nothing
            End If

            'Clear smart pointer to occurrence of session.
            Me.m_dbs.m_readsession = Nothing

        Catch exIo As IO.IOException
            CSemaphoreFile.CloseSemaphoreFile(Me.m_sfReadableSide)

            SafeCloseSideFiles()
            edr = EDoOpenResult.DisonnectableError

        End Try

        gAssert(m_StorageFile.m_zSemaphorFiles.Count = 0, "")
        Return (DorToEor(edr) = EOpenResult.OK)
    End Function

    '==================================================================================================================================================================================================================
    'DoAbort
    Public Overrides Sub DoAbort()
        MyBase.DoAbort()

        CSemaphoreFile.CloseSemaphoreFile(Me.m_sfReadableSide)
    End Sub

    '==================================================================================================================================================================================================================
    'New
    Friend Sub New(ByVal envContext As IEnv, ByVal db As CDataBase, ByVal Storage_File As CStorage_File)
        MyBase.New(envContext, db, Storage_File)
    End Sub

    '==================================================================================================================================================================================================================
    'p_SessionType
    Public Overrides ReadOnly Property p_SessionType() As ESessionType
        Get
            Return ESessionType.REad
        End Get
    End Property

End Class

End Namespace
