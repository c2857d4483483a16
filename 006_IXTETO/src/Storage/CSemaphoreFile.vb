' Wraps one semaphore file in a FileStream with a reader and, for writable streams, a writer, and
' keeps its path registered in the parent storage's m_zSemaphorFiles while open. Open chooses
' access and sharing from the lock type, gets the stream directly or through the parent's waiting
' open, and registers the instance. Close and CloseSemaphoreFile undo this through close_io. The
' readable-side and dirty-state accessors use the first byte, and Seek_io, FileGet_io and
' FilePut_io move through the file as Int32 values.
Imports System.Threading
Imports System.IO
Imports IXTETO.general
Imports IXTETO.Element


Namespace Storage
Friend Class CSemaphoreFile
    ''' <summary>
    ''' The reader and writer both wrap this one stream, so a seek through any of them moves the
    ''' position for all three.
    ''' </summary>
    Private m_fs As FileStream = Nothing
    Private m_bw As BinaryWriter = Nothing
    Private m_br As BinaryReader = Nothing


    Friend m_sFile As String = ""
    Friend m_storageParent As CStorage_File
    ''' <summary>
    ''' Stores the side as one byte at offset 0, the same byte the dirty state uses, so each value
    ''' overwrites the other. The value must be 0 to 255 for the byte conversion, and a Write lock
    ''' is needed because m_bw exists only for writable streams.
    ''' </summary>
    Public Function WriteReadableSide(ByVal iReadableSide As Integer) As EDoOpenResult
        Try
            m_bw.Seek(0, SeekOrigin.Begin)

            m_bw.Write(CType(iReadableSide, Byte))
        Catch ios As IOException
            Return EDoOpenResult.DisonnectableError
        End Try
        Return EDoOpenResult.OK
    End Function

    ''' <summary>
    ''' Any exception, including reading past the end of an empty file, is reported as
    ''' DisonnectableError.
    ''' </summary>
    Public Function GetReadableSide(ByRef iReadableSide As Integer) As EDoOpenResult
        Try
            m_br.BaseStream.Seek(0, SeekOrigin.Begin)

            iReadableSide = m_br.ReadByte
        Catch ex As Exception
            Return EDoOpenResult.DisonnectableError
        End Try
        Return EDoOpenResult.OK
    End Function



    Public Function SetAndCommitDirtyState(ByVal DirtyState As EDirtyState) As EDoOpenResult
        Try
            m_bw.Seek(0, SeekOrigin.Begin)

            m_bw.Write(CType(DirtyState, Byte))


            ' Flushing pushes the buffered byte to the file before OK is returned.
            m_fs.Flush()


        Catch ios As IOException
            Return EDoOpenResult.DisonnectableError
        End Try
        Return EDoOpenResult.OK
    End Function


    Public Function GetDirtyState(ByRef DirtyState As EDirtyState) As EDoOpenResult
        Try
            m_br.BaseStream.Seek(0, SeekOrigin.Begin)

            DirtyState = CType(m_br.ReadByte, EDirtyState)
        Catch ex As Exception
            Return EDoOpenResult.DisonnectableError
        End Try
        Return EDoOpenResult.OK
    End Function

    ''' <summary>
    ''' FileGet_io and FilePut_io work at the position set by Seek_io and advance it by four bytes;
    ''' their exceptions reach the caller.
    ''' </summary>
    Public Sub FileGet_io(ByRef iInt32 As Int32)
        iInt32 = m_br.ReadInt32
    End Sub

    Public Sub FilePut_io(ByVal iInt32 As Int32)
        m_bw.Write(iInt32)
    End Sub

    Public Sub Seek_io(ByVal iSeek As Integer)

        m_fs.Seek(CLng(iSeek), SeekOrigin.Begin)
    End Sub

    ''' <summary>
    ''' Clears the caller's reference even when closing fails, so a second call finds Nothing and
    ''' returns OK.
    ''' </summary>
    Public Shared Function CloseSemaphoreFile(ByRef SemaphoreFile As CSemaphoreFile) As EOkDisconnectedResult
        Dim result As EOkDisconnectedResult = EOkDisconnectedResult.OK
        If SemaphoreFile IsNot Nothing Then
            result = SemaphoreFile.Close()
        End If
        SemaphoreFile = Nothing
        Return result
    End Function
    ''' <summary>
    ''' Any exception from close_io, including the IOException for a stream that was never opened,
    ''' becomes Disconnected.
    ''' </summary>
    Public Function Close() As EOkDisconnectedResult
        Dim result As EOkDisconnectedResult = EOkDisconnectedResult.OK

        Try
            Me.close_io()
        Catch ex As Exception
            result = EOkDisconnectedResult.Disconnected
        End Try
        Return result
    End Function


    Public Sub New(ByVal sFile As String, ByVal storageParent As CStorage_File)
        m_sFile = sFile
        m_storageParent = storageParent
    End Sub
    Friend Function Open(ByVal LockType As ELockType, ByVal OpenSpeed As EOpenSpeed) As EDoOpenResult

        Dim access As System.IO.FileAccess
        Dim share As System.IO.FileShare
        Dim result As EDoOpenResult = EDoOpenResult.OK

        ' Read locks let other openers read but not write; Write locks take read-write access and
        ' refuse all sharing.
        Select Case LockType
            Case ELockType.Read
                access = System.IO.FileAccess.Read
                share = System.IO.FileShare.Read
            Case ELockType.Write
                access = System.IO.FileAccess.ReadWrite
                share = System.IO.FileShare.None
        End Select

        g_Log.Log("Coms", ell.Verbose, m_storageParent.m_sLabel + "- Opening semaphore '" + m_sFile + "'")
        ' Quick tries once and fails at once if the file is locked or missing; the slow modes
        ' leave the waiting to the parent storage.
        Select Case OpenSpeed
            Case EOpenSpeed.Quick
                Try
                    m_fs = New FileStream(m_sFile, FileMode.Open, access, share)

                Catch ex As Exception
                    m_fs = Nothing
                    result = EDoOpenResult.Failed
                End Try

            Case EOpenSpeed.Slow_Cancelable
                result = m_storageParent.WaitOpen(m_sFile, FileMode.Open, access, share, m_fs)

            Case EOpenSpeed.Slow_NonCancelable
                result = m_storageParent.WaitOpen_NonCancelable(m_sFile, FileMode.Open, access, share, m_fs)

            Case Else
                gStop()
                result = m_storageParent.WaitOpen_NonCancelable(m_sFile, FileMode.Open, access, share, m_fs)
        End Select

        ' m_bw stays Nothing for read-only streams, so the writing methods need a Write lock.
        If m_fs IsNot Nothing Then
            m_br = New BinaryReader(m_fs)
            If m_fs.CanWrite Then
                m_bw = New BinaryWriter(m_fs)
            End If
        End If
        ' Registering by path only on success allows one open semaphore per path in a parent, and
        ' close_io expects the entry to be present.
        If result = EDoOpenResult.OK Then
            gAssert(Not m_storageParent.m_zSemaphorFiles.Contains(m_sFile), "")
            m_storageParent.m_zSemaphorFiles.Add(Me, m_sFile, Nothing, Nothing)
        Else
            g_Log.Log("Coms", ell.MoreInfo, "Failed")
        End If
        Return result
    End Function


    Public Sub close_io()
        gAssert(m_storageParent.m_zSemaphorFiles.Contains(m_sFile), "")
        ' The entry is removed before closing, so the path is unregistered even if the stream
        ' close then throws.
        m_storageParent.m_zSemaphorFiles.Remove(m_sFile)
        If m_fs IsNot Nothing Then
            g_Log.Log("Coms", ell.Verbose, m_storageParent.m_sLabel + "- Closing sempaphore - " + m_sFile)
            Try
                m_fs.Close()
            Catch e As System.Exception
                g_Log.Log("Coms", ell.Er, "Failed Failed Failed Failed Failed Failed Failed Failed ")
                Throw e
            End Try
        Else
            Throw New IOException
        End If


    End Sub

End Class
End Namespace
