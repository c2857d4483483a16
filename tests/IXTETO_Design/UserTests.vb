Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.UI_User
Imports Xunit

' The user accounts as the Manage Users dialog stores them on OK (CStore.EnsureUsers_val, with
' the images keyed by lower-case name as WManageUsers.p_zUserImgs gives them).
Public Class UserTests
    Implements IDisposable

    Private m_wMain As GenericUI.WMain
    Private m_store As CStore
    Private m_zUserImgs As New Collection

    Public Sub New()
        Dim sFolder As String = InitAppData()
        m_wMain = New GenericUI.WMain
        GenericUI.[Global].g_wMain = m_wMain
        m_store = m_wMain.g_store
        m_store.ReviewRunningRights(Now)
        Assert.True(m_store.CreateNewDatabase_Att(New Storage.CGrandPath(sFolder, Storage.EStorage.Disk), "Users", Nothing, EUserFeedBack.Quiet, "Owner", EAutoLogonType.Silent))
        m_zUserImgs.Add(New CUserImg("Owner", "", EUserPermissions.All), "owner")
        m_zUserImgs.Add(New CUserImg("Clerk", "pw", EUserPermissions.Data), "clerk")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_wMain.Dispose()
    End Sub

    <Fact>
    Public Sub ManagedUsers_GetTheirPermissions_AndDroppedOnesAreDeactivated()
        Assert.True(m_store.EnsureUsers_val(m_zUserImgs, EUserPermissions.Data, False))
        Dim clerk As CUser = m_store.p_User("Clerk", EActivationRequirements.Active)
        Assert.NotNull(clerk)
        Dim NotSet As EUserPermissions
        Assert.False(clerk.AreAllPermissionSet(EUserPermissions.Data Or EUserPermissions.DataDesign, NotSet))
        Assert.Equal(EUserPermissions.DataDesign, NotSet)

        m_zUserImgs.Remove("clerk")
        Assert.True(m_store.EnsureUsers_val(m_zUserImgs, EUserPermissions.Data, False))
        Assert.Null(m_store.p_User("Clerk", EActivationRequirements.Active))
        Assert.NotNull(m_store.p_User("Clerk", EActivationRequirements.Inactive))
    End Sub

    ' Logon compares with p_sPasswrod, and the next Manage Users starts from it.
    <Fact>
    Public Sub ChangedPassword_IsTheOneTheAccountThenHas()
        Assert.True(m_store.EnsureUsers_val(m_zUserImgs, EUserPermissions.Data, False))
        CType(m_zUserImgs("clerk"), CUserImg).p_sPassword = "pw2"
        Assert.True(m_store.EnsureUsers_val(m_zUserImgs, EUserPermissions.Data, False))
        Assert.Equal("pw2", m_store.p_User("Clerk", EActivationRequirements.Active).p_sPasswrod)
    End Sub

    ' The logged-on user's own rights follow what was stored for that account.
    <Fact>
    Public Sub LocalUserLosingDataDesign_IsRefusedIt()
        Assert.True(m_store.CheckLocalUserPermission(EUserPermissions.DataDesign, Element.EVolume.Quiet))
        CType(m_zUserImgs("owner"), CUserImg).p_UserWritePermissions = EUserPermissions.Data
        Assert.True(m_store.EnsureUsers_val(m_zUserImgs, EUserPermissions.Data, False))
        Assert.False(m_store.CheckLocalUserPermission(EUserPermissions.DataDesign, Element.EVolume.Quiet))
        Assert.True(m_store.CheckLocalUserPermission(EUserPermissions.Data, Element.EVolume.Quiet))
    End Sub

    ' In Manage Users a box is offered for another account only where the logged-on user holds
    ' that right, and never for the logged-on user's own account.
    <Fact>
    Public Sub ManageUsers_OffersOnlyTheRightsTheLocalUserHolds()
        CType(m_zUserImgs("owner"), CUserImg).p_UserWritePermissions = EUserPermissions.Data Or EUserPermissions.User
        Assert.True(m_store.EnsureUsers_val(m_zUserImgs, EUserPermissions.Data, False))
        Dim panel As New WManageUsers(m_store, m_zUserImgs, EUserPermissions.Data, False)
        panel.c_lbUsers.SelectedItem = m_zUserImgs("clerk")
        Assert.True(panel.c_cbData.Enabled)
        Assert.False(panel.c_cbDataDesign.Enabled)
        panel.c_lbUsers.SelectedItem = m_zUserImgs("owner")
        Assert.False(panel.c_cbData.Enabled)
        panel.Dispose()
    End Sub
End Class
