' Controls when the store's views are recalculated, and connects the calculation engine to the
' attached database. Suspension works as a nesting counter. Each suspend hands back the new level
' as a token, and each resume must pass that same token back, in reverse order. While suspended,
' recalculations that would have run set m_bGlobalRecalculationMissed instead, and a resume policy
' decides what happens when the counter returns to zero. The "_val" entry points retry a "_try"
' routine inside a read session they open themselves when none is readable. The Calc.IEnv members
' mostly forward to m_dbs, and the disconnect and log-off routines close the database, then the
' storage, then clear members.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.Storage
Imports IXTETO.TestScriptLib
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Disp
Imports IXTETO.UI_General
Imports IXTETO.UI_Shortcuts
Imports IXTETO.UI_User
Imports IXTETO.Channel
Imports IXTETO.IXTETODb
Imports IXTETO.calc
Imports IXTETO.GenericUI
Imports IXTETO.UI_Display
Imports IXTETO.UI_Win
Imports IXTETO.IXTETODb_Dbs

Namespace Store

Partial Friend Class CStore
    Implements ICmdHandler, IGarbageControl, IWinName, Element.IPermissions, Storage.IMsgQueRentryManagement, IDbCustomer, Calc.IEnv

    ''' <summary>
    ''' Raised by the small On... and Test_... helpers below, so hosts can react to view-update
    ''' suspension, links, log-on, validation requests, garbage collection and location changes.
    ''' </summary>
    Public Event Event_ViewUpdateSupensionManagement As Element.EventType_ViewUpdateSupensionManagement
    Public Event Event_Link As general.EventType_Link
    Public Event Event_LoggingOn_val As EventType_EOpenResult
    Public Event Event_TestVAlidateRequested As general.EventType_NoArgs
    Public Event Event_CollectingGarbage As EventType_CollectingGarbage
    Public Event Event_RequestLocationAdded As EventType_RequestLocationAdded
    Public Event Event_LocationsChanged As EventType_LocationsChanged


