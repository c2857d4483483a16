' CStore sits between the attached storage, the database object m_dbs, the main window and UI
' listeners, and turns most requests into events. In the methods ending in _val or _try, an
' argument object is raised, handlers write their outcome into it, and the method returns that
' field. Path, locator, name and connection state are all derived from m_storageAttached and the
' attach state. The recalculation policy decides whether an update raises a recalculation event or
' only a missed-recalc event. Permission checks run against the local user and show a message box
' only at EVolume.Load. SetMain must run before anything that reaches m_main directly, such as the
' tutorial requests.
Imports IXTETO.Interop.Windows
Imports IXTETO.UI_General.modUI_General
Imports IXTETO.general.modGeneral
Imports IXTETO.general.modMsgBox
Imports IXTETO.general.modNumber
Imports IXTETO.UI_User
Imports IXTETO.Storage
Imports IXTETO.Element
Imports IXTETO.UI_Commands
Imports IXTETO.GenericUI
Imports IXTETO.UI_Shortcuts
Imports IXTETO.UI_General
Imports IXTETO.Reports
Imports IXTETO.Interop.Windows.WinEnums
Imports IXTETO.general.modSession
Imports IXTETO.general.modErrorHandling
Imports IXTETO.general

Namespace Store
    Partial Friend Class CStore
        Implements ICmdHandler
        Implements IGarbageControl
        Implements IWinName
        Implements IPermissions
        Implements IMsgQueRentryManagement
        Implements IXTETO.calc.IEnv
        Implements IDbCustomer

