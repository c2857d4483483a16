Imports System.IO
Imports IXTETO.Storage
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.general
Namespace Storage

' Client sends messages. Server receives messages.
Friend Class CSequence
    ' there are also reply sequences, which have iSerialNumber set to zero (0). The ID of their reply is m_idReply so they are easily identifiable.
    Friend m_iSerialNumber As Int32 = 0 'used to identify return
    ''' <summary>
    ''' Payload bytes produced by CInfo.MakeBuffer. They are Nothing when writing the CInfo raised
    ''' an IOException.
    ''' </summary>
    Friend m_bufferBinaryArgs As Byte() = Nothing
    Friend m_idReply As Int32 = 0 'the sent "reply" to this message should have this ID
    Friend m_sCmd As String = ""
    ''' <summary>
    ''' Stays True unless the stream constructor catches an IOException while loading.
    ''' </summary>
    Friend m_bWellFormed As Boolean = True
    Friend m_iConnectionId As Int32 = 0

    ''' <summary>
    ''' Serializes info right away, so later changes to that CInfo object do not reach this
    ''' sequence.
    ''' </summary>
    Public Sub New(
    ByVal iSerialNumber As Int32, 'used to identify return
    ByVal iConnectionId As Int32,
    ByVal sCmd As String, ByVal info As CInfo, ByVal idReply As Int32)
        m_iSerialNumber = iSerialNumber

        m_bufferBinaryArgs = info.MakeBuffer
        m_idReply = idReply
        m_sCmd = sCmd
        m_iConnectionId = iConnectionId
    End Sub
    ''' <summary>
    ''' Reads a frame written by WriteToBw_io. A truncated stream raises EndOfStreamException, which
    ''' is an IOException, so the frame is only marked not well formed. Any other exception reaches
    ''' the caller.
    ''' </summary>
    Public Sub New(ByVal br As BinaryReader)
        Try
            Load_io(br)
        Catch ex As IO.IOException
            m_bWellFormed = False
        End Try
    End Sub

    ''' <summary>
    ''' The read order must match WriteToBw_io exactly: Int32 serial, Int32 connection, Int32 reply
    ''' id, length-prefixed string, then the buffer.
    ''' </summary>
    Public Overridable Sub Load_io(ByVal br As BinaryReader)
        m_iSerialNumber = br.ReadInt32
        m_iConnectionId = br.ReadInt32
        m_idReply = br.ReadInt32
        m_sCmd = br.ReadString
        m_bufferBinaryArgs = ReadBufferFromBr_io(br)
    End Sub

    ''' <summary>
    ''' Writes fields in the same order Load_io reads them. Any new field must be added to both
    ''' methods at the same position.
    ''' </summary>
    Public Overridable Sub WriteToBw_io(ByVal bw As BinaryWriter)
        bw.Write(m_iSerialNumber)
        bw.Write(m_iConnectionId)
        bw.Write(m_idReply)
        bw.Write(m_sCmd)
        WriteBufferToBw_io(m_bufferBinaryArgs, bw)
    End Sub

End Class

