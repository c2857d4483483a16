' Two dialogs built on the same generic dialog base. WGenericDlg_NewUser wraps a WNewUser panel,
' checks its values when OK is pressed, and exposes the entered name and a hash of the password.
' WGenericDlg_ManageUsers copies the store's active users into CUserImg objects for a WManageUsers
' panel, checks the edited list on OK and passes it to the store's EnsureUsers_val. Both forward
' their window name to the embedded panel with a suffix and clear it when closed.
Imports IXTETO.GenericUI
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_Help
Imports IXTETO.Store
Imports IXTETO.Act_Shared


Namespace UI_User
Partial Class WGenericDlg_NewUser
    Inherits WGenericDlg_SafeFromGarbageCollection
    Private c_NewUser As WNewUser

    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        MyBase.OnActivated(e)

        c_NewUser.EnsureInitialFocus()
    End Sub

    Public ReadOnly Property p_sName() As String
        Get
            Return c_NewUser.p_sName
        End Get
    End Property
    ''' <summary>
    ''' Gives callers only the hashed form of the typed password, never the plain text.
    ''' </summary>
    Public ReadOnly Property p_sPassword() As String
        Get
            Return MyHash(c_NewUser.p_sPassword, 9)
        End Get
    End Property


    Public Sub New(ByVal store As CStore, ByVal sUser As String)
        MyBase.New(store)


        ' The panel is created before SetWinName below because the override forwards the name to
        ' it.
        c_NewUser = New WNewUser
        If sUser IsNot Nothing Then
            c_NewUser.SetUpDetailsAndLockName(sUser)
        End If
        Me.SetWinName("NewUser")
        Me.SetNameAndHint("NewUser", "")

        Me.p_IsHintVisible = False
        Me.p_IsNameVisible = False

        Me.SetPanel(c_NewUser, EAutoPosition.Centre)


        Me.SetDlgSizeAndPosition(400, 250, ESizingPolicy.FixedSize, 0, -1)


        Me.SetButtonPackage(EButtonPackage.OKCancel)
        Me.SetButtonEnableState(True, True, False, False)


    End Sub
    Friend Overrides Sub SetWinName( _
    ByVal sWinName As String)

        MyBase.SetWinName(sWinName)

        c_NewUser.SetWinName(sWinName & ".NewUser")

    End Sub
    Friend Overrides Sub ClearWinName()

        MyBase.ClearWinName()

        c_NewUser.ClearWinName()

    End Sub

    'RelTarget
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)

        ClearWinName()
    End Sub

    'RelTarget,
    '	TYPICAL FUNCTION
    Protected Overloads Overrides Function Event_OK() As EEventBtnResult

        ' An empty string from the panel means the values are acceptable; any other text is shown
        ' and Retry is returned in place of OK.
        Dim sError As String = c_NewUser.AreValluesVallid()
        If sError = "" Then
            Return EEventBtnResult.OK
        Else
            MyMsgBox(sError, MsgBoxStyle.OkOnly, "Invalid values.", Nothing)
            Return EEventBtnResult.Retry
        End If

    End Function


End Class

Partial Class WGenericDlg_ManageUsers
    Inherits WGenericDlg_SafeFromGarbageCollection
    Private c_ManageUsers As WManageUsers

    'RelSource
    'Programming,
    'RelTarget,
    'RelSource
    '	CONSTRUCTORS
    Public Sub New(ByVal store As CStore)
        MyBase.New(store)
        Dim zuser As CUser
        Dim zuserImg As New Collection
        ' Only active users are copied, as CUserImg objects, so edits in the panel change the
        ' copies and not the CUser objects.
        For Each zuser In store(EActivationRequirements.Active)
            zuserImg.Add(New CUserImg(zuser))
        Next

        c_ManageUsers = New WManageUsers(store, zuserImg, store.p_UserWritePermissions_Default, store.p_AllowNewUsersAtLogon)
        Me.SetWinName("ManageUsers")
        Me.SetNameAndHint("User Accounts", "")

        Me.p_IsHintVisible = False
        Me.p_IsNameVisible = False

        Me.SetPanel(c_ManageUsers, EAutoPosition.Centre)

        Me.SetDlgSizeAndPosition(520, 320, ESizingPolicy.FixedSize, 0, -1)


        Me.SetButtonPackage(EButtonPackage.OKCancel)
        Me.SetButtonEnableState(True, True, False, False)

        Me.AddHelpLink(k_linkdescHelpLink_UserRights)
    End Sub

    'RelSource
    'Programming,
    'RelTarget,
    'RelSource
    Friend Overrides Sub SetWinName( _
            ByVal sWinName As String)

        MyBase.SetWinName(sWinName)

        c_ManageUsers.SetWinName(sWinName & ".Management")

    End Sub
    'RelSource
    'Programming,
    'RelTarget,
    'RelSource
    Friend Overrides Sub ClearWinName()

        MyBase.ClearWinName()

        c_ManageUsers.ClearWinName()

    End Sub

    'RelTarget
    'Programming,
    'RelSource
    'Other
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)

        ClearWinName()
    End Sub

    'RelTarget,
    '	TYPICAL FUNCTION
    'Programming,
    'RelSource
    Protected Overloads Overrides Function Event_OK() As EEventBtnResult
        Dim AllowNewUsers As Boolean = False
        Dim bHaveFullAccess As Boolean = False
        Dim userimg As CUserImg
        For Each userimg In c_ManageUsers.p_zUserImgs
            ' Full access means permissions exactly equal to All; an account holding only some of
            ' the bits does not count.
            If userimg.p_UserWritePermissions = EUserPermissions.All Then
                bHaveFullAccess = True
            End If
            ' AllowNewUsers becomes True only when the logged-on user's name is still among the
            ' edited accounts (compared without case), so removing one's own account is refused.
            If userimg.p_sName.ToLower = m_store.p_LocalUser.p_sName.ToLower Then
                AllowNewUsers = True
            End If

        Next

        Dim sError As String = ""
        If Not bHaveFullAccess Then
            sError = "At least one account must have full rights."
        ElseIf Not AllowNewUsers Then
            sError = "You can not delete your own account while you are logged on "
        End If


        If sError <> "" Then
            ' OK on the message returns Retry so editing can continue; Cancel returns Cancel.
            If MyMsgBox(sError, MsgBoxStyle.OkCancel, "Error managing accounts", Nothing) = MsgBoxResult.Ok Then
                Return EEventBtnResult.Retry
            Else
                Return EEventBtnResult.Cancel
            End If
        End If

        ' The confirmation appears only when EnsureUsers_val returns True, and OK is returned
        ' either way.
        If m_store.EnsureUsers_val(c_ManageUsers.p_zUserImgs, c_ManageUsers.p_uwpDefualt, c_ManageUsers.p_bAllowDefaultUserCreation) Then
            MyMsgBox("Users updated", MsgBoxStyle.OkOnly, "", Nothing)
        End If


        Return EEventBtnResult.OK


    End Function
End Class


End Namespace