#Region "Setting Main"
#Region "Private Event Declarations"
#End Region

        ''' <summary>
        ''' Control that other UI code should return focus to; it is only assigned through
        ''' SetFocusTarget.
        ''' </summary>
        Friend m_focusTarget As Windows.Forms.Control

        Friend m_CmdManager_Reposatory As CCmdManager_Repository
        Friend m_cmActionQue As CCmdManager
        ''' <summary>
        ''' Read only by m_LicenceState; while it is Nothing the licence state is OnlyRead.
        ''' </summary>
        Private m_ActivationInfo As CActivationInfo

#Region "Attaching"
        ''' <summary>
        ''' Storage this store is attached to. m_sPathSystem, p_DbLocator and m_sName read through
        ''' it and return Nothing while it is unset.
        ''' </summary>
        Friend m_storageAttached As CStorage
#End Region

        Private m_transcationOpen As CTransaction

        Public m_zLocalUserPermissionsSummary As Collection
        'probble only neede for rapit response at client side to user input, and are then comfirmed by the write permission manger - ultiamtly. 

        Private m_LocalUser As CUser
        Friend m_sDataBaseID As String
        Friend m_DisplayManagerFolder_Global As CDisplayManagerFolder
        Friend m_DisplayManagerFolder_LocalUser As CDisplayManagerFolder
        Private m_eUserManager As CElement
        Private m_UserManager As CUserManager
        Private m_eDbInfo As CElement

        Friend Event Event_LoggedOff As EventType_NoArgs
        Friend Event Event_DbConnected As EventType_NoArgs
        Friend Event Event_DbPartiallyConnected As EventType_NoArgs
        Friend Event Event_DbDisconnected As EventType_NoArgs
        Friend Event Event_LoggingOff_val As EventType_LoggingOff_val
        Friend Event Event_EndOfSynchronization_AR As EventType_EndOfSynchronization
        Friend Event Event_MissedRecalc As EventType_NoArgs
        Friend Event Event_Reclacultate_Try As EventType_Try
        Friend Event Event_Update_Try As EventType_Try
        Friend Event Event_RequestDelayedUpdate As EventType_RequestDelayedUpdate
        Friend Event Event_Update_Val As EventType_Update_Val
        Friend Event Event_SessionAction As EventType_SessionAction
        Friend Event Event_Search_Val As EventType_Search_Val
        Friend Event Event_AddSearchResults As EventType_AddSearchResults
        Friend Event Event_RecalcRefreshFromDisk As EventType_NoArgs
        ''' <summary>
        ''' Unlike the other events, this one uses an explicit sender and argument signature instead
        ''' of a shared delegate type.
        ''' </summary>
        Friend Event Event_ScratchRequest(ByVal sender As Object, ByVal e As CEventArgs_ScratchRequest)

        Friend Sub RecalcRefreshFromDisk_val()
            ' Asks listeners to reload recalculation data from disk; no result comes back.
            RaiseEvent Event_RecalcRefreshFromDisk(Me, New System.EventArgs)
        End Sub
#End Region

        Public ReadOnly Property p_EditMode() As EEditMode
            Get
                ' With no main window attached, the store reports Normal instead of failing on a
                ' Nothing reference.
                If m_main Is Nothing Then
                    Return EEditMode.Normal
                End If
                Return m_main.p_EditMode
            End Get
        End Property

        Public Function GetEnumRef(ByVal uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As IXTETO.calc.IObj Implements IXTETO.calc.IEnv.GetEnumRef
            ' Delegates the calc environment's enum lookup to the database object; m_dbs must be
            ' set before the calc engine calls this.
            Return m_dbs.ENV_GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
        End Function

        Friend Sub RequestTutorial(ByVal sTutorial As String)
            ' Linear search by tutorial name. Only the first match is used, and an unknown name
            ' does nothing.
            For Each td In m_main.m_zTutorials
                If td.m_sName = sTutorial Then
                    RequestTutorial(td.m_id)
                    Return
                End If
            Next
        End Sub

        Friend Sub RequestTutorial(ByVal idTutorial As Integer)
            ' Uses m_main directly, so SetMain must already have been called.
            m_main.Cmd_Tutorial(idTutorial)
        End Sub

        Public ReadOnly Property p_bIsNewUsersAtLogonDissalowed() As Boolean
            Get
                Dim eiid_UserManager = p_eiidUserManager
                ' True only when the user manager exists, is occupied, and its
                ' "AllowNewUsersAtLogon" boolean field reads True; any missing link gives False.
                Return eiid_UserManager IsNot Nothing AndAlso _
                  eiid_UserManager.p_bIsOccupied AndAlso _
                  eiid_UserManager.p_e.p_fval_bool("AllowNewUsersAtLogon")
            End Get
        End Property

        Public ReadOnly Property p_bTutorialMode() As Boolean
            Get
                Return m_main IsNot Nothing AndAlso m_main.p_bTutorialMode
            End Get
        End Property

        Public Sub OnDbDisconnected()
            RaiseEvent Event_DbDisconnected(Me, New System.EventArgs)
        End Sub

        Public Sub OnDbConnected()
            If m_dbs IsNot Nothing Then
                ' The store registers itself as the database's customer before raising the event,
                ' so handlers already see that link in place.
                m_dbs.p_Customer = Me
            End If
            RaiseEvent Event_DbConnected(Me, New System.EventArgs)
        End Sub

        Public Sub OnDbPartiallyConnected()
            RaiseEvent Event_DbPartiallyConnected(Me, New System.EventArgs)
        End Sub

#Region "Attaching"

        Friend ReadOnly Property p_DbLocation_Attached() As CDbLocator
            Get

                ' Any state other than NotAttached returns the storage's locator; NotAttached
                ' falls through and returns Nothing.
                If m_AttatchResult <> EAttachState.NotAttached Then

                    Return m_storageAttached.p_DbLocator
                End If
            End Get
        End Property

        Friend Function OnDataBaseLoggingOff_val() As EOpenResult
            Dim args As New CEventArgs_val()

            ' Handlers report the log-off outcome by writing m_eor into the shared args object.
            ' The value returned is whatever the last handler left there.
            RaiseEvent Event_LoggingOff_val(Me, args)

            Return args.m_eor

        End Function

        Friend Sub OnDataBaseLoggedOff()
            RaiseEvent Event_LoggedOff(Me, New System.EventArgs)
        End Sub

#End Region

        Friend ReadOnly Property p_ConnectionState() As EStoreConnectionState
            Get
                ' Maps the attach state to a connection state. Only the two listed states are
                ' mapped explicitly.
                Select Case m_AttatchResult
                    Case EAttachState.NotAttached
                        Return EStoreConnectionState.None
                    Case EAttachState.Attatched_NoInfrastructure
                        Return EStoreConnectionState.Storage
                End Select
            End Get
        End Property

#Region "Windows Handling"
        Friend m_main As WMain
        Friend Sub SetMain(main As WMain)
            m_main = main
        End Sub

        Friend Sub SetFocusTarget(ByVal focusTarget As Control)
            m_focusTarget = focusTarget
        End Sub

        Friend Sub AddNewScratch(ByVal eiid As CEIID)
            ' The request is passed on to listeners wrapped in a CEventArgs_ScratchRequest; this
            ' store does not create the scratch itself.
            RaiseEvent Event_ScratchRequest(Me, New CEventArgs_ScratchRequest(eiid))
        End Sub

        ''' <summary>
        ''' Overridable so a subclass can change how search results are published before listeners
        ''' receive them.
        ''' </summary>
        Protected Overridable Sub OnAddSearchResults(ByVal sName As String, ByVal zEiids As Collection)
            RaiseEvent Event_AddSearchResults(Me, New CEventArgs_AddSearchResults(sName, zEiids))
        End Sub

        Friend Function OnSearch_Val(ByVal zObjs As ixteto.calc.ZObj, env As ixteto.calc.IEnv) As general.EOpenResult
            Dim args As New CEventArgs_Search_Val(zObjs, env)

            ' Listeners run the search over zObjs in environment env and report their result
            ' through args.m_ret.
            RaiseEvent Event_Search_Val(Me, args)

            Return args.m_ret

        End Function

        ''' <summary>
        ''' Forwards the caller's own args object unchanged, so handlers and the caller share it.
        ''' </summary>
        Friend Sub OnSessionAction(ByVal e As CEventArgs_SessionAction)
            RaiseEvent Event_SessionAction(Me, e)
        End Sub

