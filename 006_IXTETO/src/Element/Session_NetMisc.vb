' Binary message objects exchanged with the storage server, plus client-side write buffers. Each
' message class writes its fields with WriteToBw_io in a fixed order, and its reader consumes them
' in that same order. Variable lists are framed by a True flag before each item and a single False
' at the end. CElementTypeWriteBuffer owns a file-header buffer and one CRecWriteBuffer per record
' number. Callers write into these in-memory buffers through seekable changors.
' AddElementFileChanges then turns every buffer that was actually written into a
' CElementFileChange entry.
#Region "Imports"
Imports System.IO
Imports System.Web.Services.Protocols

#End Region

#Region "Description"
'This file contains support classes for the Session_Networks.vb file and storage post modularized.
#End Region

Imports IXTETO.general
Imports IXTETO.general.modGeneral
Namespace Element

#Region "CDeletion"

    ''' <summary>
    ''' Identifies one deleted record: element type uid, record number and unique id.
    ''' </summary>
    Friend Class CDeletion
        Friend m_uidEt As Long = 0
        Friend m_iRec As Integer = 0
        Friend m_iUniqueId As Integer = 0

        Public Sub New()
        End Sub
        Public Sub New(ByVal uidEt As Long, ByVal iRec As Integer, ByVal iUniqueId As Integer)
            m_uidEt = uidEt
            m_iRec = iRec
            m_iUniqueId = iUniqueId
        End Sub

        ''' <summary>
        ''' Writes 16 bytes: Int64 type uid, then Int32 record, then Int32 unique id. LoadFromBr_io
        ''' must read them in the same order.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
            bw.Write(Me.m_uidEt)
            bw.Write(Me.m_iRec)
            bw.Write(Me.m_iUniqueId)
        End Sub
        Public Sub LoadFromBr_io(ByVal br As BinaryReader)
            Me.m_uidEt = br.ReadInt64
            Me.m_iRec = br.ReadInt32
            Me.m_iUniqueId = br.ReadInt32
        End Sub
    End Class

#End Region

