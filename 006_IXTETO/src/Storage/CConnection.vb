Imports IXTETO.general '.modGeneral

Namespace Storage
'------------------------------------------------------------------------------------------------------------------------
'- CConnection
'- Handles the read and send responsibilities of communicating with a 'client or the server'
'------------------------------------------------------------------------------------------------------------------------

Friend Class CConnection

    Public Event Event_Disconnected As EventType_ObjReturn
    Protected m_iConnectionId As Int32 = 0
    Protected m_iNextSerialNumber As Int32 = 0
    Private m_MsgQueRentryManagement As IMsgQueRentryManagement
    Protected m_sReasonForDisconnection As String = ""
    ''' <summary>
    ''' Only records the reason. DisconnectionComplete later raises Event_Disconnected with it, and
    ''' the reason stays empty if BeginDisconnect was never called.
    ''' </summary>
    Friend Overridable Sub BeginDisconnect(ByVal sReason As String)
        m_sReasonForDisconnection = sReason
    End Sub

    Public Overridable Sub DisconnectionComplete()
        'Here to allow any acton to be taken on disconnection complete, possibly some actions require that the connection is complete
        'before them being complted themselvels'
        OnDisconnected(m_sReasonForDisconnection)
    End Sub
    Public Sub New(ByVal MsgQueRentryManagement As IMsgQueRentryManagement)
        m_MsgQueRentryManagement = MsgQueRentryManagement
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '- If there is a parent MsgQue (GuiCon) then the que is rentered if it has just been entered by the SequenceCon thread
    '------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns  the msg que serial lock for this thread when reentering a serialising que in 1 threaded mode
    ''' Returns zero if the parent que has not been left
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ReneteringMsqQue() As Int32
        ' With no re-entry manager the function falls through to the Int32 default of 0, the
        ' documented "not left" value.
        If Not m_MsgQueRentryManagement Is Nothing Then
            Return m_MsgQueRentryManagement.ReenteringMsgQue
        End If
    End Function
    ''' <summary>
    ''' Takes a serial lock returned from reentering the parent que 
    ''' </summary>
    ''' <param name="isl"></param>
    ''' <remarks></remarks>
    Friend Sub LeftMsqQue(ByVal isl As Int32)
        ' Without a manager the lock value is ignored.
        If Not m_MsgQueRentryManagement Is Nothing Then
            m_MsgQueRentryManagement.LeftMsqQue(isl)
        End If
    End Sub
    'iConnectionId can be seen as a sequence number, over the lifetime of a connection, the number of sequences requested
    Public ReadOnly Property p_idConnection() As Int32
        Get
            Return m_iConnectionId
        End Get
    End Property

    ''' <summary>
    ''' sends a previously defined command array
    ''' </summary>
    Friend Overridable Function SendSequence(ByVal Sequence As CSequence) As Boolean
        ' Subclasses must override this. The base only calls gStop and returns the Boolean
        ' default, False.
        gStop()
    End Function

    ''' <summary>
    ''' Serial numbers start at 0 and go up by one per send. Example: the first three sends use 0, 1
    ''' and 2, each tagged with m_iConnectionId and the given reply id.
    ''' </summary>
    Public Function SendSequence(ByVal iReply As Int32, ByVal sCmd As String, ByVal info As CInfo) As Boolean
        Dim iSerialNumber As Int32
        iSerialNumber = m_iNextSerialNumber
        m_iNextSerialNumber = m_iNextSerialNumber + 1
        SendSequence = SendSequence(New CSequence(iSerialNumber, m_iConnectionId, sCmd, info, iReply))
    End Function

    Protected Overridable Sub OnDisconnected(ByVal sReason As String)
        RaiseEvent Event_Disconnected(Me, New CEventArgs_ObjReturn(sReason))
    End Sub

End Class
End Namespace
