' Lets the user manage a list of user entries and the permission bit flags of each, plus a flag
' allowing default user creation. The constructor fills the list with a default pseudo-entry
' first, then the supplied users. Selecting an entry copies its flags into the checkboxes through
' SetEditPermissions, and checkbox clicks write them back through SetCheck straight onto the
' CUserImg objects. The add, delete and password buttons edit the list, and callers read the
' results through p_zUserImgs, p_uwpDefualt and p_bAllowDefaultUserCreation.
Imports IXTETO.FrameworkExtensions
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.Store
Namespace UI_User
Friend Class WManageUsers
    Inherits CMargined
    ''' <summary>
    ''' Pseudo-entry holding the default permissions. It is compared by reference to keep it out of
    ''' p_zUserImgs, deletion and password changes.
    ''' </summary>
    Private m_uiDefault As CUserImg

    ''' <summary>
    ''' Reads the checkbox live, so callers get whatever the user left it at.
    ''' </summary>
    Public ReadOnly Property p_bAllowDefaultUserCreation() As Boolean
        Get
            Return c_cbAllowDefaultUserCreation.p_Checked
        End Get
    End Property

    ''' <summary>
    ''' Each child gets the parent name plus a fixed suffix, e.g. "W" gives "W.c_lbUsers". Several
    ''' suffixes ("Label1" to "Label4", "c_cbUnfreeze") differ from the field names, so renaming a
    ''' field does not change its window name.
    ''' </summary>
    Public Overrides Sub SetWinName( _
                       ByVal sWinName As String)

        MyBase.SetWinName(sWinName)
        c_lbUsers.SetWinName(sWinName & ".c_lbUsers")
        c_btnAddUser.SetWinName(sWinName & ".c_btnAddUser")
        c_btnDeleteUser.SetWinName(sWinName & ".c_btnDeleteUser")
        c_gbPermissions.SetWinName(sWinName & ".c_gbPermissions")
        c_lblGlobalViews.SetWinName(sWinName & ".Label3")
        c_lblDataDesign.SetWinName(sWinName & ".Label2")
        c_lblUncommit.SetWinName(sWinName & ".c_lblUncommit")
        c_lblData.SetWinName(sWinName & ".Label1")
        c_cbUsers.SetWinName(sWinName & ".c_cbUsers")
        c_cbGlobalViews.SetWinName(sWinName & ".c_cbGlobalViews")
        c_cbDataDesign.SetWinName(sWinName & ".c_cbDataDesign")
        c_cbData.SetWinName(sWinName & ".c_cbData")
        c_cbUncommit.SetWinName(sWinName & ".c_cbUnfreeze")
        c_lblUser.SetWinName(sWinName & ".Label4")
        c_cbAllowDefaultUserCreation.SetWinName(sWinName & ".c_cbAllowDefaultUserCreation")
        c_btnSetUserPassword.SetWinName(sWinName & ".c_btnSetUserPassword")
    End Sub
    ''' <summary>
    ''' Clears the same children that SetWinName names.
    ''' </summary>
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_lbUsers.ClearWinName()
        c_btnAddUser.ClearWinName()
        c_btnDeleteUser.ClearWinName()
        c_gbPermissions.ClearWinName()
        c_lblGlobalViews.ClearWinName()
        c_lblUncommit.ClearWinName()
        c_lblDataDesign.ClearWinName()
        c_lblData.ClearWinName()
        c_cbUsers.ClearWinName()
        c_cbGlobalViews.ClearWinName()
        c_cbDataDesign.ClearWinName()
        c_cbData.ClearWinName()
        c_cbUncommit.ClearWinName()
        c_lblUser.ClearWinName()
        c_cbAllowDefaultUserCreation.ClearWinName()
        c_btnSetUserPassword.ClearWinName()
    End Sub

    ''' <summary>
    ''' The default entry goes in first with an empty password and the given permissions. Passing
    ''' Nothing to SetEditPermissions then disables and unchecks the permission group until a row is
    ''' selected.
    ''' </summary>
    Public Sub New(ByVal store As CStore, ByVal zUserImages As Collection, ByVal uwpDefualt As EUserPermissions, _
            ByVal bAllowDefaultUserCreation As Boolean)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_store = store

        m_uiDefault = New CUserImg("- Default - ", "", uwpDefualt)
        c_lbUsers.items.Add(m_uiDefault)
        For Each ui As CUserImg In zUserImages
            c_lbUsers.items.Add(ui)
        Next
        c_cbAllowDefaultUserCreation.p_Checked = bAllowDefaultUserCreation

        SetEditPermissions(Nothing)
    End Sub

    ''' <summary>
    ''' Builds a new Collection on each read, skipping the default entry. Each user is keyed by its
    ''' lowercased name, so "Bob" and "bob" cannot both be added. IsUser's case-insensitive check in
    ''' the add handler keeps such pairs out.
    ''' </summary>
    Friend ReadOnly Property p_zUserImgs() As Collection
        Get
            Dim zUserImgs As New Collection()
            For Each ui As CUserImg In c_lbUsers.items
                If Not ui Is m_uiDefault Then
                    zUserImgs.Add(ui, ui.p_sName.ToLower)
                End If
            Next
            Return zUserImgs
        End Get
    End Property

    ''' <summary>
    ''' Reads the default entry's flags as they stand now, including edits made in this panel.
    ''' </summary>
    Public ReadOnly Property p_uwpDefualt() As EUserPermissions
        Get
            If Not m_uiDefault Is Nothing Then
                Return m_uiDefault.p_UserWritePermissions
            End If
        End Get
    End Property

    Private Sub c_lbUsers_SelectedIndexChanged( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles c_lbUsers.Event_SelectedIndexChanged
        SetEditPermissions(p_uiSelected)
    End Sub
    ''' <summary>
    ''' The handlers treat Nothing as no row selected.
    ''' </summary>
    Public ReadOnly Property p_uiSelected() As CUserImg
        Get
            Return c_lbUsers.SelectedItem
        End Get
    End Property
    ''' <summary>
    ''' Copies the flags of ui into the checkboxes. If ui holds only Data and User, just c_cbData
    ''' and c_cbUsers end up checked.
    ''' </summary>
    Public Sub SetEditPermissions(ByVal ui As CUserImg)
        If Not ui Is Nothing Then
            c_gbPermissions.Enabled = True

            c_cbData.Checked = (ui.p_UserWritePermissions And EUserPermissions.Data) <> 0
            c_cbDataDesign.Checked = (ui.p_UserWritePermissions And EUserPermissions.DataDesign) <> 0
            c_cbGlobalViews.Checked = (ui.p_UserWritePermissions And EUserPermissions.GlobalViews) <> 0
            c_cbUsers.Checked = (ui.p_UserWritePermissions And EUserPermissions.User) <> 0
            c_cbUncommit.Checked = (ui.p_UserWritePermissions And EUserPermissions.CommissionSupervisor) <> 0

            '  See if we are doing the current user
            If ui.p_sName.ToLower <> m_store.p_LocalUser.p_sName.ToLower Then
                c_cbData.Enabled = m_store.CheckLocalUserPermission(EUserPermissions.Data, IXTETO.Element.EVolume.Quiet)
                c_cbDataDesign.Enabled = m_store.CheckLocalUserPermission(EUserPermissions.DataDesign, IXTETO.Element.EVolume.Quiet)
                c_cbGlobalViews.Enabled = m_store.CheckLocalUserPermission(EUserPermissions.GlobalViews, IXTETO.Element.EVolume.Quiet)
                c_cbUncommit.Enabled = m_store.CheckLocalUserPermission(EUserPermissions.CommissionSupervisor, IXTETO.Element.EVolume.Quiet)
                c_cbUsers.Enabled = True
            Else
                c_cbData.Enabled = False
                c_cbDataDesign.Enabled = False
                c_cbGlobalViews.Enabled = False
                c_cbUsers.Enabled = False
                c_cbUncommit.Enabled = False
            End If
        Else
            c_gbPermissions.Enabled = False

            c_cbData.Checked = False
            c_cbDataDesign.Checked = False
            c_cbGlobalViews.Checked = False
            c_cbUsers.Checked = False
            c_cbUncommit.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Changes only the bit in iMask. For example, with Data and User set, unchecking Data clears
    ''' Data and leaves User unchanged. Nothing happens when no row is selected.
    ''' </summary>
    Private Sub SetCheck(ByVal cb As CCheckBox, ByVal iMask As EUserPermissions)
        If Not p_uiSelected Is Nothing Then
            If cb.Checked Then
                p_uiSelected.p_UserWritePermissions = p_uiSelected.p_UserWritePermissions Or iMask
            Else
                p_uiSelected.p_UserWritePermissions = p_uiSelected.p_UserWritePermissions And Not iMask
            End If
        End If
    End Sub

    Private Sub c_cbUncommit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbUncommit.Click
        SetCheck(c_cbUncommit, EUserPermissions.CommissionSupervisor)
    End Sub
    Private Sub c_cbData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbData.Click
        SetCheck(c_cbData, EUserPermissions.Data)
    End Sub

    Private Sub c_cbDataDesign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbDataDesign.Click
        SetCheck(c_cbDataDesign, EUserPermissions.DataDesign)
    End Sub

    Private Sub c_cbGlobalViews_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbGlobalViews.Click
        SetCheck(c_cbGlobalViews, EUserPermissions.GlobalViews)
    End Sub

    Private Sub c_cbUsers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbUsers.Click
        SetCheck(c_cbUsers, EUserPermissions.User)
    End Sub

    ''' <summary>
    ''' Case-insensitive and includes the default entry, so a new user named like "- Default - " in
    ''' any case counts as existing.
    ''' </summary>
    Private Function IsUser(ByVal sNewUser As String) As Boolean
        For Each ui As CUserImg In c_lbUsers.Items
            If ui.p_sName.ToLower = sNewUser.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub c_btnAddUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAddUser.Click
        Dim dlgNewUser As New WGenericDlg_NewUser(m_store, Nothing)
        dlgNewUser.ShowDialog(Me)
        If dlgNewUser.p_Result = EGenericDlgResult.OK Then
            Dim sUserName As String = dlgNewUser.p_sName.Trim
            ' An empty message means the name passed. The duplicate check runs only then, so
            ' IsUserNameOk's message takes precedence.
            Dim sMsg As String = IsUserNameOk(m_store, sUserName)
            If sMsg = "" AndAlso IsUser(sUserName) Then
                sMsg = "A user of that name already exists"
            End If
            If sMsg <> "" Then
                MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "", Nothing)
            Else
                ' The new user starts with the default entry's current flags.
                Dim ui As New CUserImg(sUserName, dlgNewUser.p_sPassword, p_uwpDefualt)
                c_lbUsers.Items.Add(ui)
                c_lbUsers.SelectedItem = ui
            End If
        End If
    End Sub

    Private Sub c_btnDeleteUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDeleteUser.Click
        If Not p_uiSelected Is Nothing Then
            ' The default entry cannot be removed.
            If Not p_uiSelected Is m_uiDefault Then
                c_lbUsers.Items.Remove(p_uiSelected)
                ' Refreshes the checkboxes from whatever the list reports as selected after the
                ' removal.
                SetEditPermissions(p_uiSelected)
            End If
        End If
    End Sub

    Private Sub c_btnSetUserPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSetUserPassword.Click
        If Not p_uiSelected Is Nothing Then
            If Not p_uiSelected Is m_uiDefault Then
                ' The dialog is opened with the selected name. Only the password is copied back,
                ' and only on OK.
                Dim dlgNewUser As New WGenericDlg_NewUser(m_store, p_uiSelected.p_sName)
                If dlgNewUser.GetResult(FindForm()) = EGenericDlgResult.OK Then
                    p_uiSelected.p_sPassword = dlgNewUser.p_sPassword
                End If
            End If
        End If
    End Sub

End Class
End Namespace