#Region "CElementTypeWriteBuffer, CRecWriteBuffer"

    ''' <summary>
    ''' In-memory copy of one record of one element type. It tracks which record parts were written
    ''' so that only those parts are sent.
    ''' </summary>
    Friend Class CRecWriteBuffer
        Friend m_et As CElementType
        Friend m_iRec As Integer = 0
        ''' <summary>
        ''' Union of every RecBits value requested through GetRecChangor.
        ''' </summary>
        Friend m_recbits As ERecBits = ERecBits.none
        Friend m_bufferRec As Byte()
        Friend m_chseekRec As CChangor_Seekable
        Public Sub New(ByVal et As CElementType)
            m_et = et
        End Sub
        Public Function GetRecChangor(ByVal RecBits As ERecBits) As CChangor_Seekable
            If Me.m_chseekRec Is Nothing Then
                ' A VB array bound is the upper index, so the buffer holds p_iRecTotLen + 1 bytes,
                ' all zero initially.
                Dim buffer() As Byte = New Byte(Me.m_et.p_iRecTotLen) {}
                m_bufferRec = buffer
                Me.m_chseekRec = New CChangor_Seekable(New MemoryStream(buffer))
            End If

            ' Without the Header bit, the changor starts at byte 120; with it, the changor starts
            ' at byte 0. The bits accumulate, so a Header request followed by another part leaves
            ' both bits set.
            If Not (RecBits = ERecBits.none) Then
                If (RecBits And ERecBits.Header) = 0 Then
                    Me.m_chseekRec.SeekTo_io(120)
                Else
                    Me.m_chseekRec.SeekTo_io(0)
                End If

                m_recbits = m_recbits Or RecBits
                Return m_chseekRec
            End If
            ' A request with no bits stops here and yields Nothing.
            gStop()
            Return Nothing


        End Function
        Public Sub AddElementFileChange(ByVal zElementFileChanges As Collection)
            ' Adds a change only if a changor was created, something was written through it, and
            ' at least one part was requested.
            If Not Me.m_chseekRec Is Nothing And Not Me.m_bufferRec Is Nothing Then
                If Me.m_chseekRec.m_bWritten And Not (m_recbits = ERecBits.none) Then
                    Dim len As Integer = 0
                    Dim offset As Integer = 0
                    ' The type reports where the accumulated parts start and how many bytes they
                    ' span.
                    Me.m_et.GetRecbitsOffesetStartAndLen(m_recbits, offset, len)

                    Dim efc As New IXTETO.Storage.CElementFileChange
                    efc.m_uidEt = Me.m_et.m_uid
                    efc.m_RecBits = Me.m_recbits
                    efc.m_iRec = Me.m_iRec
                    efc.m_ChangedBit = IXTETO.Storage.EChangedBit.Rec
                    ' The part keeps its place in the record, because WriteElementFileChangesToDisk_io
                    ' writes it from the buffer at the same offset.
                    Dim buffer() As Byte = New Byte(offset + len) {}
                    efc.m_buffer = buffer
                    Dim ms As New MemoryStream(Me.m_bufferRec)
                    ms.Position = offset
                    ms.Read(efc.m_buffer, offset, len)


                    zElementFileChanges.Add(efc)
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Per element type write buffer holding the file header and the record buffers touched in this
    ''' session.
    ''' </summary>
    Friend Class CElementTypeWriteBuffer
        Friend m_et As CElementType
        Friend m_zRecWriteBuffers As New Collection

        ''' <summary>
        ''' File-header bytes, created on first request of the header changor.
        ''' </summary>
        Friend m_bufferFikeHeader() As Byte
        Friend m_chseekFileHeader As CChangor_Seekable = Nothing

        ''' <summary>
        ''' Appends the header change first when the header was written, then one change per written
        ''' record buffer, in the order the records were first touched.
        ''' </summary>
        Public Sub AddElementFileChanges(ByVal zElementFileChanges As Collection)
            If Not Me.m_chseekFileHeader Is Nothing And Not Me.m_bufferFikeHeader Is Nothing Then
                If Me.m_chseekFileHeader.m_bWritten Then
                    Dim efc As New IXTETO.Storage.CElementFileChange
                    efc.m_uidEt = Me.m_et.m_uid
                    efc.m_ChangedBit = IXTETO.Storage.EChangedBit.Header
                    ' The change references the header array itself, so later writes through the
                    ' header changor show up in it.
                    efc.m_buffer = Me.m_bufferFikeHeader
                    zElementFileChanges.Add(efc)
                End If
            End If

            Dim etwb As CRecWriteBuffer
            For Each etwb In Me.m_zRecWriteBuffers
                etwb.AddElementFileChange(zElementFileChanges)
            Next
        End Sub

        Public Sub New(ByVal et As CElementType)
            Me.m_et = et
        End Sub
        Public Function GetFileHeaderChangor_ex() As CChangor
            If Me.m_chseekFileHeader Is Nothing Then
                ' Bound 22 gives a 23-byte header buffer.
                Dim buffer(22) As Byte
                Me.m_bufferFikeHeader = buffer
                Me.m_chseekFileHeader = New CChangor_Seekable(New MemoryStream(buffer))
            End If
            ' Every caller gets the changor rewound to the start, even when it already existed.
            Me.m_chseekFileHeader.SeekTo_io(0)
            Return Me.m_chseekFileHeader

        End Function
        ''' <summary>
        ''' Record buffers are keyed by the record number as a string, so each record is buffered
        ''' once per element type.
        ''' </summary>
        Public Function GetElementRecChangor_ex(ByVal iRec As Integer, ByVal RecBits As ERecBits) As CChangor_Seekable

            Dim etwb As CRecWriteBuffer
            Dim sKey As String
            sKey = iRec.ToString
            If Me.m_zRecWriteBuffers.Contains(sKey) Then
                etwb = CType(Me.m_zRecWriteBuffers(sKey), CRecWriteBuffer)
            Else
                etwb = New CRecWriteBuffer(Me.m_et)
                ' The record number is set only when the buffer is created; later lookups reuse
                ' it.
                etwb.m_iRec = iRec
                Me.m_zRecWriteBuffers.Add(etwb, sKey)
            End If
            Return etwb.GetRecChangor(RecBits)

        End Function

    End Class

#End Region

