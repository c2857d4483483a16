' Abstract base for a database storage that tracks whether it is attached to a database shell and
' runs a one-time disconnection sequence. Subclasses supply the attach step, sessions, backups and
' design changes, and AttachToDatabaseShellAndInfrastructure_io records the attach outcome.
' BeginDisconnect runs the subclass hook DoBeginDisconnect once. DisconnectionComplete, called
' separately, then clears the attached flag and raises Event_Disconnected with the stored reason.
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.calc

Namespace Storage
Friend MustInherit Class CStorage


    Public Event Event_Disconnected As EventType_ObjReturn

    Protected m_sDataBaseName As String = Nothing, m_sPath As String = ""
    Private m_bAttachedToShell As Boolean = False
    Public Event Event_RequestDisconectForDiskError As EventType_NoArgs
    Protected m_envContext As IEnv = New CNullEnv()

    Protected MustOverride Function DoAttachToDatabaseShellAndInfrastructure_io(ByRef dbAttached As CDataBase) As EAttachState

    ''' <summary>
    ''' m_bDisconnecting blocks re-entry while DoBeginDisconnect runs; m_bDisconnected is never
    ''' reset, so each instance disconnects at most once.
    ''' </summary>
    Private m_bDisconnecting As Boolean = False
    Private m_bDisconnected As Boolean = False


    Friend m_sLabel As String = ""
    ''' <summary>
    ''' Starts as Involuntary, so DisconnectionComplete without a prior BeginDisconnect reports the
    ''' generic unexpected-disconnection reason.
    ''' </summary>
    Private m_CauseForDisconnectin As ECause = ECause.Involuntary
    Protected m_sReasonForDisconnection As String = ""

    Friend MustOverride Function RestoreFrom_val(ByVal sSelectedFolder As String, ByRef sError As String) As EOpenResult
    Friend MustOverride Function GetListOfAvailableBackups(ByRef aBackups() As backup.CBackup, ByRef sError As String) As EOpenResult
    Friend MustOverride Function ChangeDataDesign(ByVal db As CDataBase, ByVal ddi As UI_DataDesign.CDataDictionaryImg, ByRef sError As String) As EOpenResult

    Protected Overridable Sub OnDisconnected(ByVal sReason As String)

        RaiseEvent Event_Disconnected(Me, New CEventArgs_ObjReturn(sReason))
    End Sub


    ''' <summary>
    ''' Builds a new locator on each read from the subclass's grand path and the database name.
    ''' </summary>
    Public ReadOnly Property p_DbLocator() As CDbLocator
        Get
            Return New CDbLocator(Me.p_GrandPath, Me.m_sDataBaseName)
        End Get
    End Property

    Public MustOverride ReadOnly Property p_GrandPath() As CGrandPath
    Public Overridable ReadOnly Property p_Volume() As EVolume
        Get
            Return EVolume.Quiet
        End Get
    End Property


    Public Sub New(ByVal sSystemPath As String, ByVal sDataBaseName As String, ByVal envContext As IEnv)
        Me.m_envContext = envContext
        m_sPath = sSystemPath
        m_sDataBaseName = sDataBaseName
    End Sub

    Public Sub OnRequestDisconectForDiskError()
        RaiseEvent Event_RequestDisconectForDiskError(Me, New System.EventArgs)
    End Sub
    Public ReadOnly Property p_sPath() As String
        Get
            Return m_sPath
        End Get
    End Property

    Public ReadOnly Property m_sName() As String
        Get
            Return m_sDataBaseName
        End Get
    End Property

    Public Function AttachToDatabaseShellAndInfrastructure_io(ByRef dbAttached As CDataBase) As EAttachState
        Dim iResult As EAttachState = DoAttachToDatabaseShellAndInfrastructure_io(dbAttached)
        ' Any state other than NotAttached counts as connected for p_bIsConnected.
        m_bAttachedToShell = (iResult <> EAttachState.NotAttached)
        Return iResult

    End Function
    Public MustOverride Function MakeReadSession(ByVal db As CDataBase) As CSession
    Public MustOverride Function MakeNewWriteSession(ByVal db As CDataBase) As CSession

    ''' <summary>
    ''' Calls made during or after the first one are ignored, along with their reason and cause.
    ''' Disconnected is set only after DoBeginDisconnect returns.
    ''' </summary>
    Public Sub BeginDisconnect(ByVal sReason As String, Optional ByVal Cause As ECause = ECause.Elective)

        If Not m_bDisconnected AndAlso Not m_bDisconnecting Then
            m_CauseForDisconnectin = Cause
            m_bDisconnecting = True
            g_Log.Log("Coms", ell.MoreInfo, m_sLabel + " Begin Storage Disconnection. - " + sReason)
            m_sReasonForDisconnection = sReason

            DoBeginDisconnect()


            m_bDisconnected = True
            m_bDisconnecting = False
        End If
    End Sub

    Public Sub DisconnectionComplete()
        g_Log.Log("Coms", ell.MoreInfo, m_sLabel + " Storage Disconnection Complete. - " + m_sReasonForDisconnection)


        m_bAttachedToShell = False

        ' Involuntary disconnections replace the stored reason with a fixed message before
        ' listeners receive it.
        If m_CauseForDisconnectin = ECause.Involuntary Then
            m_sReasonForDisconnection = "Unexpected disconnection from the server"
        End If

        OnDisconnected(m_sReasonForDisconnection)

    End Sub


    ''' <summary>
    ''' Changes only with the attach outcome and DisconnectionComplete, not with BeginDisconnect.
    ''' </summary>
    Public ReadOnly Property p_bIsConnected() As Boolean
        Get
            Return Me.m_bAttachedToShell
        End Get
    End Property

    Public Overridable Sub DoBeginDisconnect()

    End Sub

End Class


End Namespace