''' <summary>
''' Payload that carries one reply id, written as an Int32 after whatever the base class writes.
''' </summary>
Friend Class CInfo_CancelFucncitonCall
    Inherits CInfo
    Friend m_idreplyCancel As Integer
    Public Sub New(ByVal env As IEnv, ByVal br As BinaryReader)
        MyBase.New(env, br)
    End Sub
    ''' <summary>
    ''' This constructor does not call a base constructor that loads, so the instance is built in
    ''' memory only.
    ''' </summary>
    Public Sub New(ByVal idreplyCancel As Int32)
        m_idreplyCancel = idreplyCancel
    End Sub

    Public Overrides Sub Load_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.Load_io(envContext, br)
        m_idreplyCancel = br.ReadInt32
    End Sub
    Public Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_idreplyCancel)
    End Sub


End Class

''' <summary>
''' Payload with no data. It still writes one Int32 zero, so the frame always holds at least four
''' payload bytes; Load_io reads and discards those bytes.
''' </summary>
Friend Class CInfo_Empty
    Inherits CInfo

    Public Sub New()

    End Sub

    Public Sub New(ByVal envContext As IEnv, ByVal br As IO.BinaryReader)
        MyBase.New(envContext, br)
    End Sub

    Public Overrides Sub Load_io(ByVal envContext As IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        br.ReadInt32()
    End Sub

    Public Overrides Sub WriteToBw_io(ByVal bw As IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(0)
    End Sub

End Class

''' <summary>
''' Base of every payload. The base writes and reads nothing itself; each subclass override must
''' call MyBase first, so the base-to-derived order matches on both sides.
''' </summary>
Friend Class CInfo
    ''' <summary>
    ''' Set only by the stream constructor when an IOException interrupts Load_io.
    ''' </summary>
    Friend m_bIsMalfored As Boolean

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Subclasses override this to give a readable summary; the base only reports a malformed load.
    ''' </summary>
    Public Overridable ReadOnly Property p_sDescription() As String
        Get
            If m_bIsMalfored Then
                Return "Malformed"
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Writes this object into a fresh MemoryStream and returns its bytes. It returns Nothing
    ''' instead of a partial array when an IOException is raised while writing.
    ''' </summary>
    Public Function MakeBuffer() As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim bw As System.IO.BinaryWriter
        bw = New System.IO.BinaryWriter(ms)
        Try
            WriteToBw_io(bw)
        Catch ex As System.IO.IOException
            Return Nothing
        End Try
        Return ms.ToArray
    End Function
    Public Overridable Sub WriteToBw_io(ByVal bw As BinaryWriter)

    End Sub
    ''' <summary>
    ''' Calls the overridable Load_io, which runs the most-derived override before the subclass
    ''' constructor body and its field initializers. Subclass fields filled by Load_io must
    ''' therefore not have initializers or constructor code that would overwrite them.
    ''' </summary>
    Public Sub New(ByVal envContext As IEnv, ByVal br As BinaryReader)
        Try
            Load_io(envContext, br)
        Catch ex As IO.IOException
            m_bIsMalfored = True
        End Try
    End Sub

    Public Overridable Sub Load_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
    End Sub
End Class