#Region "Storage Changes"

    ''' <summary>
    ''' Record number and unique id pair, written as two Int32 values and read back in the same
    ''' order.
    ''' </summary>
    Friend Class CRec
        Friend m_iRec As Integer = 0
        Friend m_iUniqueId As Integer = 0

        Public Sub New(ByVal iRec As Integer, ByVal iUniqueId As Integer)
            m_iRec = iRec
            m_iUniqueId = iUniqueId
        End Sub
        Public Sub New(ByVal br As BinaryReader)
            m_iRec = br.ReadInt32
            m_iUniqueId = br.ReadInt32
        End Sub

        Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
            bw.Write(Me.m_iRec)
            bw.Write(Me.m_iUniqueId)
        End Sub

    End Class

    ''' <summary>
    ''' Field id with its storage type. The type is sent as an Int32 and cast back on read.
    ''' </summary>
    Friend Class CFieldIndex
        Friend m_valueType As EStorageType
        Friend m_fid As Integer = 0

        Public Sub New(ByVal valueType As EStorageType, ByVal fid As Integer)
            m_valueType = valueType
            m_fid = fid
        End Sub
        Public Sub New(ByVal br As BinaryReader)
            m_valueType = CType(br.ReadInt32, EStorageType)
            m_fid = br.ReadInt32
        End Sub

        Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
            bw.Write(CInt(Me.m_valueType))
            bw.Write(Me.m_fid)
        End Sub
    End Class

    ''' <summary>
    ''' Request for a set of fields over a set of records of one element type.
    ''' </summary>
    Friend Class CFieldRequest
        Friend m_uidEt As Long = 0
        Friend m_zFieldIndexes As New Collection
        Friend m_zRecs As New Collection


        ''' <summary>
        ''' Text for logging, for example "uidEt=5 f3 f7 recs=2" for two fields and two records.
        ''' </summary>
        Public ReadOnly Property p_sDescription() As String
            Get
                Dim s As String
                Dim fi As CFieldIndex
                s = "uidEt=" & Me.m_uidEt.ToString & " "
                For Each fi In Me.m_zFieldIndexes
                    s = s & "f" & fi.m_fid.ToString & " "
                Next

                s = s & "recs=" & Me.m_zRecs.Count.ToString

                Return s

            End Get
        End Property


        Public Sub New(ByVal uidEt As Long)
            Me.m_uidEt = uidEt
        End Sub
        ''' <summary>
        ''' Reads the uid, then True-flagged field indexes up to a False, then True-flagged records
        ''' up to a False. Both collections are replaced by what is read.
        ''' </summary>
        Public Sub New(ByVal br As BinaryReader)
            m_uidEt = br.ReadInt64
            Me.m_zFieldIndexes = New Collection
            While br.ReadBoolean
                Me.m_zFieldIndexes.Add(New CFieldIndex(br))
            End While
            Me.m_zRecs = New Collection
            While br.ReadBoolean
                Me.m_zRecs.Add(New CRec(br))
            End While
        End Sub
        Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
            bw.Write(m_uidEt)
            Dim fi As CFieldIndex
            For Each fi In Me.m_zFieldIndexes
                bw.Write(True)
                fi.WriteToBw_io(bw)
            Next
            bw.Write(False)
            Dim re As CRec
            For Each re In Me.m_zRecs
                bw.Write(True)
                re.WriteToBw_io(bw)
            Next
            bw.Write(False)
        End Sub
    End Class

    ''' <summary>
    ''' One field value with its storage type. No type tag is written, so a reader must already know
    ''' the type, as CFieldValues does from its field indexes.
    ''' </summary>
    Friend Class CStorageValue
        Friend m_ValueType As EStorageType
        Friend m_value As Object

        Public Sub New(ByVal ValueType As EStorageType, ByVal value As Object)
            m_ValueType = ValueType
            m_value = value
        End Sub
        ''' <summary>
        ''' Encodes each type in its own way: Blob through WriteBufferToBw_io, Float as a Double,
        ''' Int as an Int64, references through CEIID, and strings as length-prefixed BinaryWriter
        ''' strings. Unlisted types stop.
        ''' </summary>
        Public Overridable Sub WriteToBw_io(ByVal bw As BinaryWriter)
            Select Case m_ValueType
                Case EStorageType.Blob
                    Dim buffer() As Byte = CType(m_value, Byte())
                    WriteBufferToBw_io(buffer, bw)
                Case EStorageType.D8
                    bw.Write(CDate(m_value).Ticks)
                Case EStorageType.Float
                    bw.Write(CDbl(m_value))
                Case EStorageType.Int
                    bw.Write(CLng(m_value))
                Case EStorageType.EiidCompRef, EStorageType.EiidAgrRef
                    Dim eiid As CEIID = CType(m_value, CEIID)
                    eiid.WriteToBw(bw)
                Case EStorageType.FixedLengthString
                    bw.Write(CStr(m_value))
                Case Else
                    gStop()
            End Select
        End Sub
        ''' <summary>
        ''' Decodes the value by the type supplied from the field index list; reference values need
        ''' db to resolve the CEIID.
        ''' </summary>
        Public Sub New(ByVal db As CDataBase, ByVal ValueType As EStorageType, ByVal br As BinaryReader)
            m_ValueType = ValueType
            Select Case m_ValueType
                Case EStorageType.Blob
                    m_value = ReadBufferFromBr_io(br)
                Case EStorageType.D8
                    m_value = Date.FromBinary(CLng(br.ReadInt64))
                Case EStorageType.Float
                    m_value = br.ReadDouble
                Case EStorageType.Int
                    m_value = br.ReadInt64
                Case EStorageType.EiidCompRef, EStorageType.EiidAgrRef
                    m_value = CEIID.ReadEiidFromBr(CType(db, CDataBase), br)
                Case EStorageType.FixedLengthString
                    m_value = br.ReadString
                Case Else
                    gStop()
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Values of the requested fields for one element, plus its element flags; the parent unique id
    ''' defaults to -1.
    ''' </summary>
    Friend Class CFieldValues
        Friend m_iUniqueIdParent As Integer = -1
        Friend m_zMyValues As New Collection
        Friend m_ElementFlags As EElementFlags

        Public Sub New(ByVal iUniqueIdParent As Integer)
            Me.m_iUniqueIdParent = iUniqueIdParent
        End Sub
        ''' <summary>
        ''' Writes the unique id, each value in collection order and then the flags as an Int32. The
        ''' order of values must match the field-index list the reader is given.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
            bw.Write(Me.m_iUniqueIdParent)

            Dim sv As CStorageValue
            For Each sv In Me.m_zMyValues
                sv.WriteToBw_io(bw)
            Next
            bw.Write(CInt(Me.m_ElementFlags))
        End Sub
        ''' <summary>
        ''' Reads one value per field index, in index order, keyed by field id. A duplicate field id
        ''' would make Collection.Add throw.
        ''' </summary>
        Public Sub New(ByVal db As CDataBase, ByVal zFieldIndexes As Collection, ByVal br As BinaryReader)
            Me.m_iUniqueIdParent = br.ReadInt32
            Dim fi As CFieldIndex
            For Each fi In zFieldIndexes
                Me.m_zMyValues.Add(New CStorageValue(db, fi.m_valueType, br), fi.m_fid.ToString)
            Next
            Me.m_ElementFlags = CType(br.ReadInt32, EElementFlags)
        End Sub

    End Class

    ''' <summary>
    ''' Field values for one element type, keyed by unique id as a string.
    ''' </summary>
    Friend Class CRecValues
        Friend m_uidEt As Long = 0
        Friend m_zFieldValues As New Collection

        ''' <summary>
        ''' Returns Nothing when no entry exists for the unique id.
        ''' </summary>
        Public Function GetFieldValues(ByVal iUniqueID As Integer) As CFieldValues
            Dim sKey As String
            sKey = iUniqueID.ToString
            If Me.m_zFieldValues.Contains(sKey) Then
                Return CType(Me.m_zFieldValues(sKey), CFieldValues)
            End If
            Return Nothing

        End Function
        ''' <summary>
        ''' The new entry's parent id and its key are both iUniqueid, which matches how
        ''' ReadFromBr_io keys entries. Adding a unique id twice throws.
        ''' </summary>
        Public Function AddNewFieldValues(ByVal iUniqueid As Integer) As CFieldValues
            Dim fv As New CFieldValues(iUniqueid)
            Me.m_zFieldValues.Add(fv, iUniqueid.ToString)
            Return fv

        End Function
        Public Sub New(ByVal uidEt As Long)
            m_uidEt = uidEt
        End Sub
        Public Sub New(ByVal db As CDataBase, ByVal zFieldIndexes As Collection, ByVal br As BinaryReader)
            Me.ReadFromBr_io(db, zFieldIndexes, br)

        End Sub
        ''' <summary>
        ''' Writes the type uid, then each entry prefixed by True, then False to end the list.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
            bw.Write(Me.m_uidEt)
            Dim fv As CFieldValues
            For Each fv In Me.m_zFieldValues
                bw.Write(True)
                fv.WriteToBw_io(bw)
            Next
            bw.Write(False)
        End Sub
        ''' <summary>
        ''' Replaces all entries with those read, using the same field-index list for every entry.
        ''' </summary>
        Public Sub ReadFromBr_io(ByVal db As CDataBase, ByVal zFieldIndexes As Collection, ByVal br As BinaryReader)
            Me.m_uidEt = br.ReadInt64
            Me.m_zFieldValues = New Collection
            Dim fv As CFieldValues
            While br.ReadBoolean
                fv = New CFieldValues(db, zFieldIndexes, br)
                Me.m_zFieldValues.Add(fv, fv.m_iUniqueIdParent.ToString)
            End While
        End Sub

    End Class

#End Region


End Namespace
