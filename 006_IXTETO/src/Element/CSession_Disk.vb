' Implements a disk-backed session that reads element records and the data dictionary from one of
' two numbered sides, 0 or 1. The active side and access mode are set through SetActiveSide, and
' each file path is then taken from the storage file object at the active side's index.
' Element-type streams are opened lazily and cached in a dictionary, and the data dictionary
' stream is cached in a single field. Every accessor handed out wraps one of these shared streams
' and is first moved to the wanted offset. Streams stay open until io_CloseSideFiles or
' io_CloseElementFile, so the side and access mode should be set before the first open, or the
' files closed and reopened after changing them.
Namespace Element
Friend MustInherit Class CSession_Disk
    Inherits CSession


    ''' <summary>
    ''' Supplies the per-side directory and data dictionary paths. It is set once in the
    ''' constructor.
    ''' </summary>
    Protected m_StorageFile As IXTETO.Storage.CStorage_File
    ''' <summary>
    ''' Cache of open element-type streams. Str gives a leading space for non-negative numbers, so
    ''' uid 7 is keyed as " 7". Every add, lookup and remove here uses Str, so the keys agree.
    ''' </summary>
    Private m_zOpenFileHandls As New Dictionary(Of String, System.IO.FileStream)
    ''' <summary>
    ''' Opened on first use by OpenDataDictionarySideFileStream_io and set back to Nothing only by
    ''' CloseDataDesignSideFileStream_io.
    ''' </summary>
    Private m_fsDataDictionarySideFile As System.IO.FileStream
    ''' <summary>
    ''' Physical index of the readable side; p_iOffSide is derived from it.
    ''' </summary>
    Private m_iReadableSide As Integer = 0
    ''' <summary>
    ''' Index into m_StorageFile's path arrays that is used whenever a file path is built.
    ''' </summary>
    Private m_iActiveSide As Integer = 0
    ''' <summary>
    ''' Read on every open to choose the FileAccess and FileShare values; streams already cached
    ''' keep the mode they were opened with.
    ''' </summary>
    Private m_AccessMode As general.EAccessMode = general.EAccessMode.AccessReadOnly

    ''' <summary>
    ''' Logical sides, turned into a physical index 0 or 1 through the default property p_iSide.
    ''' </summary>
    Enum ESide
        Readble = 0
        Off = 1
    End Enum

    ''' <summary>
    ''' The logical side is resolved once, at call time, so a later change to p_iReadableSide does
    ''' not move the active side. Streams that are already open are left untouched.
    ''' </summary>
    Public Sub SetActiveSide(ByVal Side As ESide, ByVal AccessMode As general.EAccessMode)
        m_iActiveSide = p_iSide(Side)
        m_AccessMode = AccessMode
    End Sub
    Public ReadOnly Property p_iActiveSide() As Integer
        Get
            Return m_iActiveSide
        End Get
    End Property
    Public Property p_iReadableSide() As Integer
        Get
            Return m_iReadableSide
        End Get
        Set(ByVal Value As Integer)
            m_iReadableSide = Value
        End Set
    End Property
    ''' <summary>
    ''' Always the other index. Readable 0 gives 1, and readable 1, or any other value, gives 0.
    ''' </summary>
    Public ReadOnly Property p_iOffSide() As Integer
        Get
            If m_iReadableSide = 0 Then
                Return 1
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Translates an internal open result into the public result. A disconnectable error also
    ''' disconnects the database as a side effect. A value not listed reaches gStop and is reported
    ''' as GeneralFailure.
    ''' </summary>
    Public Function DorToEor(ByVal dor As general.modGeneral.EDoOpenResult) As general.EOpenResult

        Select Case dor

            Case general.modGeneral.EDoOpenResult.OK
                Return general.EOpenResult.OK
            Case general.modGeneral.EDoOpenResult.Failed
                Return general.EOpenResult.GeneralFailure
            Case general.modGeneral.EDoOpenResult.CancelledByUser
                Return general.EOpenResult.CancelledByUser
            Case general.modGeneral.EDoOpenResult.DisonnectableError
                m_dbs.DisconnectFromDiskError()
                Return general.EOpenResult.Disconnected
        End Select
        general.modGeneral.gStop()
        Return general.EOpenResult.GeneralFailure
    End Function
    ''' <summary>
    ''' Throws IOException when the type uid is unknown. A Nothing or empty record list means every
    ''' record from 0 to m_iNumberOfRecords - 1; for example, 3 records gives 0, 1 and 2. Otherwise
    ''' only the listed records are read. All results accumulate into one CRecValues.
    ''' </summary>
    Public Overrides Function GetRecValues_io(ByVal FieldRequest As CFieldRequest) As CRecValues

        Dim et As CElementType = m_dbs.GetElememtType(FieldRequest.m_uidEt)
        If Not (et Is Nothing) Then

            Dim EmptyFields As Dictionary(Of Integer, CField) = CElement.gInstanciateEmptyFieldsFromType( _
                    Nothing, et.m_ElementTypeDef, "")
            Dim RecValues As New CRecValues(et.m_uid)
            Dim bAllRex As Boolean = False

            If FieldRequest.m_zRecs Is Nothing Then

                bAllRex = True
            ElseIf FieldRequest.m_zRecs.Count = 0 Then

                bAllRex = True
            End If

            If bAllRex Then

                ' The record count used as the loop bound is read only after this call.
                et.EnsureFileHeaderInitialized_io(m_dbs)
                For iRec As Integer = 0 To et.m_iNumberOfRecords - 1

                    GetFieldValues_io(et, iRec, FieldRequest.m_zFieldIndexes, RecValues)
                Next
            Else
                For Each rec As CRec In FieldRequest.m_zRecs

                    GetFieldValues_io(et, rec.m_iRec, FieldRequest.m_zFieldIndexes, RecValues)
                Next
            End If

            Return RecValues

        Else
            Throw New System.IO.IOException()
        End If
    End Function
    ''' <summary>
    ''' Builds a fresh set of default-valued fields on each call, so values from an earlier record
    ''' cannot carry over. A record that is not Loaded adds nothing. A Loaded record adds an entry
    ''' only if some requested field is not at its default or its flags are nonzero. A missing
    ''' accessor throws IOException.
    ''' </summary>
    Public Sub GetFieldValues_io(ByVal et As CElementType, ByVal iRec As Integer, _
            ByVal zFieldIndexes As Collection, ByVal RecValues As CRecValues)

        Dim EmptyFields As Dictionary(Of Integer, CField) = CElement.gInstanciateEmptyFieldsFromType( _
                Nothing, et.m_ElementTypeDef, "")

        Dim iRecType As Integer
        Dim accseek As general.CAccessor_Seekable = GetElementRecAccessor_io(et, iRec, ERecBits.HeaderAndBody)
        If (Not accseek Is Nothing) Then

            ' Saves the record start, because ReadRec_io moves the shared stream and the body
            ' offset is measured from here.
            Dim lPos As Long = accseek.Position()
            If CElementType.ReadRec_io(accseek, iRecType, Nothing, 0, 0) = ERecType.Loaded Then
                'This sets the record just after its header

                Dim bFieldsExist As Boolean
                Dim flags As EElementFlags
                Dim field As CField

                ' Positioned from the saved start, not from where the header read stopped. For
                ' example, a record starting at 4000 is read on from 4120.
                accseek.SeekTo_io(lPos + 120)

                'Read Unmarshalled part of record

                CElement.ReadElementDataFromDisk_io(m_dbs, accseek, flags, EmptyFields, Nothing, _
                        EVerify.No)

                bFieldsExist = False
                For Each fi As CFieldIndex In zFieldIndexes

                    ' Dictionary.Item throws KeyNotFoundException if a requested fid is not a
                    ' field of this type.
                    field = EmptyFields.Item(fi.m_fid)
                    If Not field.p_bIsDefaultValue Then

                        bFieldsExist = True
                    End If
                Next
                ' Nonzero flags count as stored data even when every requested field holds its
                ' default.
                If flags <> EElementFlags.None Then

                    bFieldsExist = True
                End If

                If bFieldsExist Then
                    'if we read from disk the value of at least one field, including flags which are undefined if 0.
                    Dim values As CFieldValues = RecValues.AddNewFieldValues(iRecType)
                    For Each fi As CFieldIndex In zFieldIndexes

                        field = EmptyFields.Item(fi.m_fid)
                        ' Values are keyed by the fid's text, so a fid requested twice makes
                        ' Collection.Add throw on the duplicate key.
                        values.m_zMyValues.Add(field.p_MyStorageValue, fi.m_fid.ToString)
                    Next

                    values.m_ElementFlags = flags
                End If
            End If
        Else
            Throw New System.IO.IOException()
        End If
    End Sub
    ''' <summary>
    ''' Takes the database's next id and advances it. For example, if next is 7, this session gets 7
    ''' and next becomes 8.
    ''' </summary>
    Public Sub SetSessionId()
        m_iSessionID = m_dbs.m_iNextSessionID
        m_dbs.m_iNextSessionID += 1
    End Sub
    ''' <summary>
    ''' When the dictionary version on disk equals the caller's version, the out accessor is
    ''' Nothing. Otherwise the whole side file is copied into memory, so the caller reads the new
    ''' dictionary without moving the shared stream. The fields version comes from the header of
    ''' record 0 of type uid 1 and falls back to 0 when any step is missing. Only IOExceptions
    ''' outside the inner Try become DisonnectableError.
    ''' </summary>
    Friend Function ReadOpeningVersion(ByVal iOldDataDictionaryVersion As Integer, _
            ByRef iSystemElementFieldsVersion As Integer, _
            ByRef accseekNewDataDictionary As general.CAccessor_Seekable) As general.modGeneral.EDoOpenResult

        Dim dor As general.modGeneral.EDoOpenResult = general.modGeneral.EDoOpenResult.OK

        Try

            Dim accseekOriginal As general.CAccessor_Seekable = GetDataDesignAccessor_io()
            ' GetDataDesignAccessor_io rewinds the shared stream to 0, so the version is read from
            ' the file start.
            Dim iDictionaryVersion As Integer = CDataDictionary.ReadDataDictionaryVersion_io(accseekOriginal)
            If iDictionaryVersion = iOldDataDictionaryVersion Then

                accseekNewDataDictionary = Nothing
            Else

                'Note: we don't want to exclusively open the side file here

                Dim fs As System.IO.FileStream = OpenDataDictionarySideFileStream_io()
                ' The version read just moved this same cached stream, so it is rewound before the
                ' copy.
                fs.Seek(0L, System.IO.SeekOrigin.Begin)
                Dim iLength As Integer = fs.Length
                ' Sized to the whole file. A zero-length file gives an empty array.
                Dim buffer(iLength - 1) As Byte
                fs.Read(buffer, 0, iLength)
                accseekNewDataDictionary = New general.CAccessor_Seekable(New System.IO.MemoryStream(buffer))
            End If
            'the data dictionary file is now open, if not, we are disconnected.

            'Now read the system element data version
            'Read the first record from the first file and it should be a system element header ID = 1
            Dim HeaderData As CHeaderData = New CHeaderData()

            Dim accseekSystem As general.CAccessor = Nothing

            Try
                Dim etSystem As CElementType
                ' Type uid 1 is taken as the system element type, whose first record holds the
                ' header with the fields version.
                etSystem = m_dbs.GetElememtType(1)

                If Not (etSystem Is Nothing) Then

                    accseekSystem = GetElementRecAccessor_io(etSystem, 0, ERecBits.Header)

                    If Not (accseekSystem Is Nothing) Then

                        ' ReadRec_io fills HeaderData. An Empty result means there is no header to
                        ' take a version from.
                        If CElementType.ReadRec_io(accseekSystem, 0, HeaderData, 0, 0) = ERecType.Empty Then

                            'Unlikely but the system element type file is empty
                            HeaderData = Nothing
                        Else
                            ' Read header data into memory
                        End If
                    Else
                        HeaderData = Nothing
                    End If
                Else
                    HeaderData = Nothing
                End If
            Catch ex As System.IO.IOException

                ' An IOException while reading the system header only zeroes the fields version;
                ' it does not mark the open as disconnected.
                HeaderData = Nothing
            End Try

            If Not (HeaderData Is Nothing) Then

                iSystemElementFieldsVersion = HeaderData.m_iFieldsVersion
            Else

                iSystemElementFieldsVersion = 0
            End If
        Catch ex As System.IO.IOException

            dor = general.modGeneral.EDoOpenResult.DisonnectableError
        End Try

        Return dor
    End Function
    ''' <summary>
    ''' Returns a new empty collection whatever zPrevChecks holds.
    ''' </summary>
    Public Function CheckFreeRecLinkingForAllTypes(ByVal zPrevChecks As Collection) As Collection

        Dim zChecks As New Collection

        Return zChecks
    End Function
    ''' <summary>
    ''' Each call makes a new accessor, but they all share the one cached stream and its position.
    ''' The seek to 0 is applied to that shared stream.
    ''' </summary>
    Public Function GetDataDesignAccessor_io() As general.CAccessor_Seekable

        Dim fs As System.IO.FileStream = OpenDataDictionarySideFileStream_io()
        Dim accseek As New general.CAccessor_Seekable(fs)

        accseek.SeekTo_io(0L)
        Return accseek
    End Function
    ''' <summary>
    ''' The type turns the record number and RecBits into an offset, and a new accessor over the
    ''' cached type stream is moved there. A Nothing type returns Nothing. If the stream cannot be
    ''' opened, the database has already been disconnected and IOException is thrown.
    ''' </summary>
    Public Overrides Function GetElementRecAccessor_io(ByVal et As CElementType, _
            ByVal iRec As Integer, ByVal RecBits As ERecBits, _
            Optional ByVal CacheOlderSiblngs As Storage.ECacheOlderSiblngs = Storage.ECacheOlderSiblngs.No) As general.CAccessor_Seekable

        If Not (et Is Nothing) Then

            Dim lIoBlockIndx As Long = 0
            Dim lNumIoBlocks As Integer = 0
            et.GetBlockValues(iRec, RecBits, lIoBlockIndx, lNumIoBlocks)

            Dim fsElementFile As System.IO.FileStream = OpenElementSideFilestream(et)
            If fsElementFile Is Nothing Then
                Throw New System.IO.IOException()
            End If
            Dim accseek As general.CAccessor_Seekable = New general.CAccessor_Seekable(fsElementFile)
            accseek.SeekTo_io(lIoBlockIndx)

            Return accseek
        Else
            Return Nothing
        End If
    End Function
    Protected Function OpenElementSideFilestream(ByVal et As CElementType) As System.IO.FileStream

        If Not (et Is Nothing) Then
            Return OpenElementSideFilestream(et.m_uid)
        Else

            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Read mode opens with shared read access, and read-write mode opens with read-write access
    ''' and no sharing. A cached stream is returned whatever the current mode. On a miss,
    ''' OpenOrCreate is used and the new stream is cached. Any error text disconnects the database
    ''' and returns Nothing.
    ''' </summary>
    Protected Function OpenElementSideFilestream(ByVal uidEt As Long) As System.IO.FileStream

        Dim fileAccess As System.IO.FileAccess = IO.FileAccess.Read
        Dim fileShare As System.IO.FileShare = System.IO.FileShare.Read
        If m_AccessMode = general.EAccessMode.AccessReadWrite Then

            fileAccess = System.IO.FileAccess.ReadWrite
            fileShare = System.IO.FileShare.None
        End If

        Dim fs As System.IO.FileStream

        ' fs is left Nothing on a cache miss, which sends control to the open branch below.
        If m_zOpenFileHandls.ContainsKey(Str(uidEt)) Then

            fs = m_zOpenFileHandls.Item(Str(uidEt))
        End If

        If fs Is Nothing Then

            Dim sPathFile As String = GetElementTypeFileFullPath(uidEt)
            Dim sError As String = ""
            fs = general.modGeneral.SafeOpenFileStream(sPathFile, System.IO.FileMode.OpenOrCreate, fileAccess, fileShare, sError)
            If (Not (fs Is Nothing)) Then

                m_zOpenFileHandls.Add(Str(uidEt), fs)
            Else
                sError = "Disk Access Error"
            End If

            If sError <> "" Then
                m_dbs.Disconnect("Error opening table file")
                fs = Nothing
            End If
        End If

        Return fs
    End Function
    ''' <summary>
    ''' FileMode.Open makes a missing file throw an IOException. ReadOpeningVersion catches it and
    ''' reports DisonnectableError.
    ''' </summary>
    Public Function OpenDataDictionarySideFileStream_io() As System.IO.FileStream

        Dim fileAccess As System.IO.FileAccess = IO.FileAccess.Read
        Dim fileShare As System.IO.FileShare = System.IO.FileShare.Read
        If m_AccessMode = general.EAccessMode.AccessReadWrite Then

            fileAccess = IO.FileAccess.ReadWrite
            fileShare = System.IO.FileShare.None
        End If

        If m_fsDataDictionarySideFile Is Nothing Then

            m_fsDataDictionarySideFile = New System.IO.FileStream(GetDataDictionaryFileFullPath(), System.IO.FileMode.Open, fileAccess, fileShare)
        End If

        Return m_fsDataDictionarySideFile
    End Function
    ''' <summary>
    ''' Returns whether a stream was open. io_CloseSideFiles uses this to decide whether to list the
    ''' data dictionary file.
    ''' </summary>
    Public Function CloseDataDesignSideFileStream_io() As Boolean

        Dim bClosed As Boolean = False
        If Not (m_fsDataDictionarySideFile Is Nothing) Then

            bClosed = True
            m_fsDataDictionarySideFile.Close()
            m_fsDataDictionarySideFile = Nothing
        End If
        Return bClosed
    End Function
    ''' <summary>
    ''' The base abort runs first. IOExceptions from closing are swallowed so the abort completes,
    ''' but other exception types still propagate.
    ''' </summary>
    Public Overrides Sub DoAbort()

        MyBase.DoAbort()

        Try

            io_CloseSideFiles()

        Catch ex As IO.IOException

        End Try
    End Sub
    ''' <summary>
    ''' Copies the type file into Results.m_buffer and, when results from the other side are given,
    ''' stops on any differing byte for the same type name. It then checks that the count of records
    ''' that are not Loaded matches the header's free count. Last, it walks the free list from the
    ''' youngest record. For example, a list 5 then 2 then -1 must show next-free -1 on record 5 and
    ''' 5 on record 2, end with oldest free 2, and log "5,2".
    ''' </summary>
    Friend Overrides Function DebugCheckFreeRecordLinking(ByVal et As CElementType, ByVal bPrint As Boolean, ByVal zOtherSideResults As Collection) As CSession.CRecCheckResult

        Dim Results As New CRecCheckResult

        Dim fs As System.IO.FileStream = OpenElementSideFilestream(et)
        fs.Seek(0L, System.IO.SeekOrigin.Begin)
        ' The array gets upper bound fs.Length, and the other side's buffer is sized the same way,
        ' so the lengths compared below match only for files of equal length.
        ReDim Results.m_buffer(fs.Length)
        fs.Read(Results.m_buffer, 0, fs.Length)

        Dim Other As CRecCheckResult
        If (Not (zOtherSideResults Is Nothing)) Then
            Other = zOtherSideResults.Item(et.p_sName)

            general.modGeneral.gAssert(Other.m_buffer.Length = Results.m_buffer.Length, "")

            Dim i As Integer
            For i = 0 To Other.m_buffer.Length - 1

                If Other.m_buffer(i) <> Results.m_buffer(i) Then

                    general.modGeneral.gStop()
                End If
            Next
        End If

        'Verify the file header

        Dim fh As New CTypeHeaderImg
        ' The type with this name gets only the byte comparison, with no header or free-list
        ' checks.
        If et.p_sName <> "NullElementType" Then
            Dim accseekFileHeader As general.CAccessor = GetElementFileHeaderAccessor_io(et)
            fh.io_ReadInstanceFileHeader(accseekFileHeader)
            If bPrint Then

                general.modGenerlPublic.g_Log.Log("Read", general.ell.Verbose, "Check element file - ============================'" & et.p_sName & "'")

                general.modGenerlPublic.g_Log.Log("Read", general.ell.Verbose, "   Total Number of records = " & fh.m_iNumberOfRecords.ToString())
                general.modGenerlPublic.g_Log.Log("Read", general.ell.Verbose, "   Number of free records = " & fh.m_iNumFreeRecords.ToString())
            End If

            'Loop  thru the individual recs
            Dim accseekRec As general.CAccessor
            Dim iRec As Integer

            Dim iRecsFree As Integer = 0
            Dim iRecType As ERecType
            For iRec = 0 To fh.m_iNumberOfRecords - 1

                accseekRec = GetElementRecAccessor_io(et, iRec, ERecBits.Header)
                If accseekRec Is Nothing Then
                    Throw New System.IO.IOException("Could not open type file.")
                Else

                    CElementHeader.GetRecTypeInfoFromCurrentPosition_io(accseekRec, iRecType)
                    If iRecType <> ERecType.Loaded Then

                        iRecsFree += 1
                    End If
                End If
            Next
            general.modGeneral.gAssert(iRecsFree = fh.m_iNumFreeRecords, "")

            'Now we check the linking of the free list

            Dim iOldestRec As Integer
            Dim iPrevFree As Integer = -1
            Dim iNextFree As Integer
            Dim iLinkedAccessor As general.CAccessor
            Dim zLink As String

            iRec = fh.m_irecYoungestFree
            iRecsFree = 0
            zLink = ""
            If fh.m_iNumFreeRecords > 0 Then

                ' -1 marks the end of the free list, and iPrevFree starts at -1 so the youngest
                ' record must link back to nothing.
                Do While iRec <> -1

                    If zLink <> "" Then
                        zLink &= ","
                    End If
                    zLink &= iRec.ToString()

                    iLinkedAccessor = GetElementRecAccessor_io(et, iRec, ERecBits.Header)
                    If iLinkedAccessor Is Nothing Then
                        Throw New System.IO.IOException("Connection unavailable.")
                    Else

                        iRecType = CElementType.ReadRec__io(m_dbs, iLinkedAccessor, 0, Nothing, iNextFree, iOldestRec)
                        iRecsFree += 1

                        general.modGeneral.gAssert(iNextFree = iPrevFree, "")
                        iPrevFree = iRec
                    End If

                    ' The oldest-direction link read from the current record drives the walk.
                    iRec = iOldestRec
                Loop


                'Check to see if the oldest free rec refers to the leading free rec in the link list
                general.modGeneral.gAssert(fh.m_irecOldestFree = iPrevFree, "")

                'Compare the number of recs we got from the linked list to the FreeRecs attrib on file
                general.modGeneral.gAssert(iRecsFree = fh.m_iNumFreeRecords, "")

                If bPrint Then

                    general.modGenerlPublic.g_Log.Log("Read", general.ell.Verbose, "   link list of empties = " & zLink)

                End If
            End If
        End If

        Return Results
    End Function
    ''' <summary>
    ''' Closes one cached stream and drops it, so the next open for this type reopens it with the
    ''' current side and access mode. An uncached uid is a no-op.
    ''' </summary>
    Public Sub io_CloseElementFile(ByVal uidElementType As Long)

        If m_zOpenFileHandls.ContainsKey(Str(uidElementType)) Then

            Dim fs As System.IO.FileStream = m_zOpenFileHandls.Item(Str(uidElementType))
            If Not (fs Is Nothing) Then

                fs.Close()
            End If
            m_zOpenFileHandls.Remove(Str(uidElementType))

        End If
    End Sub
    ''' <summary>
    ''' Swallows every exception, unlike DoAbort, which catches only IOException.
    ''' </summary>
    Friend Sub SafeCloseSideFiles()
        Try

            io_CloseSideFiles()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the names of the files that were open: the data dictionary file first, if it was
    ''' open, then the file name of each cached element stream. A name is still collected when its
    ''' Close throws.
    ''' </summary>
    Friend Function io_CloseSideFiles() As Collection

        Dim zBypasses As New Collection

        If CloseDataDesignSideFileStream_io() Then
            zBypasses.Add(g_sDataDictionarySideFile)
        End If

        Dim fsAssociated As System.IO.FileStream
        Dim exFirst As Exception = Nothing
        For Each handle As KeyValuePair(Of String, System.IO.FileStream) In m_zOpenFileHandls

            fsAssociated = handle.Value
            Try
                fsAssociated.Close()
            Catch ex As Exception
                If exFirst Is Nothing Then
                    exFirst = ex
                End If
            End Try
            Dim s As String = fsAssociated.Name
            ' Keeps only the text after the last backslash or slash, so "dir\x.ext" gives "x.ext". A path
            ' ending in a backslash is kept whole.
            Dim i As Integer = s.LastIndexOfAny({"\"c, "/"c})
            If i >= 0 And i < s.Length - 1 Then

                s = s.Substring(i + 1)
            End If
            zBypasses.Add(s)

        Next
        ' The cache is emptied after every Close is attempted, so the next open creates new
        ' streams. The first Close error is then raised.
        m_zOpenFileHandls = New Dictionary(Of String, System.IO.FileStream)()
        If Not (exFirst Is Nothing) Then
            Throw exFirst
        End If

        Return zBypasses
    End Function
    Public Sub New(ByVal envContext As IXTETO.calc.IEnv, ByVal db As CDataBase, _
            ByVal StorageFile As IXTETO.Storage.CStorage_File)

        MyBase.New(envContext, db)
        m_StorageFile = StorageFile
    End Sub
    ''' <summary>
    ''' Readble maps to the readable index; Off, or any other value, maps to the other index.
    ''' </summary>
    Default Public ReadOnly Property p_iSide(ByVal Side As ESide) As Integer
        Get
            If Side = ESide.Readble Then
                Return p_iReadableSide
            End If
            Return p_iOffSide
        End Get
    End Property
    Protected Function GetDataDictionaryFileFullPath() As String

        ' Indexed by the active side; for example, active side 1 gives
        ' m_sFileDataDictionarySide(1).
        Return m_StorageFile.m_sFileDataDictionarySide(p_iActiveSide)
    End Function
    Protected Function GetElementTypeFileFullPath(ByVal uidElementType As Long) As String

        ' The side directory, Str of the uid and the extension are joined directly, with no
        ' separator added.
        Return m_StorageFile.m_sPathSide(p_iActiveSide) & Str(uidElementType) & general.modGeneral.g_kstrElementTypeFilesExt
    End Function
    Public Function GetPathSide(ByVal iSide As Integer) As String

        Return m_StorageFile.m_sPathSide(iSide)
    End Function
    ''' <summary>
    ''' Rewinds the shared cached stream to the file start before wrapping it. An open failure
    ''' throws IOException.
    ''' </summary>
    Public Overloads Function GetElementFileHeaderAccessor_io(ByVal uidEt As Long) As general.CAccessor

        Dim fsElement As System.IO.FileStream
        fsElement = OpenElementSideFilestream(uidEt)
        If fsElement Is Nothing Then
            Throw New System.IO.IOException()
        End If

        fsElement.Seek(0L, IO.SeekOrigin.Begin)

        Dim accseek As New general.CAccessor(fsElement)
        Return accseek
    End Function
    Public Overrides Function GetElementFileHeaderAccessor_io(ByVal et As CElementType) As general.CAccessor

        If Not (et Is Nothing) Then

            Return GetElementFileHeaderAccessor_io(et.m_uid)
        Else

            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Collects the deleted ids of every type into one list and then checks each one. The first
    ''' check that is not OK throws IOException, and the remaining ids go unchecked.
    ''' </summary>
    Public Overrides Sub VerifyDeletedEiids_ex()

        Dim zeiids As New List(Of CEIID)
        Dim et As CElementType
        For Each et In m_dbs.m_DataDictionary.m_zTypes

            et.AddDeletedEiids(zeiids)
        Next
        For Each eiid As CEIID In zeiids

            If eiid.EnsureLoadedDeletedStateIsVallid_try(Storage.ECacheOlderSiblngs.No) <> general.ETryOpenResult.OK Then

                Throw New System.IO.IOException("Error accessing disk.")
            End If
        Next
    End Sub
End Class

End Namespace
