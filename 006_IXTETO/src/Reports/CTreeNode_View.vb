' Holds view data for report trees. CWrapper ties a store to a host element id, and CWrapper_View
' adds a view scope. CViewCarrierBase keeps a view's name, opaque byte buffer, view type and
' globality, and reads or writes them with BinaryReader and BinaryWriter. CViewCarrier adds the
' store and context element type, which are not serialized, and CViewCarrier_eiid also records an
' element id.
Imports System.Collections.ObjectModel
Imports System.IO
Imports IXTETO.General
Imports TestScript


Namespace Reports
Class CTreeNode_View

    Public Sub New()
    End Sub

End Class
Friend Class CWrapper
    Friend m_store As IXTETO.Store.CStore
    Friend m_eiidHost As IXTETO.Element.CEIID
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal eiidHost As IXTETO.Element.CEIID)
        m_store = store
        m_eiidHost = eiidHost
    End Sub

    ''' <summary>
    ''' Resolved through the id on every call, with nothing cached.
    ''' </summary>
    Friend ReadOnly Property p_e() As IXTETO.Element.CElement
        Get
            Return m_eiidHost.p_e
        End Get
    End Property
End Class
Friend Class CWrapper_View
    Inherits CWrapper
    Friend m_scope As EViewScope

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal eiidHost As IXTETO.Element.CEIID, ByVal scope As EViewScope)
        MyBase.New(store, eiidHost)
        m_scope = scope
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    Friend Function MakeView() As CViewCarrier
        gStop()
        Return Nothing
    End Function

    Friend Sub ApplyView()
        gStop()

    End Sub
    Friend ReadOnly Property p_sName() As String
        Get
            Dim e As IXTETO.Element.CElement

            e = p_e
            ' Nothing when p_e yields no element.
            If Not e Is Nothing Then
                Return e.p_fval_Key
            End If
            Return Nothing
        End Get
    End Property

End Class
Friend Class CViewCarrierBase
    Friend m_sName As String
    Friend m_buffer As Byte()
    Friend m_ViewType As EViewType = EViewType.None
    ''' <summary>
    ''' Ambiguous unless set, or read from a record.
    ''' </summary>
    Friend m_Globality As EGlobality = EGlobality.Ambiguous


    ''' <summary>
    ''' Wraps the buffer in a MemoryStream to build a full carrier for the given store and context
    ''' type.
    ''' </summary>
    Friend Function MakeViewCarrier(ByVal store As IXTETO.Store.CStore, ByVal etContext As IXTETO.Element.CElementType) As CViewCarrier


        Dim ms As New System.IO.MemoryStream(m_buffer)

        ' The stream constructor copies the bytes into a new array, so the result doesn't share
        ' m_buffer.
        Dim vc As New CViewCarrier(store, m_sName, etContext, m_ViewType, ms)

        Return vc
    End Function
    Friend Overridable Sub WriteToBw(ByVal bw As BinaryWriter)
        ' The record is laid out as: the length-prefixed string '@@@' as a marker, the Int32
        ' version, the name, the Int32 buffer length and the bytes, then view type and globality
        ' as Int32. BinaryWriter.Write throws on a Nothing name.
        bw.Write("@@@")
        bw.Write(VCurrentCViewCarrierBaseVersion)

        bw.Write(m_sName)
        bw.Write(m_buffer.Length)
        bw.Write(m_buffer, 0, m_buffer.Length)
        bw.Write(CInt(m_ViewType))
        bw.Write(CInt(m_Globality))
    End Sub

    Const VCurrentCViewCarrierBaseVersion As Integer = 12989801
    Public Sub New(ByVal br As BinaryReader)
        Dim c As Integer
        Dim sTest As String
        ' A record without the marker is read as the older layout, where the first string is
        ' already the name and no version follows. An unknown version after the marker throws
        ' IOException.
        sTest = br.ReadString
        If sTest = "@@@" Then
            Dim v As Integer
            v = br.ReadInt32
            Select Case v

                Case VCurrentCViewCarrierBaseVersion
                    m_sName = br.ReadString
                    c = br.ReadInt32()
                    m_buffer = br.ReadBytes(c)
                    m_ViewType = CType(br.ReadInt32, EViewType)
                    m_Globality = CType(br.ReadInt32, EGlobality)
                Case Else
                    gStop()
                    Throw New IOException("Unrecognized version whilst deserializing view.")
            End Select
        Else
            m_sName = sTest
            c = br.ReadInt32()
            m_buffer = br.ReadBytes(c)
            m_ViewType = CType(br.ReadInt32, EViewType)
            m_Globality = CType(br.ReadInt32, EGlobality)
        End If
    End Sub
    Public Sub New()
    End Sub
End Class
Friend Class CViewCarrier_eiid
    Inherits CViewCarrier
    Friend m_eiidView As IXTETO.Element.CEIID
#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    ''' <summary>
    ''' Same as the stream constructor of CViewCarrier, plus the element id.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sName As String, ByVal etContext As IXTETO.Element.CElementType, ByVal viewtype As EViewType, ByVal ms As Stream, ByVal eiidView As IXTETO.Element.CEIID)
        MyBase.new(store, sName, etContext, viewtype, ms)
        m_eiidView = eiidView
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

End Class
Friend Class CViewCarrier
    Inherits CViewCarrierBase
    Private m_store As IXTETO.Store.CStore
    Friend m_etContext As IXTETO.Element.CElementType

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal etContext As IXTETO.Element.CElementType, ByVal br As BinaryReader)
        ' The base constructor reads the record. Store and context type come from the caller
        ' because the record doesn't hold them.
        MyBase.New(br)
        m_store = store
        m_etContext = etContext
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Friend Function AssureGlobalReferences(ByVal store As IXTETO.Store.CStore, ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CCreatedImg)) As CViewCarrier
        Return Me
    End Function
    Friend Function p_bIsVallid() As Boolean
        ' Validity follows the context element type.
        Return (m_etContext.p_bIsVallid)
    End Function


    Public Overrides Function ToString() As String
        Return m_sName
    End Function
#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal etContext As IXTETO.Element.CElementType, ByVal ViewType As EViewType, ByVal sName As String, ByVal buffer As Byte())
        m_store = store
        m_etContext = etContext
        m_ViewType = ViewType
        m_sName = sName
        ' Cloning lets the caller reuse or change its array afterwards.
        m_buffer = DirectCast(buffer.Clone, Byte())
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sName As String, ByVal etContext As IXTETO.Element.CElementType, ByVal ViewType As EViewType, ByVal st As Stream)
        m_store = store
        m_sName = sName
        m_etContext = etContext
        m_ViewType = ViewType
        Dim buffer As Byte()
        Dim c As Integer
        ' The whole stream is read from its start, whatever its position. An empty stream gives
        ' ReDim buffer(-1), an empty array.
        c = CInt(st.Length)
        ReDim buffer(c - 1)
        st.Seek(0, SeekOrigin.Begin)
        st.Read(buffer, 0, c)
        m_buffer = buffer
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Friend ReadOnly Property p_db() As IXTETO.Element.CDataBase
        Get
            Return m_store.m_dbs
        End Get
    End Property
End Class
End Namespace