#Region "Ensure Recalculation"

    ''' <summary>
    ''' Advances the database id cycle first, because a calculation can change the context it is
    ''' running in. It then tries once without opening a session. Only on NoReadableSession does it
    ''' open a read session and retry, and it retries only if the store is still fully connected. A
    ''' failed session start is mapped by idSessionToTor, and a failure to end the session turns the
    ''' result into Disconnected. bRecalculated is passed through unchanged to the "_try" call.
    ''' </summary>
    Friend Function RecalculateAccordingToUserPolicy_val(Optional ByRef bRecalculated As Boolean = False) As EOpenResult
        ' General Recalculate
        ' Is tocycle in phase 2

        'Protect as self calculation might effect the context it makes the calculation
        p_db.AdvanceIdCycle()

        Dim ToR As ETryOpenResult = RecalculateAccordingToUserPolicy_try(bRecalculated)

        If ToR = ETryOpenResult.NoReadableSession Then
            Dim iSession As Int32 = m_dbs.StartReadSession_att()
            ToR = idSessionToTor(iSession)
            If ToR = ETryOpenResult.OK Then
                If p_bFullyConnected Then
                    ToR = RecalculateAccordingToUserPolicy_try(bRecalculated)
                Else
                    ToR = ETryOpenResult.Disconnected
                End If
                If Not m_dbs.EndReadSession_att(iSession) Then
                    ToR = ETryOpenResult.Disconnected
                End If
            End If
        End If

        Return TorToEor(ToR)

    End Function

    ''' <summary>
    ''' Returns True only when the final result is OK. A new CUpdateArgs is built for the retry, so
    ''' the cycle id and the recalc flags are read again inside the new session.
    ''' </summary>
    Private Function UpdateViewCalculationsSubjectToSuspension_val() As Boolean
        Dim ToR As ETryOpenResult
        ToR = UpdateViewCalculationsSubjectToSuspension_try(New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing))

        If ToR = ETryOpenResult.NoReadableSession Then

            Dim iSession As Integer = m_dbs.StartReadSession_att()
            ' A negative session id means no session could be opened, and that is reported as
            ' Disconnected. If the session opens but cannot be ended, the result is GeneralFailure
            ' even when the retry itself succeeded.
            If iSession >= 0 Then
                ToR = UpdateViewCalculationsSubjectToSuspension_try(New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing))

                If Not m_dbs.EndReadSession_att(iSession) Then
                    ToR = ETryOpenResult.GeneralFailure
                End If
            Else
                ToR = ETryOpenResult.Disconnected
            End If
        End If

        Return (ToR = ETryOpenResult.OK)
    End Function

    ''' <summary>
    ''' While recalculation is suspended, nothing is calculated and the result is OK. The missed
    ''' flag is set instead, so a later IfMissed resume knows to recalculate. The flag is cleared
    ''' only after a recalculation that returns OK.
    ''' </summary>
    Private Function UpdateViewCalculationsSubjectToSuspension_try(ByVal ua As CUpdateArgs) As ETryOpenResult

        Dim ToR As ETryOpenResult = ETryOpenResult.OK

        If Not p_bGlobalRecalculateionSuspended Then
            ToR = OnRecalculate_try(ua)
            If ToR = ETryOpenResult.OK Then
                m_bGlobalRecalculationMissed = False
            End If
        Else
            m_bGlobalRecalculationMissed = True
        End If
        Return ToR
    End Function

    ''' <summary>
    ''' Uses the same retry-in-a-read-session pattern as
    ''' UpdateViewCalculationsSubjectToSuspension_val. It is called by ResumeRecalc_val once the
    ''' suspension counter has dropped to zero.
    ''' </summary>
    Private Function ExecuteRecalcResumptionAtZeroPolicy_val(ByVal GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy) As Boolean
        Dim ToR As ETryOpenResult

        ToR = ExecuteRecalcResumptionAtZeroPolicy_try(GlobalRecalculationResumeAtZeroPolicy)

        If ToR = ETryOpenResult.NoReadableSession Then
            Dim iSession As Integer = m_dbs.StartReadSession_att() 'Silent
            If iSession >= 0 Then
                ToR = ExecuteRecalcResumptionAtZeroPolicy_try(GlobalRecalculationResumeAtZeroPolicy)

                If Not m_dbs.EndReadSession_att(iSession) Then
                    ToR = ETryOpenResult.GeneralFailure
                End If
            Else
                ToR = ETryOpenResult.Disconnected
            End If
        End If

        Return (ToR = ETryOpenResult.OK)

    End Function
    Private Function ExecuteRecalcResumptionAtZeroPolicy_try(ByVal GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy) As ETryOpenResult
        Dim ToR As ETryOpenResult = ETryOpenResult.OK

        ' With no database this returns OK and does nothing. The update flags come from
        ' p_UpdateFlagsRecalc_PolicyAndSuspension, which reads the counter, the user policy and
        ' the missed flag as they are at this moment.
        If Not p_db Is Nothing Then

            Dim ua As New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), p_UpdateFlagsRecalc_PolicyAndSuspension(), Nothing)

            Select Case GlobalRecalculationResumeAtZeroPolicy
                ' In line with the user policy, the recalculation runs only under the Automatic
                ' policy. Otherwise OnMissedRecalc is called and the result stays OK.
                Case EGlobalRecalculationResumeAtZeroPolicy.Allways_InLineWithUserPolicy
                    If m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic Then
                        ToR = OnRecalculate_try(ua)
                    Else
                        OnMissedRecalc()
                    End If
                Case EGlobalRecalculationResumeAtZeroPolicy.Allways_OverridingUserPolicy
                    ToR = OnRecalculate_try(ua)
                ' IfMissed recalculates only when some recalculation was skipped during the
                ' suspension. Never does nothing at all, so the result is OK.
                Case EGlobalRecalculationResumeAtZeroPolicy.IfMissed
                    If m_bGlobalRecalculationMissed Then
                        ToR = OnRecalculate_try(ua)
                    End If
                Case EGlobalRecalculationResumeAtZeroPolicy.Never

            End Select
        End If
        Return ToR
    End Function
    ''' <summary>
    ''' isl must be the token the matching suspend returned, and the assert checks that it equals
    ''' the current level. For example, two nested suspends return 1 and then 2, so the resumes must
    ''' pass 2 and then 1. Only the resume that reaches zero applies the policy. Inner resumes only
    ''' record, through DoNotResuming, that a recalculation is now owed.
    ''' </summary>
    Private Function ResumeRecalc_try(ByVal isl As Integer, ByVal GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy) As ETryOpenResult
        Dim ToR As ETryOpenResult = ETryOpenResult.OK

        gAssert(m_GlobalRecalculateionSuspensionCounter = isl, "")
        m_GlobalRecalculateionSuspensionCounter = isl - 1

        If m_GlobalRecalculateionSuspensionCounter = 0 Then
            ToR = ExecuteRecalcResumptionAtZeroPolicy_try(GlobalRecalculationResumeAtZeroPolicy)
        Else
            DoNotResuming(GlobalRecalculationResumeAtZeroPolicy)
        End If
        Return ToR
    End Function
    ''' <summary>
    ''' Has the same counter rules as ResumeRecalc_try. It returns True while the counter is still
    ''' above zero. At zero it returns the success value of ExecuteRecalcResumptionAtZeroPolicy_val,
    ''' which GlobalRecalculationManagement stores in e.m_bDiconnected.
    ''' </summary>
    Private Function ResumeRecalc_val(ByVal isl As Integer, ByVal GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy) As Boolean
        gAssert(m_GlobalRecalculateionSuspensionCounter = isl, "")
        m_GlobalRecalculateionSuspensionCounter = isl - 1

        Dim bDisconnected As Boolean = True

        If m_GlobalRecalculateionSuspensionCounter = 0 Then
            bDisconnected = ExecuteRecalcResumptionAtZeroPolicy_val(GlobalRecalculationResumeAtZeroPolicy)
        Else
            DoNotResuming(GlobalRecalculationResumeAtZeroPolicy)
        End If
        Return bDisconnected
    End Function
    ''' <summary>
    ''' Called for a resume that leaves the counter above zero. It sets the missed flag when the
    ''' policy would have recalculated at zero, so the outermost resume still recalculates under
    ''' IfMissed. IfMissed and Never leave the flag as it is.
    ''' </summary>
    Private Sub DoNotResuming(ByVal GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy)
        Select Case GlobalRecalculationResumeAtZeroPolicy
            Case EGlobalRecalculationResumeAtZeroPolicy.Allways_InLineWithUserPolicy
                If m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic Then
                    m_bGlobalRecalculationMissed = True
                End If
            Case EGlobalRecalculationResumeAtZeroPolicy.Allways_OverridingUserPolicy
                m_bGlobalRecalculationMissed = True
        End Select
    End Sub
    ''' <summary>
    ''' Drops every nesting level at once without recalculating and without touching the missed
    ''' flag. If a readable session is open, its end-of-session override is put back to follow the
    ''' user policy.
    ''' </summary>
    Private Sub AbortRecacalulationSuspension()
        m_GlobalRecalculateionSuspensionCounter = 0
        If (m_dbs IsNot Nothing) AndAlso (m_dbs.p_ReadbleSession IsNot Nothing) Then
            m_dbs.p_ReadbleSession.SetTermincalRecalcPolicyOverride(ERecalculateInstruction.AsPerUserPolicy)
        End If
    End Sub

    ''' <summary>
    ''' When a read session is open, no calculation runs here. An Override request only marks the
    ''' session to recalculate, overriding the user policy, and InLineWith leaves the session as it
    ''' is. In both cases the result is the value already held in e.m_TryOpenResult. Without a
    ''' session it recalculates now, subject to suspension and policy.
    ''' </summary>
    Private Function GlobalRecalculation_Try(ByVal e As CEventArgs_EnsureRecalculationTry) As ETryOpenResult
        If m_dbs.p_ReadbleSession IsNot Nothing Then
            If e.m_UserPolicyTreatment = EUserPolicyTreatment.Override Then
                m_dbs.p_ReadbleSession.SetTermincalRecalcPolicyOverride(ERecalculateInstruction.Yes_OverridingUserPolicy)
            End If
        Else
            e.m_TryOpenResult = UpdateViewCalculationsSubjectToAvailability_try(e.m_ua)
        End If

        Return e.m_TryOpenResult

    End Function
    ''' <summary>
    ''' Returns OK even when it does not calculate. In that case, because of suspension or a
    ''' non-Automatic policy, OnMissedRecalc is called instead.
    ''' </summary>
    Private Function UpdateViewCalculationsSubjectToAvailability_try(ByVal ua As CUpdateArgs) As ETryOpenResult
        Dim ToR As ETryOpenResult = ETryOpenResult.OK

        If p_bGlobalAutoRecalcAvailable Then
            ToR = OnRecalculate_try(ua)
        Else
            OnMissedRecalc()
        End If
        Return ToR

    End Function
    ''' <summary>
    ''' Single dispatcher for all suspension requests, reached through
    ''' OnGlobalRecalculationManagementRequest. Results go back through fields of the same
    ''' event-args object. m_bDiconnected is reset first, so every request except ResumeRecalc_val
    ''' reports False there.
    ''' </summary>
    Private Sub GlobalRecalculationManagement(ByVal e As CEventArgs_GlobalRecalculationManagement)

        e.m_bDiconnected = False
        Select Case e.m_ManagementRequest
            Case EGlobalRecalculationManagementRequest.EnsureCurrentSusspensionCausesRecalcOverridingUserPolicy
                EnsureDelayedCalculation()

            Case EGlobalRecalculationManagementRequest.EnsureCurrentSusspensionCausesRecalcInLineWithUserPolicy
                If m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic Then EnsureDelayedCalculation()

            Case EGlobalRecalculationManagementRequest.ResumeRecalc_try
                e.m_tor = ResumeRecalc_try(e.m_isgrl, e.m_GlobalRecalculationResumeAtZeroPolicy)

            Case EGlobalRecalculationManagementRequest.ResumeRecalc_val
                e.m_bDiconnected = ResumeRecalc_val(e.m_isgrl, e.m_GlobalRecalculationResumeAtZeroPolicy)

            ' The new level is returned as the token for the matching resume. For example, with
            ' the counter at 0, this sets it and m_isgrl to 1.
            Case EGlobalRecalculationManagementRequest.SuspendRecalc
                m_GlobalRecalculateionSuspensionCounter += 1
                e.m_isgrl = m_GlobalRecalculateionSuspensionCounter

            Case EGlobalRecalculationManagementRequest.AbortSuspension
                AbortRecacalulationSuspension()
                e.m_isgrl = 0

            ' Any request value not handled above stops execution through gStop.
            Case Else
                gStop()
        End Select

    End Sub

    Public ReadOnly Property p_bGlobalRecalculateionSuspended() As Boolean
        Get
            Return (m_GlobalRecalculateionSuspensionCounter > 0)
        End Get
    End Property


    ''' <summary>
    ''' Inside a read session, it marks the session to recalculate when the session ends, overriding
    ''' the user policy. Outside a session it can only record a missed recalculation, which is valid
    ''' only while suspended. With neither a session nor a suspension, the assert fires and nothing
    ''' is recorded.
    ''' </summary>
    Friend Sub EnsureDelayedCalculation()
        ' If DB not incalc mode then do it in line with user preference
        If m_dbs.p_ReadbleSession IsNot Nothing Then
            m_dbs.p_ReadbleSession.SetTermincalRecalcPolicyOverride(ERecalculateInstruction.Yes_OverridingUserPolicy)
        Else
            If p_bGlobalRecalculateionSuspended Then
                m_bGlobalRecalculationMissed = True
            Else
                gAssert(False, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when the counter is zero and the user policy is Automatic. Both operands of And
    ''' are always evaluated.
    ''' </summary>
    Friend ReadOnly Property p_bGlobalAutoRecalcAvailable() As Boolean
        Get
            p_bGlobalAutoRecalcAvailable = Not (p_bGlobalRecalculateionSuspended) And p_bGlobalAutoRecalcMode
        End Get
    End Property

    Friend ReadOnly Property p_bGlobalAutoRecalcMode() As Boolean
        Get
            p_bGlobalAutoRecalcMode = (m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic)
        End Get
    End Property

    ''' <summary>
    ''' Unlike p_UpdateFlagsRecalc_PolicyAndSuspension below, this ignores suspension and looks at
    ''' the user policy alone.
    ''' </summary>
    Friend ReadOnly Property p_UpdateFlagsRecalc_Policy() As EUpdateFlags
        Get
            If p_bGlobalAutoRecalcMode Then
                Return EUpdateFlags.Calculate
            Else
                Return EUpdateFlags.none
            End If
        End Get
    End Property

    Friend ReadOnly Property p_UpdateFlagsRecalc_PolicyAndSuspension() As EUpdateFlags
        Get
            If p_bGlobalAutoRecalcAvailable Then
                Return EUpdateFlags.Calculate
            Else
                Return EUpdateFlags.none
            End If
        End Get
    End Property
    ' Returns negative values if for any reason a recalculation was missed: Suspended / Disabled
    Friend Function GetResolveCycleIdInLineWithGlobalPolicyAndSuspension() As Integer
        If p_bGlobalAutoRecalcAvailable Then
            Return p_db.GetUpdateCycleId(EWithRecalculation.Yes)
        Else
            OnMissedRecalc()
            Return -p_db.GetUpdateCycleId(EWithRecalculation.Yes)
        End If
    End Function
#End Region
    Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
        Get
            Return m_sWinName
        End Get
    End Property


    Friend ReadOnly Property p_eiidUserManager() As CEIID
        Get
            p_eiidUserManager = m_eUserManager.p_Eiid
        End Get
    End Property

    ''' <summary>
    ''' BinaryWriter.Write(String) writes a length prefix followed by the UTF-8 bytes, so a
    ''' BinaryReader.ReadString can read the buffer back. For example, "abc" becomes 4 bytes: a
    ''' length byte of 3, then the three characters. The stream is rewound before being copied into
    ''' a buffer of exactly its length.
    ''' </summary>
    Friend Function WriteStringToBlobListField_AR_Att(ByVal txt As String, ByVal fBlobList As CField) As EOpenResult
        Dim buffer As Byte()
        Dim bw As BinaryWriter
        Dim ms As New MemoryStream
        bw = New BinaryWriter(ms)
        bw.Write(txt)
        buffer = New Byte(CInt(ms.Length) - 1) {}
        ms.Seek(0, SeekOrigin.Begin)
        ms.Read(buffer, 0, CInt(ms.Length))
        Return PutBufferToListOfBlobsUsingATransaction_AR_Att(buffer, fBlobList)
    End Function


    Friend Sub OnViewUpdateSupensionManagement_Suspend()
        RaiseEvent Event_ViewUpdateSupensionManagement(Me, New CEventArgs_ViewUpdateSupensionManagement(EViewUpdateSupensionAction.DoSuspend))
    End Sub

    Friend Sub OnViewUpdateSupensionManagement_Resume()
        RaiseEvent Event_ViewUpdateSupensionManagement(Me, New CEventArgs_ViewUpdateSupensionManagement(EViewUpdateSupensionAction.DoResume))
    End Sub


    ''' <summary>
    ''' Looks for the first field definition of the user object root type that references element
    ''' type uid, and returns that field of the root element. It returns Nothing when no definition
    ''' matches.
    ''' </summary>
    Friend Function GetUserRootField(ByVal uid As Long) As CField
        Dim zFd As CFieldDef
        For Each zFd In p_etUserObjectRoot.p_zFieldDefs
            If zFd.m_uidRefElementType = uid Then
                Return p_eUserObjectRoot.p_field(zFd.m_fid)
            End If
        Next
        Return Nothing
    End Function


    Friend Sub Test_ValidateRequested()
        RaiseEvent Event_TestVAlidateRequested(Me, New EventArgs)
    End Sub

    Friend Sub OnLink(ByVal e As general.CEventArgs_Link)
        ' Setting new link for a given control/CrlCommandInstance

        RaiseEvent Event_Link(Me, e)


    End Sub
    ''' <summary>
    ''' Default property. Without a user manager it returns a new empty Collection instead of
    ''' Nothing, so callers can always iterate the result.
    ''' </summary>
    Default Public ReadOnly Property p_User(ByVal ActivationRequirements As EActivationRequirements) As Collection

        Get
            If m_UserManager IsNot Nothing Then
                Return m_UserManager.p_zUsers(ActivationRequirements)
            Else
                Return New Collection
            End If
        End Get
    End Property

    Public Sub OnCollectingGarbage(ByVal e As CEventArgs_GarbageCollecton)
        RaiseEvent Event_CollectingGarbage(Me, e)
    End Sub


    ''' <summary>
    ''' Works like recalculation suspension: a counter above zero means suspended, and the value is
    ''' a nesting level.
    ''' </summary>
    Friend ReadOnly Property p_bIsGarbageCollectionSuspended() As Boolean
        Get
            Return (m_iGarbageCollecitonSuspensionLevel > 0)
        End Get
    End Property
    ''' <summary>
    ''' isl must be the level returned by the matching SuspendGarbageCollection, and resumes must
    ''' happen in reverse order. Resuming only decrements the counter; it does not start a
    ''' collection.
    ''' </summary>
    Public Sub ResumeGarbageCollection(ByVal isl As Int32) Implements IGarbageControl.ResumeGarbageCollection
        gAssert(m_iGarbageCollecitonSuspensionLevel = isl, "")
        m_iGarbageCollecitonSuspensionLevel = isl - 1
    End Sub

    Public Function SuspendGarbageCollection() As Int32 Implements IGarbageControl.SuspendGarbageCollection
        m_iGarbageCollecitonSuspensionLevel += 1
        gAssert(m_iGarbageCollecitonSuspensionLevel > 0, "")
        Return m_iGarbageCollecitonSuspensionLevel
    End Function


    ''' <summary>
    ''' Answers the database's request by showing the element browse dialog modally over
    ''' e.m_formModalParent. On OK it returns the selected element's calculation address; on any
    ''' other result it returns Nothing. A form shown with ShowDialog is not disposed when it
    ''' closes, so it is disposed here.
    ''' </summary>
    Private Sub m_dbs_Event_QueryUserForObjectRefAddress(ByVal sender As Object, ByVal e As Element.CEventArgs_QueryUserForObjectRefAddress) Handles m_dbs.Event_QueryUserForObjectRefAddress
        Dim GenDlgBrowse As New WGenericDlg_Browse(Me, Nothing, p_sWinName & ".ElBrowse", Nothing)
        GenDlgBrowse.ShowDialog(e.m_formModalParent)

        If GenDlgBrowse.p_Result = EGenericDlgResult.OK Then
            e.m_sAddress = GenDlgBrowse.p_eiidSelected.p_sCalcAddress
        Else
            e.m_sAddress = Nothing
        End If
        GenDlgBrowse.Dispose()
    End Sub
    ''' <summary>
    ''' Returns Nothing when no database is attached.
    ''' </summary>
    Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements Calc.IEnv.QueryUserForObjectRefAddress
        If m_dbs IsNot Nothing Then
            Return m_dbs.QueryUserForObjectRefAddress(formModalParent)
        End If
        Return Nothing
    End Function


    Friend Function Env_GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long, ByRef objRet As Calc.IObj) As ETryOpenResult
        Return m_dbs.ENV_GetInstance_try_tr(uidObjDef, idInstance, objRet)
    End Function
    ''' <summary>
    ''' Private Calc.IEnv implementation. It and the other Env_ forwarders below use m_dbs without a
    ''' null check, so they expect a database to be attached.
    ''' </summary>
    Private Function GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long, ByRef objRet As Calc.IObj) As ETryOpenResult Implements Calc.IEnv.GetInstance_try_tr
        Return Env_GetInstance_try_tr(uidObjDef, idInstance, objRet)
    End Function

    ''' <summary>
    ''' Returns an empty collection unless the field is open and its definition has a nonzero
    ''' apparent reference uid. Each element in the field's apparent list becomes an enum-reference
    ''' term built from the element's original id and database id. Elements missing either id are
    ''' skipped.
    ''' </summary>
    Public Shared Function GetListOfEnumTerms(ByVal env As Calc.IEnv, ByVal fEnum As CField) As System.Collections.ObjectModel.Collection(Of Calc.CTerm)
        Dim zteEnum As New System.Collections.ObjectModel.Collection(Of Calc.CTerm)
        If fEnum.p_bIsOpen Then
            If fEnum.p_FieldDef.p_uidAparantRef <> 0 Then
                For Each eiid As CEIID In fEnum.m_zeiidAparantList

                    Dim iId As Integer
                    Dim sDbId As String

                    If GetEnumIdsFromEiid(eiid.p_e, sDbId, iId) Then
                        zteEnum.Add(New Calc.CTerm_EnumRef(env, fEnum.p_FieldDef.p_uidAparantRef, iId, sDbId))
                    End If
                Next
            End If
        End If
        Return zteEnum
    End Function

    ''' <summary>
    ''' Returns False when eVal is Nothing or either id field is missing. Each output is written
    ''' only when its own field exists, so with a False result one output may have been set and the
    ''' other left as it was.
    ''' </summary>
    Public Shared Function GetEnumIdsFromEiid(ByVal eVal As CElement, ByRef sidDbOriginal As String, ByRef idOriginal As Integer) As Boolean
        Dim bOk As Boolean = True
        If eVal IsNot Nothing Then

            Dim fDbID As CField = eVal.p_field(k_fidEnum_InitialDb)
            If fDbID IsNot Nothing Then
                sidDbOriginal = fDbID.p_flstr
            Else
                bOk = False
            End If
            Dim fidOriginal As CField = eVal.p_field(k_fidEnum_InitialId)
            If fidOriginal IsNot Nothing Then
                idOriginal = fidOriginal.p_int32
            Else
                bOk = False
            End If
        Else
            bOk = False
        End If
        Return bOk
    End Function

    Public Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef idOriginal As Integer, ByRef sidDbOriginal As String) As ETryOpenResult Implements Calc.IEnv.GetEnumRefFromEnumKey_try_tr
        Return m_dbs.GetEnumRefFromEnumKey_try_tr(sObjDef, sKey, idOriginal, sidDbOriginal)

    End Function

    Public Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef sRefAddress As String) As ETryOpenResult Implements Calc.IEnv.GetRefAddressFromEnumKey_try_tr
        Return m_dbs.GetRefAddressFromEnumKey_try_tr(sObjDef, sKey, sRefAddress)
    End Function
    Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements Calc.IEnv.IsReservedWord
        Return m_dbs.IsReservedWord(sLabel)
    End Function

    Friend ReadOnly Property p_iDataDictionaryVersion() As Integer
        Get
            Return m_dbs.p_iDataDictionaryVersion
        End Get
    End Property

    Friend Sub AbortAnyCurrentConnectionQuietly_val()
        DisconnectFromDb_Val(EVolume.Quiet)
    End Sub

    ''' <summary>
    ''' Safe to call more than once: with no database it does nothing. A full attachment is
    ''' downgraded to Attatched_NoInfrastructure because the storage is still attached, and other
    ''' attach states are left as they are.
    ''' </summary>
    Public Sub EnsureDbClosed(ByVal Volume As EVolume, ByVal sREason As String, ByVal RaiseDisconnectedEvent As ERaiseDisconnectedEvent)
        ' With Main the disconnection event handler will be called twice

        If m_dbs IsNot Nothing Then
            m_dbs.Disconnect_WithoutStop(sREason, Volume, RaiseDisconnectedEvent)
            m_dbs = Nothing
            If m_AttatchResult = EAttachState.Attatched_Full Then
                m_AttatchResult = EAttachState.Attatched_NoInfrastructure
            End If
        End If
    End Sub
    ''' <summary>
    ''' Starts an elective disconnect of the storage and clears the attach state to NotAttached. It
    ''' does nothing when no storage is attached.
    ''' </summary>
    Public Sub EnsureStorageDisconnected(ByVal sReason As String)

        If m_storageAttached IsNot Nothing Then
            m_storageAttached.BeginDisconnect(sReason, ECause.Elective)
            m_storageAttached = Nothing
            m_AttatchResult = EAttachState.NotAttached
        End If
    End Sub
    ''' <summary>
    ''' The database is closed before the storage, and the connection members are cleared last.
    ''' A partial connection has no database to send the disconnected notice, so it is sent here.
    ''' </summary>
    Friend Sub DisconnectFromDb_Val(Optional ByVal Volume As EVolume = EVolume.Load, Optional ByVal sReason As String = "")

        ' Must be worked out before the two calls below, because they clear m_dbs and
        ' m_storageAttached. It is True only when storage is attached without a database.
        Dim bPartial As Boolean = m_dbs Is Nothing AndAlso m_storageAttached IsNot Nothing
        EnsureDbClosed(Volume, sReason, ERaiseDisconnectedEvent.Yes)
        EnsureStorageDisconnected(sReason)
        ClearConnectionMembers()
        If bPartial Then OnDbDisconnected()

    End Sub
    ''' <summary>
    ''' The result of LogOff_val is ignored, so the disconnect always happens, even when logging off
    ''' fails.
    ''' </summary>
    Friend Sub LogOffAndDisconect_val(Optional ByVal Volume As EVolume = EVolume.Load)
        LogOff_val()
        DisconnectFromDb_Val(Volume)
    End Sub

    ''' <summary>
    ''' The logging-off hook runs first. Only then, if a local user exists, are its logon properties
    ''' reset inside a write session. m_LocalUser is cleared whatever the session outcome. Without a
    ''' local user, the hook's result is returned and OnDataBaseLoggedOff is not called.
    ''' </summary>
    Friend Function LogOff_val() As EOpenResult
        Dim eorToR As EOpenResult = EOpenResult.OK

        eorToR = OnDataBaseLoggingOff_val() ' This function just disables the generation of the DoValidate event during the logging off

        If eorToR = EOpenResult.OK And m_LocalUser IsNot Nothing Then
            ' Reset the logon data that can not cross sessions

            Dim iSession As Int32 = m_dbs.StartWriteSession(True)
            eorToR = idSessionToEor(iSession)
            If eorToR = EOpenResult.OK Then
                m_LocalUser.SetLogonProperties_AssumeWrite(0, m_ActivationInfo.m_idInstalationId)
                m_dbs.EndWriteSession(iSession)
            ElseIf eorToR <> EOpenResult.CancelledByUser Then
                If p_bFullyConnected Then
                    eorToR = EOpenResult.GeneralFailure
                Else
                    eorToR = EOpenResult.Disconnected
                End If
            End If
            m_LocalUser = Nothing

            ' The logged-off notification is sent only when both the hook and the reset succeeded.
            If eorToR = EOpenResult.OK Then
                OnDataBaseLoggedOff()
            End If

        End If
        Return eorToR
    End Function

    ''' <summary>
    ''' Reading values needs the database, so m_dbs is passed in; writing does not.
    ''' </summary>
    Public Function BrGetValue(ByVal br As System.IO.BinaryReader) As System.Object Implements Calc.IEnv.BrGetValue
        Return CDataBase.BrGetValue(m_dbs, br)
    End Function

    Public Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object) Implements Calc.IEnv.BwPutValue
        CDataBase.BwPutValue(bw, value)
    End Sub

    Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Int32 = 1) As Int64 Implements Calc.IEnv.GetNextFreeDinamicObjDefIdGroup
        Return m_dbs.ENV_GetNextFreeDinamicObjDefIdGroup(iGroupSize)
    End Function

    Friend Function Env_GetObjDef(ByVal id As Int64, Optional ByVal Ghost As Calc.EGhost = Calc.EGhost.No) As Calc.IObjDef

        Dim objD As Calc.IObjDef = m_dbs.ENV_GetObjDef(id, Ghost)
        Return objD
    End Function
    Private Function GetObjDef(ByVal id As Long, Optional ByVal Ghost As EGhost = EGhost.No) As IObjDef Implements IEnv.GetObjDef
        Return Env_GetObjDef(id, Ghost)
    End Function


    Friend Function Env_GetObjDef(ByVal sName As String) As Calc.IObjDef

        Dim objD As Calc.IObjDef = m_dbs.ENV_GetObjDef(sName)

        Return objD
    End Function
    Private Function GetObjDef(ByVal sname As String) As Calc.IObjDef Implements Calc.IEnv.GetObjDef
        Return Env_GetObjDef(sname)
    End Function

    ''' <summary>
    ''' Exposes the data dictionary's enum type collection as it is; no copy is made here.
    ''' </summary>
    Public Function p_EnumTypes() As Collection Implements Calc.IEnv.p_EnumTypes
        Return m_dbs.m_DataDictionary.p_zEnumTypes
    End Function
    Public Function p_EnumType(ByVal uid As Long) As CEnumTypeDefId Implements Calc.IEnv.p_EnumType
        Return Me.m_dbs.p_EnumType(uid)
    End Function
    Public Function p_Env_EnumType(ByVal sName As String) As CEnumTypeDefId Implements Calc.IEnv.p_EnumType
        Return Me.m_dbs.p_EnumType(sName)
    End Function

    Public Function p_zEnvProps() As Collection Implements Calc.IEnv.p_zEnvProps
        Return Me.m_dbs.p_zEnvProps()
    End Function

    Friend Function Env_GetEnvValue_try(ByVal ua As CUpdateArgs, ByVal pid As Integer, ByRef result As Object) As ETryOpenResult
        Return m_dbs.ENV_GetEnvValue_try(ua, pid, result)
    End Function
    Private Function GetGetEnvValue_try(ua As CUpdateArgs, pid As Integer, ByRef result As Object) As ETryOpenResult Implements IEnv.GetGetEnvValue_try
        Return Env_GetEnvValue_try(ua, pid, result)
    End Function

    Friend Function GetEnvProp(ByVal pidEnvProp As Integer) As IPropDef Implements Calc.IEnv.GetEnvProp
        Return m_dbs.ENV_GetEnvProp(pidEnvProp)
    End Function

    Friend Function GetEnvProp(ByVal sEnvProp As String) As Calc.IPropDef Implements Calc.IEnv.GetEnvProp
        Return m_dbs.ENV_GetEnvProp(sEnvProp)
    End Function


    ''' <summary>
    ''' The data dictionary counts as locked while the semaphore count is above zero.
    ''' </summary>
    Friend ReadOnly Property p_bDataDictionaryLocked() As Boolean
        Get
            Return m_ifilesDataDictionaryemaphore > 0
        End Get
    End Property


    ''' <summary>
    ''' Returns False without a database. Otherwise it returns the database's result for the given
    ''' depth; the default -1 is passed through unchanged.
    ''' </summary>
    Public Function EndWriteSession(Optional ByVal iSessionDepth As Int32 = -1) As Boolean
        If (m_dbs IsNot Nothing) Then
            Return m_dbs.EndWriteSession(iSessionDepth)
        End If
        Return False
    End Function
    Public Function EndReadSession_att(ByVal iSessionDepth As Integer) As Boolean
        If (m_dbs IsNot Nothing) Then
            Return m_dbs.EndReadSession_att(iSessionDepth)
        End If
        Return False
    End Function

    Private Sub OnGlobalRecalculationManagementRequest(ByVal e As CEventArgs_GlobalRecalculationManagement)
        GlobalRecalculationManagement(e)
    End Sub
    Private Sub OnEnsureGlobalRecalculation(ByVal e As CEventArgs_EnsureRecalculationTry)
        GlobalRecalculation_Try(e)
    End Sub

    ''' <summary>
    ''' Returns the new nesting level. Keep this value and pass it to the matching
    ''' ResumeGlobalRecalculation__try or __val call.
    ''' </summary>
    Friend Function SuspendGlobalRecalculation() As Integer
        Dim e As New CEventArgs_GlobalRecalculationManagement
        e.m_ManagementRequest = EGlobalRecalculationManagementRequest.SuspendRecalc

        OnGlobalRecalculationManagementRequest(e)
        Return e.m_isgrl
    End Function

    ''' <summary>
    ''' The default policy is IfMissed, so the outermost resume recalculates only if something was
    ''' skipped during the suspension. Inner resumes return OK without calculating.
    ''' </summary>
    Friend Function ResumeGlobalRecalculation__try(ByVal isgrl As Integer, Optional ByVal GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy = EGlobalRecalculationResumeAtZeroPolicy.IfMissed) As ETryOpenResult
        Dim eGrm As New CEventArgs_GlobalRecalculationManagement
        eGrm.m_isgrl = isgrl
        eGrm.m_ManagementRequest = EGlobalRecalculationManagementRequest.ResumeRecalc_try
        eGrm.m_GlobalRecalculationResumeAtZeroPolicy = GlobalRecalculationResumeAtZeroPolicy

        OnGlobalRecalculationManagementRequest(eGrm)
        Return eGrm.m_tor

    End Function
    ''' <summary>
    ''' Returns the value that ResumeRecalc_val stores in m_bDiconnected: True while still nested,
    ''' otherwise whether the resumption at zero succeeded.
    ''' </summary>
    Friend Function ResumeGlobalRecalculation__val(ByVal isgrl As Integer, Optional ByVal GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy = EGlobalRecalculationResumeAtZeroPolicy.IfMissed) As Boolean
        Dim eGrm As New CEventArgs_GlobalRecalculationManagement
        eGrm.m_isgrl = isgrl
        eGrm.m_ManagementRequest = EGlobalRecalculationManagementRequest.ResumeRecalc_val
        eGrm.m_GlobalRecalculationResumeAtZeroPolicy = GlobalRecalculationResumeAtZeroPolicy

        OnGlobalRecalculationManagementRequest(eGrm)
        Return eGrm.m_bDiconnected

    End Function
    ''' <summary>
    ''' The token is stored, but AbortSuspension drops every level to zero whatever value is passed.
    ''' </summary>
    Friend Sub AbortGlobalRecalculationSuspension(ByVal isgrl As Integer)
        Dim eGrm As New CEventArgs_GlobalRecalculationManagement
        eGrm.m_isgrl = isgrl
        eGrm.m_ManagementRequest = EGlobalRecalculationManagementRequest.AbortSuspension

        OnGlobalRecalculationManagementRequest(eGrm)
    End Sub

    ''' <summary>
    ''' The result is whatever GlobalRecalculation_Try leaves in the event args. Inside a read
    ''' session that is the constructor's value, because no calculation runs there.
    ''' </summary>
    Friend Function EnsureRecalculation_try(ByVal ua As CUpdateArgs, ByVal UserPolicyTreatment As EUserPolicyTreatment) As ETryOpenResult
        Dim ea As New CEventArgs_EnsureRecalculationTry(ua, UserPolicyTreatment)

        OnEnsureGlobalRecalculation(ea)
        Return ea.m_TryOpenResult
    End Function
    Friend Sub EnsureCurrentGlobalRecalculationSusspensionCausesRecalculation(ByVal UserPolicyTreatment As EUserPolicyTreatment)
        Dim eGrm As New CEventArgs_GlobalRecalculationManagement

        ' Any treatment other than InLineWith is handled as overriding the user policy.
        If UserPolicyTreatment = EUserPolicyTreatment.InLineWith Then
            eGrm.m_ManagementRequest = EGlobalRecalculationManagementRequest.EnsureCurrentSusspensionCausesRecalcInLineWithUserPolicy
        Else
            eGrm.m_ManagementRequest = EGlobalRecalculationManagementRequest.EnsureCurrentSusspensionCausesRecalcOverridingUserPolicy
        End If
        OnGlobalRecalculationManagementRequest(eGrm)
    End Sub
    ''' <summary>
    ''' Points the database's tables at the user object root when that element is occupied, then
    ''' lets event handlers change the result. The result stays OK if no handler changes it.
    ''' </summary>
    Protected Function OnLoggedOn_val() As EOpenResult

        If IsEiidOccupied(p_eiidUserObjectRoot) Then
            m_dbs.SetTablesElement(p_eiidUserObjectRoot)
        End If

        Dim ea As New CEventArgs_OpenResult(EOpenResult.OK)
        RaiseEvent Event_LoggingOn_val(Me, ea)

        Return ea.m_eorRet

    End Function

    Friend Sub OnRequestLocationAdded(ByVal e As CEventArgs_RequestLocationAdded)
        RaiseEvent Event_RequestLocationAdded(Me, e)
    End Sub

    Private Sub OnLocationsChanged(ByVal locId As CLocID)
        RaiseEvent Event_LocationsChanged(Me, New CEVentArgs_LocationsChanged(locId))
    End Sub
End Class
End Namespace