''' <summary>
''' Reply payload: a Boolean status, followed by an error string when the status is False, or by
''' subclass data through WriteRestOfREetToBw_io and LoadRestOfRet_io when it is True.
''' </summary>
Friend Class CInfo_Ret
    Inherits CInfo
    Friend m_bOK As Boolean
    Friend m_sError As String
    Public Sub New()
        m_bOK = True
        m_sError = ""
    End Sub
    ''' <summary>
    ''' Success depends only on the message. New("disk full") gives m_bOK False, while New("") gives
    ''' m_bOK True with an empty error.
    ''' </summary>
    Public Sub New(ByVal sError As String)
        Me.New()
        m_sError = sError
        m_bOK = (sError = "")
    End Sub

    Public Sub New(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.New(envContext, br)
    End Sub

    ''' <summary>
    ''' The flag read here picks which branch follows. A failed reply never carries subclass data,
    ''' so LoadRestOfRet_io runs only when m_bOK is True.
    ''' </summary>
    Public Overrides Sub Load_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.Load_io(envContext, br)
        m_bOK = br.ReadBoolean
        If Not m_bOK Then
            m_sError = br.ReadString
        Else
            LoadRestOfRet_io(envContext, br)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Load_io: the flag, then the error string or the subclass payload, never both.
    ''' </summary>
    Public Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_bOK)

        If Not m_bOK Then
            bw.Write(m_sError)
        Else
            WriteRestOfREetToBw_io(bw)
        End If
    End Sub
    Friend Overridable Sub WriteRestOfREetToBw_io(ByVal bw As BinaryWriter)

    End Sub
    Public Overridable Sub LoadRestOfRet_io(ByVal envContext As IEnv, ByVal br As BinaryReader)

    End Sub
End Class

''' <summary>
''' Replies for one element type: its uid plus a list of item replies. The list is written with an
''' explicit Int32 count, not flag-prefixed.
''' </summary>
Friend Class CDataEtReply
    Friend m_uidEt As Int64 = 0
    Friend m_zDataItemReplys As New Collection
    ''' <summary>
    ''' Writes the uid line, then each item reply one indent level deeper, and restores the indent
    ''' afterwards.
    ''' </summary>
    Public Sub Log()
        g_Log.Log("DataEtReply - " + m_uidEt.ToString)
        g_Log.IncIndent()
        Dim fr As CDataItemReply
        For Each fr In m_zDataItemReplys
            fr.Log()
        Next
        g_Log.DecIndent()
    End Sub

    ''' <summary>
    ''' Both overloads append to the list and return the new item, so the caller can fill its result
    ''' buffer afterwards.
    ''' </summary>
    Public Function AddDataItemReply(ByVal iRequestId As Int32, ByVal ItemRequest As EItemRequest) As CDataItemReply
        Dim c As New CDataItemReply(iRequestId, ItemRequest)
        m_zDataItemReplys.Add(c)
        Return c
    End Function
    Public Function AddDataItemReply(ByVal iRequestId As Int32, ByVal ItemRequest As EItemRequest,
        ByVal iRec As Int32, ByVal RecBits As ERecBits) As CDataItemReply
        Dim c As New CDataItemReply(iRequestId, ItemRequest, iRec, RecBits)
        m_zDataItemReplys.Add(c)
        Return c
    End Function
    Public Sub New(ByVal uidEt As Int64)
        m_uidEt = uidEt

    End Sub
    ''' <summary>
    ''' VB Collection indices are 1-based, so the loop runs from 1 to iCount. A count of zero leaves
    ''' the list empty.
    ''' </summary>
    Public Sub New(ByVal br As BinaryReader)
        m_uidEt = br.ReadInt64
        m_zDataItemReplys = New Collection
        Dim iCount As Int32 = br.ReadInt32
        For iIndex As Int32 = 1 To iCount
            m_zDataItemReplys.Add(New CDataItemReply(br))
        Next
    End Sub

    ''' <summary>
    ''' Writes the count before the items, matching the stream constructor, which reads exactly that
    ''' many.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
        bw.Write(m_uidEt)
        Dim iCount As Int32 = m_zDataItemReplys.Count
        bw.Write(iCount)
        Dim drEach As CDataItemReply
        For Each drEach In m_zDataItemReplys
            drEach.WriteToBw_io(bw)
        Next
    End Sub

End Class

''' <summary>
''' One reply item. The request kind and the Header/Body bits are packed into the single
''' m_RecBitsReq byte and exposed through the m_ItemRequest and m_RecBits properties.
''' </summary>
Friend Class CDataItemReply
    Friend m_iRec As Int32 = 0
    ''' <summary>
    ''' Written with CByte, so every ERecBitsReq combination stored here must fit in one byte.
    ''' </summary>
    Friend m_RecBitsReq As ERecBitsReq = ERecBitsReq.None 'bits that were requested and replied
    Friend m_iRequestId As Int32 = 0  '= request number 
    Friend m_bufferRecResult As Byte() = Nothing
    Public Sub Log()
        Dim iBufferLen As Int32 = 0
        If m_bufferRecResult IsNot Nothing Then
            iBufferLen = m_bufferRecResult.Length
        End If
        g_Log.Log("iRec=" + m_iRec.ToString + " RecBits=" + m_RecBitsReq.ToString + " bufferLen=" + iBufferLen.ToString)
    End Sub

    Public Sub New(ByVal iRequestId As Int32, ByVal ItemRequest As EItemRequest)
        m_iRequestId = iRequestId
        m_ItemRequest = ItemRequest
    End Sub
    Public Sub New(ByVal iRequestId As Int32, ByVal ItemRequest As EItemRequest,
    ByVal iRec As Int32, ByVal RecBits As ERecBits)
        ' Goes through the property setters, which set individual bits of m_RecBitsReq rather than
        ' separate fields.
        Me.New(iRequestId, ItemRequest)
        m_iRec = iRec
        m_RecBits = RecBits
    End Sub
    ''' <summary>
    ''' The byte read here restores the request kind and the Header/Body bits together, because both
    ''' live in m_RecBitsReq.
    ''' </summary>
    Public Sub New(ByVal br As BinaryReader)
        m_iRec = br.ReadInt32
        m_RecBitsReq = br.ReadByte
        m_iRequestId = br.ReadInt32
        m_bufferRecResult = ReadBufferFromBr_io(br)
    End Sub


    Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
        bw.Write(m_iRec)
        bw.Write(CByte(m_RecBitsReq))
        bw.Write(m_iRequestId)
        WriteBufferToBw_io(m_bufferRecResult, bw)
    End Sub


    ''' <summary>
    ''' Header when the RequestHeader bit is set, Rec otherwise; there is no separate field behind
    ''' this property.
    ''' </summary>
    Public Property m_ItemRequest() As EItemRequest
        Get
            If (m_RecBitsReq And ERecBitsReq.RequestHeader) <> 0 Then
                Return EItemRequest.Header
            Else
                Return EItemRequest.Rec
            End If
        End Get
        Set(ByVal value As EItemRequest)
            ' Clears only the RequestHeader bit, so the Header and Body bits already set are kept.
            m_RecBitsReq = m_RecBitsReq And Not ERecBitsReq.RequestHeader
            If value = EItemRequest.Header Then
                m_RecBitsReq = m_RecBitsReq Or ERecBitsReq.RequestHeader
            End If
        End Set
    End Property
    ''' <summary>
    ''' Maps ERecBitsReq bits to ERecBits. For example, m_RecBitsReq = RequestHeader Or Body reads
    ''' back as ERecBits.Body.
    ''' </summary>
    Public Property m_RecBits() As ERecBits
        Get
            Dim recBitsRet As ERecBits = ERecBits.none
            If (m_RecBitsReq And ERecBitsReq.Header) <> 0 Then
                recBitsRet = recBitsRet Or ERecBits.Header
            End If
            If (m_RecBitsReq And ERecBitsReq.Body) <> 0 Then
                recBitsRet = recBitsRet Or ERecBits.Body
            End If
            Return recBitsRet
        End Get
        Set(ByVal value As ERecBits)
            ' Clears Header and Body but keeps RequestHeader. Setting Body on RequestHeader Or
            ' Header gives RequestHeader Or Body.
            m_RecBitsReq = m_RecBitsReq And Not (ERecBitsReq.Header Or ERecBitsReq.Body)

            If (value And ERecBits.Body) <> 0 Then
                m_RecBitsReq = m_RecBitsReq Or ERecBitsReq.Body
            End If
            If (value And ERecBits.Header) <> 0 Then
                m_RecBitsReq = m_RecBitsReq Or ERecBitsReq.Header
            End If
        End Set
    End Property
End Class

''' <summary>
''' One data request: either the file header of an element type (Header) or one record (Rec), with
''' the Header/Body parts wanted and whether older siblings should be cached.
''' </summary>
Friend Class CDataItemRequest
    Friend m_uidEt As Int64 = 0
    Friend m_ItemRequest As EItemRequest = EItemRequest.Header
    Friend m_iRec As Int32 = 0
    Friend m_RecBits As ERecBits = ERecBits.none
    Friend m_CacheOlderSiblngs As ECacheOlderSiblngs = ECacheOlderSiblngs.No
    Friend m_iRequestId As Int32 = 0
    Friend m_sEtName As String = ""
    Friend m_bufferRecResult As Byte() = Nothing

    ''' <summary>
    ''' Copies every request field except m_bufferRecResult, so the copy starts with no result.
    ''' </summary>
    Public Sub New(ByVal dir As CDataItemRequest)

        m_uidEt = dir.m_uidEt
        m_ItemRequest = dir.m_ItemRequest
        m_iRec = dir.m_iRec
        m_RecBits = dir.m_RecBits
        m_CacheOlderSiblngs = dir.m_CacheOlderSiblngs
        m_iRequestId = dir.m_iRequestId
        m_sEtName = dir.m_sEtName
    End Sub

    ''' <summary>
    ''' Creates a new accessor over a new MemoryStream on each read. A Nothing or zero-length buffer
    ''' yields Nothing rather than an empty accessor.
    ''' </summary>
    Public ReadOnly Property m_accseekRecResult As CAccessor_Seekable
        Get
            If (m_bufferRecResult IsNot Nothing) AndAlso (m_bufferRecResult.Length > 0) Then
                Return New CAccessor_Seekable(New IO.MemoryStream(m_bufferRecResult))
            End If
            Return Nothing
        End Get
    End Property

    Public Sub New()
    End Sub


    ''' <summary>
    ''' File-header request, so m_iRec, m_RecBits and m_CacheOlderSiblngs keep their defaults.
    ''' </summary>
    Public Sub New(ByVal sEtName As String, ByVal uidEt As Int64, Optional ByVal iRequestId As Int32 = 0)
        m_iRequestId = iRequestId
        m_uidEt = uidEt
        m_ItemRequest = EItemRequest.Header
        m_sEtName = sEtName
    End Sub

    ''' <summary>
    ''' Record request: m_ItemRequest is forced to Rec whatever the other arguments are.
    ''' </summary>
    Public Sub New(ByVal iRequestId As Int32, ByVal uidEt As Int64, ByVal iRec As Int32,
    ByVal RecBits As ERecBits, ByVal CacheOlderSiblngs As ECacheOlderSiblngs, ByVal sEtName As String)
        m_iRequestId = iRequestId
        m_uidEt = uidEt
        m_ItemRequest = EItemRequest.Rec
        m_iRec = iRec
        m_RecBits = RecBits
        m_CacheOlderSiblngs = CacheOlderSiblngs
        m_sEtName = sEtName
    End Sub

    ''' <summary>
    ''' Enums are written as Int32 and read back the same way in LoadFromBr_io. The field order must
    ''' stay the same in both methods.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
        bw.Write(m_iRequestId)
        bw.Write(m_uidEt)
        bw.Write(CInt(m_ItemRequest))
        bw.Write(m_iRec)
        bw.Write(CInt(m_RecBits))
        bw.Write(CInt(m_CacheOlderSiblngs))
        bw.Write(m_sEtName)
        WriteBufferToBw_io(m_bufferRecResult, bw)
    End Sub
    Public Sub LoadFromBr_io(ByVal br As BinaryReader)
        m_iRequestId = br.ReadInt32
        m_uidEt = br.ReadInt64
        m_ItemRequest = br.ReadInt32
        m_iRec = br.ReadInt32
        m_RecBits = br.ReadInt32
        m_CacheOlderSiblngs = br.ReadInt32
        m_sEtName = br.ReadString
        m_bufferRecResult = ReadBufferFromBr_io(br)
    End Sub
End Class

''' <summary>
''' Cache entry for one record of one element type. m_PartsCached records which parts are held in
''' m_accseekRec.
''' </summary>
Friend Class CRecCache
    Friend m_uidEt As Int64 = 0
    Friend m_iRec As Int32 = 0
    Friend m_accseekRec As CAccessor_Seekable ' Cache of the complete record
    Friend m_PartsCached As EPartsCached = EPartsCached.None
End Class
'******************************* Class *******************************************
Friend Class CElementTypeCache
    Friend m_uid As Int64 = 0
    Friend m_accseekFileHeader As CAccessor_Seekable
    Friend m_zRecCaches As New Collection

    Public Sub New(ByVal uidEt As Int64)
        m_uid = uidEt
    End Sub

    ''' <summary>
    ''' Looks up by string key, because VB Collection keys are strings. Record 7 is stored under
    ''' "7".
    ''' </summary>
    Public Function GetRecCache(ByVal iRec As Int32) As CRecCache
        Dim sRec As String = iRec.ToString
        If m_zRecCaches.Contains(sRec) Then
            Return DirectCast(m_zRecCaches.Item(sRec), CRecCache)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Get-or-create. Only a newly created entry is enqueued on queueRecCaches, so the queue
    ''' receives each record at most once per creation, in creation order.
    ''' </summary>
    Public Function EnsureRecCache(ByVal iRec As Int32, ByVal queueRecCaches As Queue(Of CRecCache)) As CRecCache
        Dim rc As CRecCache
        rc = GetRecCache(iRec)
        If rc Is Nothing Then ' If not found then added the queue cache
            rc = New CRecCache
            rc.m_uidEt = m_uid
            rc.m_iRec = iRec
            m_zRecCaches.Add(rc, iRec.ToString)
            queueRecCaches.Enqueue(rc)
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Removes the entry only from this collection. A queue that the entry was put on by
    ''' EnsureRecCache is not changed here.
    ''' </summary>
    Public Sub RemoveRecCache(ByVal iRec As Int32)
        Dim sRec As String = iRec.ToString
        If m_zRecCaches.Contains(sRec) Then
            m_zRecCaches.Remove(sRec)
        End If
    End Sub
End Class

''' <summary>
''' Request payload holding a Collection of CDataItemRequest, written as a flag-prefixed list.
''' </summary>
Friend Class CInfo_RequestData_Call
    Inherits CInfo
    Friend m_zDataItemRequests As Collection
    ''' <summary>
    ''' Concatenates one entry per request with no separator between entries. A Rec request for
    ''' "Orders" record 5 with Header and Body and caching gives "Orders iRec=5 HB Cache". A Nothing
    ''' list gives "None"; an empty list gives "".
    ''' </summary>
    Public Overrides ReadOnly Property p_sDescription() As String
        Get
            Dim sRet As String = ""
            If m_zDataItemRequests IsNot Nothing Then
                Dim sCache As String
                Dim sHeaderOrBody As String
                For Each dir As CDataItemRequest In m_zDataItemRequests
                    If dir.m_ItemRequest = EItemRequest.Rec Then
                        sCache = If(dir.m_CacheOlderSiblngs = ECacheOlderSiblngs.Yes, "Cache", "")
                        sHeaderOrBody = ""
                        If (dir.m_RecBits And ERecBits.Header) <> 0 Then
                            sHeaderOrBody &= "H"
                        End If
                        If (dir.m_RecBits And ERecBits.Body) <> 0 Then
                            sHeaderOrBody &= "B"
                        End If
                        sRet &= dir.m_sEtName & " iRec=" & dir.m_iRec.ToString & " " & sHeaderOrBody & " " & sCache
                    Else
                        sRet &= dir.m_sEtName & " FileHeader"
                    End If
                Next
            Else
                sRet = "None"
            End If
            Return sRet
        End Get
    End Property
    Public Sub New()
        MyBase.New()
        m_zDataItemRequests = New Collection()
    End Sub

    ''' <summary>
    ''' Keeps the caller's Collection itself, so later changes to it before writing are serialized
    ''' too.
    ''' </summary>
    Public Sub New(ByVal zDataItemRequests As Collection)
        m_zDataItemRequests = zDataItemRequests
    End Sub

    Public Sub New(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.New(envContext, br)
    End Sub

    ''' <summary>
    ''' Each item is preceded by True and the list ends at the first False. Items are keyed by
    ''' request id, so two items with the same id make Collection.Add raise an ArgumentException.
    ''' </summary>
    Public Shared Function LoadListOfRequests_io(ByVal br As BinaryReader) As Collection
        Dim cRet As New Collection
        Dim bMore As Boolean = True
        While bMore
            bMore = br.ReadBoolean
            If bMore Then
                Dim di As New CDataItemRequest
                di.LoadFromBr_io(br)
                cRet.Add(di, di.m_iRequestId.ToString)
            End If
        End While
        Return cRet
    End Function

    ''' <summary>
    ''' An empty collection writes a single False, which LoadListOfRequests_io reads back as an
    ''' empty list.
    ''' </summary>
    Public Shared Sub WriteListOfRequests_io(ByVal zDataItemRequests As Collection, ByVal bw As BinaryWriter)
        Dim di As CDataItemRequest
        For Each di In zDataItemRequests
            bw.Write(True)
            di.WriteToBw_io(bw)
        Next
        bw.Write(False)
    End Sub

    Public Overrides Sub Load_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.Load_io(envContext, br)
        m_zDataItemRequests = LoadListOfRequests_io(br)
    End Sub

    Public Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        WriteListOfRequests_io(m_zDataItemRequests, bw)
    End Sub
End Class

''' <summary>
''' Reply to a data request: after the base success flag, a flag-prefixed list of CDataEtReply,
''' written only when the reply is OK.
''' </summary>
Friend Class CInfo_RequestData_Ret
    Inherits CInfo_Ret
    Friend m_zDataEtReplys As Collection '(Of CDataEtReply)
    Public Sub New()

    End Sub
    ''' <summary>
    ''' MyBase.New("") marks the reply as successful, so the list is written.
    ''' </summary>
    Public Sub New(ByVal zDataEtReplys As Collection)
        MyBase.New("")
        m_zDataEtReplys = zDataEtReplys
    End Sub

    Public Sub New(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.New(envContext, br)
    End Sub

    ''' <summary>
    ''' Runs only for successful replies. Entries are keyed by element type uid, so a repeated uid
    ''' raises an ArgumentException from Collection.Add.
    ''' </summary>
    Public Overrides Sub LoadRestOfRet_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)
        m_zDataEtReplys = New Collection()
        While br.ReadBoolean
            Dim fr As New CDataEtReply(br)
            m_zDataEtReplys.Add(fr, fr.m_uidEt.ToString)
        End While
    End Sub

    ''' <summary>
    ''' Same True/item ... False framing as the request list. LoadRestOfRet_io stops at the False.
    ''' </summary>
    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)
        Dim fr As CDataEtReply

        For Each fr In m_zDataEtReplys
            bw.Write(True)
            fr.WriteToBw_io(bw)
        Next
        bw.Write(False)

    End Sub
End Class

'******************************* Class *******************************************
Friend Class CElementFileChange
    Friend m_uidEt As Int64 = 0
    Friend m_ChangedBit As EChangedBit = EChangedBit.Header
    Friend m_RecBits As ERecBits = ERecBits.none
    Friend m_iRec As Int32 = 0
    Friend m_buffer() As Byte = Nothing

    ''' <summary>
    ''' Field order must match ReadFromBr_io: Int64 uid, three Int32 values, then the buffer.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
        bw.Write(m_uidEt)
        bw.Write(CInt(m_ChangedBit))
        bw.Write(CInt(m_RecBits))
        bw.Write(m_iRec)
        WriteBufferToBw_io(m_buffer, bw)
    End Sub

    Public Sub ReadFromBr_io(ByVal br As BinaryReader)
        m_uidEt = br.ReadInt64
        m_ChangedBit = br.ReadInt32
        m_RecBits = br.ReadInt32
        m_iRec = br.ReadInt32
        m_buffer = ReadBufferFromBr_io(br)
    End Sub
End Class
''' <summary>
''' Payload that closes a write session: the session id followed by a flag-prefixed list of file
''' changes.
''' </summary>
Friend Class CInfo_CloseWriteSession_Call
    Inherits CInfo
    Friend m_iSessionID As Int32
    Friend m_zElementFileChanges As Collection '(Of CElementFileChange)
    Public Sub New()
    End Sub
    Public Sub New(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.New(envContext, br)
    End Sub

    ''' <summary>
    ''' Each write buffer appends its own changes into the one shared collection, so the list
    ''' follows the enumeration order of zElementTypeWriteBuffers.
    ''' </summary>
    Public Sub New(ByVal iSessionId As Int32, ByVal zElementTypeWriteBuffers As Collection)
        m_iSessionID = iSessionId
        m_zElementFileChanges = New Collection()
        Dim et As IXTETO.Element.CElementTypeWriteBuffer
        For Each et In zElementTypeWriteBuffers
            et.AddElementFileChanges(m_zElementFileChanges)
        Next
    End Sub


    ''' <summary>
    ''' The list is loaded without keys, so repeated changes for the same record are all kept.
    ''' </summary>
    Public Overrides Sub Load_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.Load_io(envContext, br)
        m_iSessionID = br.ReadInt32
        m_zElementFileChanges = New Collection
        Dim bMore As Boolean = True
        While bMore
            bMore = br.ReadBoolean
            If bMore Then
                Dim efc As New CElementFileChange
                efc.ReadFromBr_io(br)
                m_zElementFileChanges.Add(efc)
            End If
        End While
    End Sub

    Public Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_iSessionID)
        Dim efc As CElementFileChange
        For Each efc In m_zElementFileChanges
            bw.Write(True)
            efc.WriteToBw_io(bw)
        Next
        bw.Write(False)
    End Sub
