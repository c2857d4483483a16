Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Help
Imports IXTETO.GenericUI
Imports IXTETO.Act_Shared

Namespace UI_User
    ''' <summary>
    ''' A logon dialog that wraps a WLogOn user list with Cancel, New User (Other) and Logon (OK)
    ''' buttons and logs the selected user into the store.
    ''' </summary>
    Friend Class WGenericDlg_LogOn
        Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection

        Private WithEvents c_Logon As WLogOn

        ''' <summary>
        ''' The panel's name is this dialog's name followed by ".Logon", which keeps the two paired;
        ''' ClearWinName clears both of them.
        ''' </summary>
        Friend Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_Logon.SetWinName(sWinName & ".Logon")
        End Sub

        Friend Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_Logon.ClearWinName()
        End Sub

        ''' <summary>
        ''' Chooses the user to preselect from the sUser argument, then from the "DefaultUser"
        ''' registry setting, then from the current computer user. If that name has no account and
        ''' the store allows new users at logon, the dialog asks whether to create one; on Yes it
        ''' creates the account with an empty password, reloads the list and selects the new user.
        ''' </summary>
        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sUser As String)
            MyBase.New(store)
            m_store = store
            Dim sDbName As String = store.m_sName
            If sDbName Is Nothing Then
                sDbName = ""
            End If
            SetNameAndHint("Logon to - '" & sDbName & "'", "")
            AddButton(EGenericBtn.Cancel, "Cancel")
            AddButton(EGenericBtn.Other, "New User")
            AddButton(EGenericBtn.OK, "Logon")
            c_Logon = New WLogOn(store)
            c_Logon.InitUserList()
            If sUser = "" Then
                sUser = GetSetting(GenericUI.[Global].g_sAppName, GenericUI.[Global].g_sRegSecGeneral, "DefaultUser", "")
            End If
            If sUser = "" Then
                sUser = modGeneral.g_sCurrentComputerUser
            End If
            Dim bFound As Boolean
            Dim user As CUser = Nothing
            If sUser <> "" Then
                bFound = c_Logon.AttemptToSetDefaultUser(sUser)
                If Not bFound AndAlso m_store.p_AllowNewUsersAtLogon AndAlso modUI_General.MyMsgBox("No account found for '" & sUser & "' Do you want to create One.", MsgBoxStyle.YesNo, "Data Base Management", Nothing) = MsgBoxResult.Yes Then
                    m_store.AddNewUser_val(sUser, "", "", user)
                    c_Logon.InitUserList()
                    c_Logon.AttemptToSetDefaultUser(sUser)
                End If
            End If
            SetPanel(c_Logon, EAutoPosition.Centre)
            AddHelpLink(modHelp.k_linkDescHelpLink_Logon_Intro)
            ' The first state follows whether a user is selected and the third follows
            ' p_AllowNewUsersAtLogon. The same call is repeated when the selection changes and
            ' after a new account is created.
            SetButtonEnableState(Not (c_Logon.p_SelectedUser Is Nothing), True, m_store.p_AllowNewUsersAtLogon, False)
            SetDlgSizeAndPosition(400, 200, ESizingPolicy.FixedSize, 0, -1)
        End Sub

        ''' <summary>
        ''' The password is accepted when the stored value equals MyHash of the trimmed input
        ''' ignoring case, when the stored value is empty, or when the licence key in the registry
        ''' is not empty and equals that hash ignoring case. A disconnectable store error
        ''' disconnects the database, a recoverable one returns DiskAccessError, OK calls
        ''' ReviewPasswordMemory, and any other result leaves eRet as OK.
        ''' </summary>
        Protected Overrides Function Event_OK() As EEventBtnResult
            Dim eRet As EEventBtnResult = EEventBtnResult.OK
            Dim sProb As String = ""
            If c_Logon.p_SelectedUser IsNot Nothing Then
                If c_Logon.p_SelectedUser.p_bIsValid Then
                    Dim sLicence As String = modClient_public.GetLicenceKeyFromTheRegistry()
                    Dim sHash As String = mod_Act_Shared.MyHash(c_Logon.p_sPassword.Trim(), 9)
                    If c_Logon.p_SelectedUser.p_sPasswrod.ToLower() = sHash.ToLower() Or c_Logon.p_SelectedUser.p_sPasswrod = "" Or Not (sLicence = "") And sLicence.ToLower() = sHash.ToLower() Then
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        Select Case m_store.LogOnUser_Val(c_Logon.p_SelectedUser.p_sName)
                            Case CStore.EDiskAccessResult.DisconnectableError
                                m_store.m_dbs.Disconnect("Disk access error.")
                                eRet = EEventBtnResult.DbDisconnected
                            Case CStore.EDiskAccessResult.RecoverableError
                                eRet = EEventBtnResult.DiskAccessError
                            Case CStore.EDiskAccessResult.OK
                                c_Logon.ReviewPasswordMemory()
                        End Select
                    Else
                        sProb = "Incorrect Password"
                    End If
                Else
                    sProb = "There is a problem with user '" & c_Logon.p_SelectedUser.p_sName & "'"
                End If
            Else
                sProb = "Can not log on. No user selected"
            End If
            ' A problem is set only when no logon was attempted, so eRet is still OK at this
            ' point: choosing OK in the message turns it into Retry, and choosing Cancel turns it
            ' into Cancel.
            If sProb <> "" Then
                If modUI_General.MyMsgBox(sProb, MsgBoxStyle.OkCancel, "Can not log on.", Nothing) = MsgBoxResult.Ok Then
                    If eRet = EEventBtnResult.OK Then
                        eRet = EEventBtnResult.Retry
                    End If
                ElseIf eRet = EEventBtnResult.OK Then
                    eRet = EEventBtnResult.Cancel
                End If
            End If
            Return eRet
        End Function

        ''' <summary>
        ''' Returns the problem text from modUser.IsUserNameOk first, then rejects a name that an
        ''' active user already holds; "" means the name is acceptable.
        ''' </summary>
        Private Function ReviewName(ByVal sNewUser As String) As String
            Dim sProb As String = modUser.IsUserNameOk(m_store, sNewUser)
            If sProb <> "" Then
                Return sProb
            End If
            If m_store.p_User(sNewUser, EActivationRequirements.Active) IsNot Nothing Then
                Return "A user of that name already exists"
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Returns Retry unless account creation reports a general failure (DiskAccessError) or a
        ''' disconnection (DbDisconnected). After a creation with no problem text, the list is
        ''' reloaded and the new name is selected; the third state is passed as True because new
        ''' users are known to be allowed here.
        ''' </summary>
        Protected Overrides Function Event_Other() As EEventBtnResult
            Dim user As CUser = Nothing
            Dim eRet As EEventBtnResult = EEventBtnResult.Retry
            If m_store.p_AllowNewUsersAtLogon Then
                Dim dlg As New WGenericDlg_NewUser(m_store, Nothing)
                dlg.ShowDialog(Me)
                If dlg.p_Result = EGenericDlgResult.OK Then
                    Dim sProb As String
                    Dim sName As String = dlg.p_sName
                    sProb = ReviewName(sName)
                    If sProb = "" Then
                        Select Case m_store.AddNewUser_val(sName, dlg.p_sPassword, sProb, user)
                            Case EOpenResult.OK
                                eRet = EEventBtnResult.Retry
                            Case EOpenResult.GeneralFailure
                                eRet = EEventBtnResult.DiskAccessError
                            Case EOpenResult.Disconnected
                                eRet = EEventBtnResult.DbDisconnected
                            Case EOpenResult.CancelledByUser
                                eRet = EEventBtnResult.Retry
                        End Select
                    End If
                    If sProb <> "" Then
                        modUI_General.MyMsgBox(sProb, MsgBoxStyle.OkOnly, "Error creating account ", Nothing)
                    Else
                        c_Logon.InitUserList()
                        c_Logon.AttemptToSetDefaultUser(sName)
                        SetButtonEnableState(Not (c_Logon.p_SelectedUser Is Nothing), True, True, False)
                    End If
                End If
                dlg.Dispose()
            End If
            Return eRet
        End Function

        ''' <summary>
        ''' Recomputes the button states whenever the user selection in the panel changes.
        ''' </summary>
        Private Sub c_Logon_Event_UserSelected(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Logon.Event_UserSelected
            SetButtonEnableState(Not (c_Logon.p_SelectedUser Is Nothing), True, m_store.p_AllowNewUsersAtLogon, False)
        End Sub

    End Class
End Namespace