#End Region

#Region "Current Storage"

        Public ReadOnly Property m_sPathSystem() As String
            Get
                If m_storageAttached IsNot Nothing Then
                    Return m_storageAttached.p_sPath
                End If
            End Get
        End Property

        Public ReadOnly Property p_DbLocator() As CDbLocator
            Get
                If m_storageAttached IsNot Nothing Then
                    Return m_storageAttached.p_DbLocator
                End If
            End Get
        End Property

        Public ReadOnly Property m_sName() As String
            Get
                If m_storageAttached IsNot Nothing Then
                    Return m_storageAttached.m_sName
                End If
            End Get
        End Property

#End Region

        Public Function CheckLocalUserPermission(ByVal UserWritePermissions As EUserPermissions, ByVal Volume As EVolume) As Boolean Implements IPermissions.CheckLocalUserPermission
            Dim sMsg As String = ""
            ' With no local user, sMsg stays empty and the check passes.
            If p_LocalUser IsNot Nothing Then
                Dim UserWritePermission As EUserPermissions = EUserPermissions.none
                ' AreAllPermissionSet reports a permission through the ByRef UserWritePermission,
                ' and that value picks the message. For example, a missing DataDesign permission
                ' yields the data-design text, and an unlisted value yields the generic text.
                If Not p_LocalUser.AreAllPermissionSet(UserWritePermissions, UserWritePermission) Then
                    Select Case UserWritePermission
                        Case EUserPermissions.Data : sMsg = "You do not have write permission on this database."
                        Case EUserPermissions.DataDesign : sMsg = "You do not have permission to change the data design on this database."
                        Case EUserPermissions.GlobalViews : sMsg = "You do not have permission to edit global views on this database."
                        Case EUserPermissions.User : sMsg = "You do not have permission to edit users on this database."
                        Case EUserPermissions.CommissionSupervisor : sMsg = "You do not have permission to unfreeze rows on this database."
                        Case Else : sMsg = "You do not have permissions for this action."
                    End Select
                End If

            End If

            ' Only EVolume.Load shows the message box; other volumes fail silently with the same
            ' False result. For example, a missing Data permission at Load shows the box and
            ' returns False.
            If Volume = EVolume.Load And sMsg <> "" Then
                MyMsgBox(sMsg, , "Permission violation.")
            End If
            Return sMsg = ""

        End Function

#Region "Updating"

        Friend Function OnUpdate_Val(ByVal RecalculateInstruction As ERecalculateInstruction, _
                                     Optional ByVal zUpdateTags As Collection = Nothing) As Boolean

            ' The optional update tags go to handlers unchanged, and a Nothing collection is
            ' allowed. The result is the handlers' m_bOK.
            Dim args As New CEventArgs_Update_Val(RecalculateInstruction, zUpdateTags)
            RaiseEvent Event_Update_Val(Me, args)

            Return args.m_bOK

        End Function

#End Region