End Class

''' <summary>
''' Successful validation reply; when OK, it also carries the connection id as an Int32.
''' </summary>
Friend Class CInfo_Validate_ret
    Inherits CInfo_Ret
    Friend m_iConnectionId As Int32

    Public Sub New()

    End Sub

    Public Sub New(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.New(envContext, br)
    End Sub

    Public Sub New(ByVal iConnectionId As Int32)
        MyBase.New("")
        m_iConnectionId = iConnectionId
    End Sub

    Public Overrides Sub LoadRestOfRet_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)
        m_iConnectionId = br.ReadInt32
    End Sub

    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)
        bw.Write(m_iConnectionId)
    End Sub
End Class

''' <summary>
''' Validation request carrying a password and two Int64 values that must add up to Long.MaxValue.
''' </summary>
Friend Class CInfo_Validate_call
    Inherits CInfo
    Friend m_sPassword As String
    Friend m_iRandomOne As Int64
    Friend m_iRandomTwo As Int64
    Public Sub New()
    End Sub
    ''' <summary>
    ''' True only when the pair sums exactly to Long.MaxValue. If the addition overflows, the
    ''' exception is caught and False is returned.
    ''' </summary>
    Public Function DoRandomValuesCheckout() As Boolean
        Try
            Return (m_iRandomOne + m_iRandomTwo = Long.MaxValue)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub New(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.New(envContext, br)
    End Sub
    ''' <summary>
    ''' m_iRandomOne is built from a fixed date minus the time of day minus a random Int32, then
    ''' made non-negative. m_iRandomTwo is its complement, so the sum check passes. For example, a
    ''' value of 100 gives m_iRandomTwo = Long.MaxValue - 100.
    ''' </summary>
    Public Sub New(ByVal sPassword As String)
        Static rnd As New Random
        m_sPassword = sPassword
        m_iRandomOne = CDate("#1/Jan/1000#").Subtract(TimeOfDay).Ticks - rnd.Next
        If m_iRandomOne < 0 Then
            m_iRandomOne = -m_iRandomOne
        End If
        m_iRandomTwo = Long.MaxValue - m_iRandomOne
    End Sub


    ''' <summary>
    ''' Each br.ReadInt32 that is not assigned skips one filler Int32 written by WriteToBw_io. The
    ''' reads must follow the writer's layout: filler, Int64, filler, string, two fillers, Int64,
    ''' filler.
    ''' </summary>
    Public Overrides Sub Load_io(ByVal envContext As IEnv, ByVal br As BinaryReader)
        MyBase.Load_io(envContext, br)
        br.ReadInt32() 'iSeparator
        m_iRandomOne = br.ReadInt64()
        br.ReadInt32() 'iSeparator
        m_sPassword = br.ReadString
        br.ReadInt32() 'iSeparator
        br.ReadInt32()
        m_iRandomTwo = br.ReadInt64()
        br.ReadInt32() 'iSeparator
    End Sub

    ''' <summary>
    ''' The Int32 values from rnd.Next are filler that the reader discards; only the password and
    ''' the two Int64 values carry data.
    ''' </summary>
    Public Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        Dim rnd As New Random(TimeOfDay.Second)
        bw.Write(rnd.Next)
        bw.Write(m_iRandomOne)
        bw.Write(rnd.Next)
        bw.Write(m_sPassword)
        bw.Write(rnd.Next)
        bw.Write(rnd.Next)
        bw.Write(m_iRandomTwo)
        bw.Write(rnd.Next)
    End Sub
End Class
End Namespace
