' Records user-interface actions as acts during recording and replays acts received from a master
' process during playback, then sends acknowledgements back. Registered windows and dialogs are
' looked up by name, both to run incoming acts and to close dialogs. Recorded acts go through
' AddActorAct or AddCmdAct, and repeated scroll, text, mouse-move and window-change acts are
' merged before being handed to the IActRecorder. Tick is called repeatedly to pull one waiting
' message, act on it according to the current mode, and answer the master with the id stored in
' m_idCmdPending. The module provides the single shared manager instance, the act id and argument
' type strings, and MakeActArg, which rebuilds typed arguments from their serialized text and
' bytes.
Option Strict Off
Option Explicit On
Imports IXTETO.UI_NodeTree
Imports IXTETO.UI_Commands
Imports System.Windows.Forms
Imports IXTETO.general
Imports IXTETO.Parser
Imports IXTETO.UI_General
Imports System.IO
Imports TestScript
Imports CmdMessaging

Namespace Macro


    Friend Class CMacroManager

        ''' <summary>
        ''' Current role of this process; Tick and ExecuteAct only run acts in Playback, AddAct only
        ''' records in Recording, and switching to None stops message receiving.
        ''' </summary>
        Enum EMode As Integer

            Recording

            Playback

            None

        End Enum

        Private m_mode As EMode = EMode.None
        Private m_bRecording As Boolean
        ''' <summary>
        ''' Registered window objects, keyed by window name; the same name is later used as an act
        ''' target.
        ''' </summary>
        Private m_zWindows As New Collection
        Private m_cmr As CCmdManager_Repository
        Private m_ActRecorder As IActRecorder
        ''' <summary>
        ''' Id of the master message still awaiting an acknowledgement, or -1 when none is owed.
        ''' </summary>
        Private m_idCmdPending As Integer = -1
        ''' <summary>
        ''' Holds the most recent cachable act that has not yet been passed to the recorder, so a
        ''' run of similar acts can be collapsed into one.
        ''' </summary>
        Private m_actScrollCache As CActt = Nothing
        Private m_suspenderPlayBack As New CSuspender
        Private m_suspenderRecording As New CSuspender
        Private m_edlDragged As CEiidDescriptorList
        Friend Event Event_SwitchToMacroRecordingMode As EventType_NoArgs
        Friend Event Event_SwitchToMacroPlaybackMode As EventType_NoArgs
        Friend m_iIncrementor As Integer = 0
        ''' <summary>
        ''' Dialog forms opened during the session, keyed by window name, so CloseAllOpenDlgs can
        ''' close them.
        ''' </summary>
        Private m_zDlgsOpened As New Collection


        ''' <summary>
        ''' Builds a number from the sum of the character codes of this instance's command address
        ''' plus a counter that rises on each call. For example, an address "ab" gives 97 + 98 =
        ''' 195, so the first call returns 196 and the second 197 until the counter is reset.
        ''' </summary>
        Function GetNextRndIncremental() As Int32

            Dim sThisInst As String = CmdMessaging.modReceiver.GetLocalCmdAddress()
            GetNextRndIncremental = 0
            Dim iPos As Integer
            For iPos = 0 To sThisInst.Length - 1
                GetNextRndIncremental = GetNextRndIncremental + AscW(sThisInst.Chars(iPos))
            Next

            m_iIncrementor = m_iIncrementor + 1
            GetNextRndIncremental = GetNextRndIncremental + m_iIncrementor


        End Function

        ''' <summary>
        ''' Called from OnSlaveInit so the sequence from GetNextRndIncremental restarts after each
        ''' slave initialisation.
        ''' </summary>
        Sub ResetIncrementor()
            m_iIncrementor = 0
        End Sub

        Friend Function MakeStringOfRegisteredWindows() As String

            MakeStringOfRegisteredWindows = ""

        End Function

        Public ReadOnly Property p_iNumberOfRegisteredWindows() As Integer
            Get
                p_iNumberOfRegisteredWindows = m_zWindows.Count
            End Get
        End Property

        ''' <summary>
        ''' Saves edl in a object so it can be passed as an act parameter.
        ''' This implementation does not suite general usage!!!
        ''' </summary>
        ''' <param name="edl"></param>
        Friend Sub SetDraggedEDL(ByVal edl As CEiidDescriptorList)

            m_edlDragged = edl

        End Sub
        Friend Function GetDraggedEDL() As CEiidDescriptorList

            Return m_edlDragged

        End Function


        ''' <summary>
        ''' The value returned here must be handed back to ResumeRecording so the suspender can
        ''' match each resume to its suspend; suspension nests until resumed.
        ''' </summary>
        Friend Function SuspendRecording() As Integer
            Return m_suspenderRecording.Suspend
        End Function

        Friend Sub ResumeRecording(ByVal isl As Integer)
            m_suspenderRecording.Resumme(isl, EResumeAtZeroPolicy.IfMissed)
        End Sub

        Private ReadOnly Property p_bRecordingSuspended() As Boolean
            Get
                Return m_suspenderRecording.p_bSuspended
            End Get
        End Property


        ''' <summary>
        ''' Same pairing rule as SuspendRecording; while playback is suspended Tick returns without
        ''' reading any message.
        ''' </summary>
        Friend Function SuspendPlayback() As Integer
            Return m_suspenderPlayBack.Suspend
        End Function

        Friend Sub ResumePlayback(ByVal isl As Integer)
            m_suspenderPlayBack.Resumme(isl, EResumeAtZeroPolicy.IfMissed)
        End Sub

        Private ReadOnly Property p_bPlayBackSuspended() As Boolean
            Get
                Return m_suspenderPlayBack.p_bSuspended
            End Get
        End Property

        Protected Overridable Sub OnSwitchToMacroRecordingMode()
            RaiseEvent Event_SwitchToMacroRecordingMode(Me, New EventArgs())
        End Sub

        Protected Overridable Sub OnSwitchToMacroPlaybackMode()
            RaiseEvent Event_SwitchToMacroPlaybackMode(Me, New EventArgs())
        End Sub

        Sub SetActRecorder(ByVal ActRecorder As IActRecorder)
            m_ActRecorder = ActRecorder
        End Sub

        Friend ReadOnly Property p_mode() As CMacroManager.EMode
            Get
                p_mode = m_mode
            End Get
        End Property

        ''' <summary>
        ''' Sends an empty acknowledgement for any still-pending master command so the master does
        ''' not stay blocked waiting for it.
        ''' </summary>
        Friend Sub EnsureCmdNotBlocked()
            If m_idCmdPending <> -1 Then
                Call SendPendingAckToMaster("", Nothing)
            End If
        End Sub


        ''' <summary>
        ''' Records an OpenDlg act for the window and remembers the form by name; Collection.Add
        ''' throws if the name is already present.
        ''' </summary>
        Public Sub DialogOpended(ByVal sWinName As String, ByVal formDlg As System.Windows.Forms.Form)

            AddActorAct(sWinName, "OpenDlg")
            If formDlg IsNot Nothing Then
                m_zDlgsOpened.Add(formDlg, sWinName)
            End If
        End Sub

        ''' <summary>
        ''' Nothing is done for a null name or a name that was never stored.
        ''' </summary>
        Public Sub DialogClosed(ByVal sWinName As String)

            If sWinName Is Nothing Then
            ElseIf m_zDlgsOpened.Contains(sWinName) Then
                m_zDlgsOpened.Remove(sWinName)
            End If
        End Sub


        ''' <summary>
        ''' Closes only dialogs that still exist and are visible, then replaces the collection so
        ''' every entry, closed or not, is forgotten.
        ''' </summary>
        Public Sub CloseAllOpenDlgs()
            Dim frmDlg As Form
            For Each frmDlg In m_zDlgsOpened
                If (Not frmDlg.IsDisposed) AndAlso frmDlg.Visible Then
                    Call frmDlg.Close()
                End If
            Next
            m_zDlgsOpened = New Collection
        End Sub


        ''' <summary>
        ''' Outside Playback nothing is sent, and in Playback nothing goes out unless a command id
        ''' is pending.
        ''' </summary>
        Friend Sub ReplyToPendingAckToMaster()
            If p_mode = EMode.Playback Then
                Call Me.SendPendingAckToMaster("", Nothing)
            End If
        End Sub


        ''' <summary>
        ''' Sends when a command id is pending or when there is text to report; an error text with
        ''' no pending id is still sent, with id -1. The pending id is cleared afterwards so the
        ''' same command is never acknowledged twice.
        ''' </summary>
        Private Sub SendPendingAckToMaster(ByVal sAckText As String, ByVal bufferAck As Byte())

            If (m_idCmdPending >= 0) Or (sAckText <> "") Then
                g_Log.Log("Macro", ell.Info, "Sending ack - " & m_idCmdPending.ToString + " :  " + sAckText)
                SendAck(m_idCmdPending, "master", sAckText, bufferAck)
                m_idCmdPending = -1
            End If
        End Sub

        Public Event Event_SlaveInit As EventType_NoArgs
        ''' <summary>
        ''' Resets the incrementor after subscribers have handled the event, so
        ''' GetNextRndIncremental starts again from 1 above the address sum.
        ''' </summary>
        Sub OnSlaveInit()
            RaiseEvent Event_SlaveInit(Me, New EventArgs())
            ResetIncrementor()
        End Sub

        ''' <summary>
        ''' Counts how many Tick calls are in progress at once; above 1 means Tick was entered again
        ''' while a message was still being handled.
        ''' </summary>
        Friend m_iMsgDepth As Integer = 0
        ''' <summary>
        ''' Its result is used in Tick as the acknowledgement text when an act or SlaveInit produced
        ''' none; it always returns an empty string here.
        ''' </summary>
        Function LeacCsheck() As String

            LeacCsheck = ""
        End Function

        ''' <summary>
        ''' Handles at most one waiting message per call, choosing what to do from both the mode and
        ''' the message command.
        ''' </summary>
        Sub Tick()

            If p_bPlayBackSuspended Then Exit Sub

            Dim msg As CCmdMsg = GetWaitingCmdMsg()
            If msg Is Nothing Then Exit Sub

            'if playbacl managert pending for command from master and this message seemingly from master then use this cmd as response
            m_iMsgDepth += 1
            Try

            Select Case m_mode

                Case EMode.Playback

                    Select Case msg.m_sCmd
                        Case "DoAct"

                            ' The message buffer holds a serialized CActt, read back by the CActt
                            ' constructor.
                            Dim memoryStream As New MemoryStream(msg.m_buffer)
                            Dim LBinReader As New BinaryReader(memoryStream)
                            Dim actt As New CActt(LBinReader)
                            Dim bufferAck As Byte() = Nothing
                            ' Only acts that request an acknowledgement store the message id, so
                            ' SendPendingAckToMaster sends nothing for a successful act without
                            ' one.
                            If actt.m_bAckRequired Then
                                m_idCmdPending = msg.m_id
                            End If
                            Dim sResponse As String
                            Try
                                sResponse = ExecuteAct(actt, bufferAck)
                            Catch ex As Exception
                                ' The exception text goes to the master before the exception is
                                ' rethrown, so the master learns of the failure even though Tick
                                ' does not complete.
                                SendPendingAckToMaster(ex.Message, Nothing)
                                Throw
                            End Try
                            If sResponse = "" Then
                                sResponse = LeacCsheck()
                            End If
                            SendPendingAckToMaster(sResponse, bufferAck)

                        ' In playback this command raises the event for switching into recording
                        ' and acknowledges it right away.
                        Case "SwitchToRecordMode"

                            m_idCmdPending = msg.m_id
                            OnSwitchToMacroRecordingMode()
                            SendPendingAckToMaster("", Nothing)

                    End Select

                Case EMode.Recording

                    Select Case msg.m_sCmd

                        ' In recording the same command raises the playback-mode event and sends
                        ' no acknowledgement.
                        Case "SwitchToRecordMode"
                            OnSwitchToMacroPlaybackMode()

                        Case "SlaveInit"
                            m_idCmdPending = msg.m_id

                            ' A SlaveInit arriving while another message is still being handled is
                            ' answered with "Wrapped" instead of re-initialising.
                            If m_iMsgDepth > 1 Then
                                SendPendingAckToMaster("Wrapped", Nothing)

                            Else
                                OnSlaveInit()
                                Dim sResponse As String = LeacCsheck()

                                SendPendingAckToMaster(sResponse, Nothing)

                            End If

                    End Select

            End Select
            'This should despensed once all msg are transfered by actts
            Select Case msg.m_sCmd

                ' Covers SlaveInit in Playback and None, since the Recording branch above already
                ' handled it; it follows the same Wrapped-or-initialise rule.
                Case "SlaveInit"
                    If m_mode = EMode.Recording Then Exit Select
                    m_idCmdPending = msg.m_id
                    If m_iMsgDepth > 1 Then
                        SendPendingAckToMaster("Wrapped", Nothing)
                    Else
                        OnSlaveInit()
                        Dim sResponse As String = LeacCsheck()

                        SendPendingAckToMaster(sResponse, Nothing)
                    End If

            End Select
            Finally
                ' Runs even when ExecuteAct rethrows, keeping the nesting count correct for later
                ' messages.
                m_iMsgDepth -= 1
            End Try
        End Sub

        ''' <summary>
        ''' Only registered objects that implement IWinName are told to clear their name; the
        ''' registrations themselves stay in the collection.
        ''' </summary>
        Friend Sub ClearRegisteredWindows()
            Dim obj As Object
            For Each obj In m_zWindows
                If IsInterface(obj, GetType(IXTETO.UI_General.IWinName)) Then
                    CType(obj, IXTETO.UI_General.IWinName).ClearWinName()
                End If
            Next
        End Sub

        Friend Function IsWinRegistered(ByVal sWinName As String) As Boolean

            IsWinRegistered = m_zWindows.Contains(sWinName)

        End Function

        ''' <summary>
        ''' A second registration under the same name makes Collection.Add throw, which ends in
        ''' gStop.
        ''' </summary>
        Friend Sub RegisterWindow(ByVal c As Object, ByVal sWinName As String)
            Try
                m_zWindows.Add(c, sWinName)
            Catch ex As Exception
                gStop()
            End Try
        End Sub

        Friend Sub SetCmdReposatory(ByVal cmr As CCmdManager_Repository)
            m_cmr = cmr
        End Sub

        ''' <summary>
        ''' The caller's variable is set to Nothing, and a name that is no longer registered is
        ''' ignored.
        ''' </summary>
        Friend Sub UnRegisterWindow(ByRef sWinName As String)

            If sWinName Is Nothing Then Exit Sub
            Try
                m_zWindows.Remove(sWinName)
            Catch ex As Exception
                'can happen when window present on use screen is destroyed (deleteDlg)
            End Try
            sWinName = Nothing
        End Sub

        Friend Sub SetMode(ByVal m As CMacroManager.EMode)

            m_mode = m
            Select Case m
                Case EMode.None
                    CmdMessaging.modReceiver.StopReceving()
            End Select

        End Sub

        ''' <summary>
        ''' Passes an act to the recorder only when a recorder is set, the mode is Recording and
        ''' recording is not suspended; otherwise the act is dropped.
        ''' </summary>
        Private Sub AddAct(ByVal act As CActt)

            If (m_ActRecorder IsNot Nothing) And p_mode = EMode.Recording And Not p_bRecordingSuspended Then
                m_ActRecorder.Event_ActRecorded(act)
            End If

        End Sub

        ''' <summary>
        ''' The command name comes from the command manager's enum; an id with no enum member gives
        ''' an empty name. Any cached act is flushed first so recorded order matches the order the
        ''' acts happened.
        ''' </summary>
        Friend Sub AddCmdAct(ByVal sCmdTarget As String, ByVal cmd As CCmd)

            gAssert(cmd IsNot Nothing, "")
            Dim sCmd As String = ""
            If [Enum].GetName(cmd.m_CmdManager.m_CmdEnumType, cmd.m_idCmd) IsNot Nothing Then
                sCmd = [Enum].GetName(cmd.m_CmdManager.m_CmdEnumType, cmd.m_idCmd).ToString
            End If

            If m_actScrollCache IsNot Nothing Then
                AddAct(m_actScrollCache)
                m_actScrollCache = Nothing
            End If
            AddAct(New CActt(EActType.Cmd, sCmdTarget, cmd.p_bAck, k_sActArgType_Cmd, New CActArg_Text(cmd.m_CmdManager.m_sID, sCmd)))
        End Sub

        ''' <summary>
        ''' Used by AddActorAct to minimize the number of acts recorded. Compined acts into acts
        ''' with the same effect on the receiving UI but where fewer acts are stored
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Function IsCachableAct(ByVal sActId As String) As Boolean
            Select Case sActId
                Case k_sActId_Scroll, k_sActId_NewText, k_sActId_MouseMove, k_sActId_AlterWindow
                    Return True
            End Select
        End Function
        ''' <summary>
        ''' Repeated cachable acts for the same target and act id keep only the newest. For example,
        ''' Scroll, Scroll, Click on "tree" records one Scroll (the second) followed by Click. A
        ''' Scroll on "tree" followed by a MouseMove on "list" flushes the Scroll and caches the
        ''' MouseMove. A cached act reaches AddAct only when a later act arrives, and an empty actor
        ''' name records nothing.
        ''' </summary>
        Friend Sub AddActorAct(ByVal swinActor As String, ByVal idAct As String, ByVal bAckRequired As Boolean, ByVal arg As CActArg)

            If swinActor = "" Then Exit Sub
            Dim act As CActt = New CActt(EActType.Actor, swinActor, bAckRequired, idAct, arg)

            If m_actScrollCache IsNot Nothing Then
                'Reconsolidate last act with this. This is done to store fewer acts in the recording
                If (act.m_idAct <> m_actScrollCache.m_idAct) Or (swinActor <> m_actScrollCache.m_sTarget) Then
                    'Current act is not compatible with the cache,record cache and clear
                    AddAct(m_actScrollCache)
                    m_actScrollCache = Nothing
                Else
                    'Reconsolidate
                    m_actScrollCache = act
                    ' The newer act replaces the cached one and nothing is recorded yet, since
                    ' only the final state matters on replay.
                    act = Nothing
                End If
            End If

            ' Runs when the cache was empty or has just been flushed; a cachable act waits in the
            ' cache, and any other act is recorded at once below.
            If m_actScrollCache Is Nothing Then
                If IsCachableAct(act.m_idAct) Then
                    'Cache act
                    m_actScrollCache = act
                    act = Nothing
                End If
            End If

            If act IsNot Nothing Then
                AddAct(act)
            End If

        End Sub
        ''' <summary>
        ''' Convenience form that always asks for an acknowledgement.
        ''' </summary>
        Friend Sub AddActorAct(ByVal swinActor As String, ByVal idAct As String, Optional ByVal arg As CActArg = Nothing)

            AddActorAct(swinActor, idAct, True, arg)

        End Sub


        ''' <summary>
        ''' Returns an empty result on success and a message describing the failure otherwise;
        ''' outside Playback it returns Nothing, which Tick treats the same as an empty string.
        ''' </summary>
        Friend Function ExecuteAct(ByVal act As CActt, ByRef bufferAck As Byte()) As String

            If m_mode <> EMode.Playback Then Exit Function

            g_Log.Log("Macro", ell.Info, act.p_sDescription)

            Dim arg As CActArg = MakeActArg(act.m_sArgType, act.m_textArg, act.m_bufferArg)

            g_Log.Log("Macro", ell.Preformance, act.m_idAct & " " & act.m_textArg & " AT '" & act.m_sTarget & "'")

            Select Case act.m_ActType

                Case EActType.Cmd

                    ' The target must be a registered window that implements ICmdHandler; CType
                    ' throws if the registered object does not.
                    Dim cmdHandler As ICmdHandler = GetTargetCmdHandler(act.m_sTarget)
                    If cmdHandler Is Nothing Then
                        ExecuteAct = "Target cmd handler '" & act.m_sTarget & "' not found"

                    Else
                        ' Cmd acts carry the command manager id in the first text and the command
                        ' enum name in the second, as built by AddCmdAct.
                        Dim argCmd As CActArg_Text = CType(arg, CActArg_Text)
                        Dim sCmdManager As String = argCmd.p_sText0
                        Dim sCmd As String = argCmd.p_sText1

                        Dim cmdManager As CCmdManager = m_cmr.GetCmdManager(sCmdManager)
                        If cmdManager Is Nothing Then
                            ExecuteAct = "Command manager '" & sCmdManager & "' not found"

                        Else
                            ' Enum.Parse turns the recorded name back into the command id; a name
                            ' not in the enum throws.
                            Dim iCmd As Integer = [Enum].Parse(cmdManager.m_CmdEnumType, argCmd.p_sText1)
                            Dim cmd As CCmd = cmdManager.p_cmd(iCmd)
                            cmd.Execute(cmdHandler)

                        End If

                    End If

                Case EActType.Actor

                    Dim target As Object = GetTargetActor(act.m_sTarget)
                    If target IsNot Nothing Then
                        ' The actor's reply is prefixed with the target name, so a window "grid"
                        ' returning "bad" gives "grid returned 'bad'".
                        ExecuteAct = CType(target, IActor).DoAct(act.m_idAct, arg, bufferAck)
                        If ExecuteAct <> "" Then
                            ExecuteAct = act.m_sTarget & " returned '" & ExecuteAct & "'"
                        End If
                    Else
                        ExecuteAct = "Target actor '" & act.m_sTarget & "' not found"
                    End If

                Case Else

                    gStop()

            End Select
        End Function


        ''' <summary>
        ''' Returns Nothing for names that are not registered, which the callers report as "not
        ''' found".
        ''' </summary>
        Private Function GetTargetObject(ByVal sTarget As String) As Object

            If m_zWindows.Contains(sTarget) Then
                GetTargetObject = m_zWindows.Item(sTarget)
            Else
                GetTargetObject = Nothing
            End If

        End Function
        Private Function GetTargetActor(ByVal sTarget As String) As IActor

            GetTargetActor = CType(GetTargetObject(sTarget), IActor)
        End Function
        Private Function GetTargetCmdHandler(ByVal sTarget As String) As ICmdHandler
            GetTargetCmdHandler = CType(GetTargetObject(sTarget), ICmdHandler)

        End Function


    End Class


    Module Macro

        ''' <summary>
        ''' Single manager instance used by the rest of the program.
        ''' </summary>
        Friend g_MacroManager As New CMacroManager
        Friend g_LastProcessStarted As Diagnostics.Process
        Friend g_sLastFileStarted As String

        'Section for consts to be used by other modules
        Public Const k_sActArgType_Cmd = "Cmd"
        Public Const k_sActArgType_CmdKey = "CmdKey"
        Public Const k_sActArgType_Mouse As String = "Mouse"
        Public Const k_sActArgType_Int As String = "Int"
        Public Const k_sActArgType_Rect As String = "Rect"
        Public Const k_sActArgType_Navigate As String = "Navigate"
        Public Const k_sActArgType_StartNodeDrag As String = "StartNodeDrag"
        Public Const k_sActArgType_EiidDescriptorList As String = "EiidDescriptorList"

        Public Const k_sActId_None As String = "None"
        Public Const k_sActId_NewText As String = "NewText"
        Public Const k_sActId_Focus As String = "Focus"
        Public Const k_sActId_ProcessCmdKey As String = "Navigate"
        Public Const k_sActId_CreateDb As String = "CreateDb"
        Public Const k_sActId_ConnectToDb As String = "ConnectToDb"
        Public Const k_sActId_TreeNodeSelectionChanged As String = "TN_Select"
        Public Const k_sActId_TreeNodeClick As String = "TN_Click"
        Public Const k_sActId_TreeNodeExpand As String = "TN_Expand"
        Public Const k_sActId_TreeNodeColapse As String = "TN_Colapse"
        Public Const k_sActId_Cmd As String = "Cmd"
        Public Const k_sActId_MouseDown As String = "MouseDown"
        Public Const k_sActId_MouseMove As String = "MouseMove"
        Public Const k_sActId_MouseUp As String = "MouseUp"
        Public Const k_sActId_DblClick As String = "DblClick"
        Public Const k_sActId_Click As String = "Click"
        Public Const k_sActId_ClickOnBack As String = "ClickOnBack"
        Public Const k_sActId_NodeDragDrop As String = "NodeDragDrop"
        Public Const k_sActId_TableDragDrop As String = "TableDragDrop"
        Public Const k_sActId_Scroll As String = "Scroll"
        Public Const k_sActId_ListItemClicked As String = "LstItmClicked"
        Public Const k_sActId_ListItemOpened As String = "LstItmOpened"
        Public Const k_sActId_CheckChanged As String = "CheckChanged"
        Public Const k_sActId_Event_Click As String = "Event_Click"
        Public Const k_sActId_AlterWindow As String = "AlterWindow"
        Public Const k_sActId_CloseLatestProccess As String = "CloseLatestProccess"
        Public Const k_sActId_SplitterMoved As String = "SplitterMoved"
        Public Const k_sActId_FileDialog As String = "FileDialog"
        Public Const k_sActId_Cancel As String = "Cancel"
        Public Const k_sActId_Navigate As String = "Navigate"
        Public Const k_sActId_ClearRegistry As String = "ClearRegistry"
        Public Const k_sActId_ClearDlg As String = "ClearDlg"
        Public Const k_sactid_WaitFail As String = "SetWaitFail"
        Public Const k_sActId_StartDrag As String = "StartDrag"

        ' Get the substring portion of the current section before
        '  the next (or first) comma delimiter.
        Friend Function GetNextArg(ByVal st As SText) As String

            Dim iStart As Integer = st.m_at
            st.AdvanceTo(SText.ESimType.Comma)
            GetNextArg = st.GetSubString(iStart).Trim
            st.Advance()

        End Function

        ''' <summary>
        ''' An empty type means the act has no argument. The byte reader exists only when a buffer
        ''' was recorded; otherwise each argument constructor receives Nothing and has to work from
        ''' the text alone.
        ''' </summary>
        Friend Function MakeActArg(ByVal sType As String, ByVal sText As String, ByVal buffer As Byte()) As CActArg

            If sType = "" Then
                Return Nothing
            End If

            Dim br As BinaryReader
            If buffer IsNot Nothing Then
                br = New BinaryReader(New MemoryStream(buffer))
            End If
            Select Case sType
                Case k_sActArgType_CmdKey
                    Return New CActArg_CmdKey(sText, br)

                Case k_sActArgType_Navigate
                    Return New CActArg_Navigate(sText, br)

                Case "Text"
                    Return New CActArg_Text(sText, br)

                Case "NodeTreePath"
                    Return New CActArg_NodeTreePath(sText, br)

                Case k_sActArgType_Int
                    Return New CActArg_Int(sText, br)
                Case k_sActArgType_Mouse
                    Dim arg As New CActArg_Mouse(sText, br)
                    Return arg
                Case k_sActArgType_Rect
                    Return New CActArg_Rect(sText, br)

                Case k_sActArgType_StartNodeDrag
                    Return New CActArg_StartNodeDrag(sText, br)

                Case k_sActArgType_EiidDescriptorList
                    Return New CActArg_EiidDescriptorList(sText, br)

                ' An unknown argument type ends in gStop, and Nothing is returned.
                Case Else
                    gStop()
                    Return Nothing

            End Select

        End Function


    End Module

End Namespace