#Region "Commands"
        Public Function CheckWithUserIsOkToDelete(ByVal sTypeName As String, ByVal iNum As Integer) As Boolean
            ' Builds the prompt from the count and type name; for example, iNum 3 and "Order" give
            ' "This action will delete 3 'Order' row(s). ...". The method returns True only on
            ' Yes.
            Return MyMsgBox("This action will delete " & iNum.ToString & " '" & sTypeName & "' row(s). Do you want to continue?", MsgBoxStyle.YesNo, "Deleting rows.") = MsgBoxResult.Yes
        End Function

#End Region

        Friend Sub RequestDelayedUpdate(Optional ByVal sUpdateTag As String = Nothing)
            ' A Nothing tag is passed through as is; listeners decide when the delayed update
            ' actually runs.
            RaiseEvent Event_RequestDelayedUpdate(Me, New CEventArgs_RequestUpdate(sUpdateTag))
        End Sub

#Region "Replied Dbs"

        ''' <summary>
        ''' Declared WithEvents, so assigning a different database moves any Handles-based handlers
        ''' from the old object to the new one.
        ''' </summary>
        Public WithEvents m_dbs As CDataBase

#End Region

        'this power is utilised when largescale data changes made. and more when autocalc turned off.
        'to ignore recalc, use a forced cyle id instead, but will not auto clc.
        'base cycle Id is gueranteed to be unique, every same. 0 is 000 has special meaning. and used when something happens, such as recalc 
        'all, with this power turned off, will not clc.
        'tp force, the supression counter 
        'ghencefore have to turn on and off - a issue that see later. 

        Public Enum ELicenceState
            ReadWrite
            OnlyRead
        End Enum

        Public ReadOnly Property m_LicenceState() As ELicenceState
            Get
                If m_ActivationInfo IsNot Nothing Then
                    ' Full and Evaluation both grant ReadWrite. Any other running right, or no
                    ' activation info, falls through to OnlyRead.
                    Select Case m_ActivationInfo.m_RunningRights
                        Case ERunningRights.Full
                            Return ELicenceState.ReadWrite
                        Case ERunningRights.Evaluation
                            Return ELicenceState.ReadWrite
                    End Select
                End If
                Return ELicenceState.OnlyRead
            End Get
        End Property

        Public Property m_AttatchResult() As EAttachState
            Get
                Return m_AttatchResult_proponly
            End Get
            Set(ByVal Value As EAttachState)
                ' The backing field is written only when the value actually changes; no
                ' notification is raised either way.
                If m_AttatchResult_proponly <> Value Then
                    m_AttatchResult_proponly = Value
                End If
            End Set
        End Property

#Region "Visibility"
        Public Property p_bHiddenFieldsVisible() As Boolean
            Get
                Return m_bHiddenFieldsVisible
            End Get
            Set(ByVal Value As Boolean)
                m_bHiddenFieldsVisible = Value
            End Set
        End Property

#End Region


#Region "Check"

        Friend Function MakeSheetCheckState_FlatLists() As TestScript.CCheckState

            ' Returns a check state named "FlatLists" without adding any further content to it.
            Dim r As New TestScript.CCheckState("FlatLists", Nothing)


            Return r
        End Function

#End Region

#Region "Global Recalculation"

        Friend ReadOnly Property p_GlobalRecalculationUserPolicy() As EGlobalRecalculationUserPolicy
            Get
                Return m_GlobalRecalculationUserPolicy
            End Get
        End Property

        Public ReadOnly Property GetAutoRecalcWithSuspensionAsUpdateFlag() As calc.EUpdateFlags
            Get
                ' Not binds tighter than And, so this reads as (not suspended) and auto mode. For
                ' example, auto mode while suspended gives none, and auto mode while not suspended
                ' gives Calculate.
                If Not p_bGlobalRecalculateionSuspended And p_bAutoRecalcMode Then
                    Return ixteto.calc.EUpdateFlags.Calculate
                End If
                Return ixteto.calc.EUpdateFlags.none
            End Get
        End Property


        Public Property p_bAutoRecalcMode() As Boolean
            Get
                ' Any policy value other than Automatic reads as False, including values this
                ' setter never writes.
                Return m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic
            End Get
            Set(ByVal bState As Boolean)
                If bState Then
                    m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic
                Else
                    m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Manual
                End If
            End Set
        End Property

        Friend Function ToggleAutoRecalcStateWithoutRecalcAndRecalcIfSet_val() As ixteto.general.EOpenResult
            ' Flips the mode. Switching on goes through SetAutoRecalcState_val and therefore
            ' recalculates at once, while switching off only changes the policy.
            Return SetAutoRecalcState_val(Not p_bAutoRecalcMode)
        End Function
        Friend Function SetAutoRecalcState_val(ByVal bState As Boolean) As ixteto.general.EOpenResult
            Dim eor As ixteto.general.EOpenResult = ixteto.general.EOpenResult.OK
            ' The policy is stored first, so the recalculation below sees Automatic.
            p_bAutoRecalcMode = bState
            If bState Then
                ' Turning auto mode on immediately recalculates under the new policy; turning it
                ' off returns OK without recalculating.
                eor = RecalculateAccordingToUserPolicy_val(False)
            End If
            Return eor
        End Function

        Public ReadOnly Property p_GlobalRecalculateionSuspensionCounter() As Integer
            Get
                Return m_GlobalRecalculateionSuspensionCounter
            End Get
        End Property

        Private Sub OnMissedRecalc()
            RaiseEvent Event_MissedRecalc(Me, New System.EventArgs)
        End Sub

        Friend Function Recalculate_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult


            ' Recalculates directly, without consulting the user policy; the policy-aware path is
            ' RecalculateAccordingToUserPolicy_try.
            Return OnRecalculate_try(ua)

        End Function

        Friend Function RequestSystemUpdate_val() As general.EOpenResult
            Dim eor As general.EOpenResult = general.EOpenResult.OK
            If m_dbs IsNot Nothing Then
                ' When a readable session already exists, nothing is done and OK is returned.
                If m_dbs.p_ReadbleSession Is Nothing Then
                    'anonymous.
                    Dim idSession = m_dbs.StartReadSessionNow
                    ' The session id is converted to an open result. Only an OK result goes on to
                    ' close the session, and a failed close reports Disconnected.
                    eor = general.modSession.idSessionToEor(idSession)
                    If eor = general.EOpenResult.OK Then
                        If Not m_dbs.EndReadSession_att(idSession) Then
                            eor = general.EOpenResult.Disconnected
                        End If
                    End If
                End If
            Else
                eor = general.EOpenResult.Disconnected
            End If
            Return eor
        End Function

        Friend Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
            ' Uses the same argument type as recalculation, but a Nothing ua is passed to handlers
            ' as is, with no default filled in.
            Dim args As New CEventArgs_RecalculateTry(ua)

            RaiseEvent Event_Update_Try(Me, args)

            Return args.m_tor

        End Function

        Private Function OnRecalculate_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
            If ua Is Nothing Then
                ' A missing ua is replaced by a full calculation under a fresh cycle id taken with
                ' recalculation enabled.
                ua = New calc.CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), calc.EUpdateFlags.Calculate, Nothing)
            End If
            Dim args As New CEventArgs_RecalculateTry(ua)

            RaiseEvent Event_Reclacultate_Try(Me, args)

            ' The result comes from whatever the listeners wrote into args.m_tor.
            Return args.m_tor

        End Function
        Friend Function RecalculateAccordingToUserPolicy_try(Optional ByRef bRecalculated As Boolean = False) As general.ETryOpenResult
            Dim eor As general.ETryOpenResult = general.ETryOpenResult.OK
            ' Under Automatic, a full calculation runs under a new cycle id and bRecalculated is
            ' set to True.
            If m_GlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic Then
                bRecalculated = True
                eor = OnRecalculate_try(New calc.CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), calc.EUpdateFlags.Calculate, Nothing))
            Else
                ' Under Manual, nothing is recalculated: bRecalculated becomes False, listeners
                ' are told a recalc was missed, and the result stays OK.
                bRecalculated = False
                'could acutually tweek to whereby render can do its business, but not seek fresh sql.
                OnMissedRecalc()

            End If
            Return eor
        End Function

#End Region

#Region "Last Logged on."
#End Region

#Region "Transactions"
#Region "Updates"
#Region "System"

        Private m_DbInfo As CDbInfo
        Private m_system As CSystem

#End Region

#End Region

#End Region


#Region "Garbage Collection"

#Region "Undo/Redo for User Calculations Impact"

#End Region

#End Region

#Region "Login"
#Region "Open & Close Database"

#Region "Garbage Collection Functions"

#Region "Basic Garbage Collecting"

#End Region

#End Region

#End Region

#Region "Extras"

#End Region

#End Region

    End Class

End Namespace
