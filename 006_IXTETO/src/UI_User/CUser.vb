' Keeps an in-memory model of the database's user accounts. CUser caches the fields of one user
' element and writes changes through to that element while it is still occupied. CUserManager
' holds the CUser objects keyed by lower-cased name and rebuilds them from the manager element's
' Users field whenever that element's local update version changes. CUserImg is an editable copy
' of a user's name, password and permissions that is not tied to any element.
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.general

Namespace UI_User

Class CUser
    Private m_eiidUser As CEIID
    Private m_sName As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' -1 means no session; p_bSeemsLoggedOn counts any value above zero as logged on.
    ''' </summary>
    Private m_iSessionId As Integer = -1
    Private m_iHomeInstalationId As Long = 0
    Private m_iLocalUpdateVersion As Integer = -1
    Private m_id As Integer = 0

    Private m_UserWritePermissions As EUserPermissions = EUserPermissions.none
    Private m_bActive As Boolean = True


    Public ReadOnly Property p_bSeemsLoggedOn() As Boolean
        Get
            Return m_iSessionId > 0
        End Get
    End Property

    Public ReadOnly Property p_bActive() As Boolean
        Get
            Return m_bActive
        End Get
    End Property
    ''' <summary>
    ''' The element's Active field is written only while the element is occupied, but the cached
    ''' flag is always updated, so p_bActive reflects this call even when the write is skipped.
    ''' </summary>
    Public Sub SetActivityState_AW(ByVal bState As Boolean)
        If m_eiidUser.p_bIsOccupied Then
            m_eiidUser.p_e.p_fval_bool("Active") = bState
        End If
        m_bActive = bState
    End Sub

    ''' <summary>
    ''' Permissions and password go to the element together, and both are cached here.
    ''' p_sPasswrod returns the password last set here.
    ''' </summary>
    Public Sub SetUserWritePermissionsAndPassword_AW(ByVal UserWritePermissions As EUserPermissions, ByVal sPassword As String)
        If m_eiidUser.p_bIsOccupied Then
            m_eiidUser.p_e.p_fval_int32("EditPermissions") = UserWritePermissions
            m_eiidUser.p_e.p_fval_str("Password") = sPassword
        End If
        m_UserWritePermissions = UserWritePermissions
        m_sPassword = sPassword
    End Sub

    Public Sub SetPassword_AW(ByVal sPassword As String)
        If m_eiidUser.p_bIsOccupied Then
            m_eiidUser.p_e.p_fval_str("Password") = sPassword
        End If
        m_sPassword = sPassword
    End Sub

    Public Overrides Function ToString() As String
        Return m_sName
    End Function

    Public ReadOnly Property p_eUser() As CElement
        Get
            Return m_eiidUser.p_e
        End Get
    End Property

    Public ReadOnly Property p_id() As Integer
        Get
            Return m_id
        End Get
    End Property

    ''' <summary>
    ''' Name (the element key), password and id are read only here. ReadLogonProperties later
    ''' refreshes just the session, installation, permissions and active fields, so Review does not
    ''' pick up a changed key or password.
    ''' </summary>
    Public Sub New(ByVal eiidUser As CEIID)
        MyBase.New()
        m_eiidUser = eiidUser
        m_sName = m_eiidUser.p_e.p_fval_Key
        m_sPassword = m_eiidUser.p_e.p_fval_str("Password")
        m_id = m_eiidUser.p_e.p_fval_int32("id")

        ReadLogonProperties()
    End Sub
    ''' <summary>
    ''' Check that the user element can be used.
    ''' If the underlying data representation has changed update my own representation of the user.
    ''' </summary>
    ''' <returns>True if the user element is valid.</returns>
    Friend Function Review() As Boolean
        If Not m_eiidUser.p_bIsOccupied Then
            Return False
        End If

        ' A version that differs from the cached one means the element changed since the last
        ' read, so the version is recorded and the logon fields are read again.
        If m_iLocalUpdateVersion <> m_eiidUser.p_e.p_iLocalUpdateVersion Then
            m_iLocalUpdateVersion = m_eiidUser.p_e.p_iLocalUpdateVersion
            ReadLogonProperties()
        End If


        Return True
    End Function

    ''' <summary>
    ''' Called by the constructor, by Review on a version change and after
    ''' SetLogonProperties_AssumeWrite, so each time the cache takes the element's current values.
    ''' </summary>
    Private Sub ReadLogonProperties()
        m_iSessionId = m_eiidUser.p_e.p_fval_int32("SessionId")
        m_iHomeInstalationId = m_eiidUser.p_e.p_fval_int64("SessionMachineInstallationId")
        m_UserWritePermissions = m_eiidUser.p_e.p_fval_int32("EditPermissions")
        m_bActive = m_eiidUser.p_e.p_fval_bool("Active")
    End Sub

    Public ReadOnly Property p_UserWritePermissions() As EUserPermissions
        Get
            Return m_UserWritePermissions
        End Get
    End Property
    ''' <param name="UserPermissions">The permissions to test for.</param>
    ''' <param name="NotSet">The permissions which are not set.</param>
    ''' <returns>True if the specified permissions are set. Else False.</returns>
    Friend Function AreAllPermissionSet(ByVal UserPermissions As EUserPermissions, Optional ByRef NotSet As EUserPermissions = EUserPermissions.none) As Boolean
        ' All requested bits are present exactly when masking the held permissions with the
        ' request leaves the request unchanged, so a request of none always succeeds.
        If (m_UserWritePermissions And UserPermissions) = UserPermissions Then
            NotSet = EUserPermissions.none
            Return True
        Else
            ' Example: held 0101 and requested 0110 give 0100, which is not 0110, so NotSet = (Not
            ' 0100) And 0110 = 0010, the one requested bit that is missing.
            NotSet = (Not (m_UserWritePermissions And UserPermissions)) And UserPermissions
            Return False
        End If
    End Function

    Public ReadOnly Property p_sName() As String
        Get
            Return m_sName
        End Get
    End Property
    Public ReadOnly Property p_sPasswrod() As String
        Get
            Return m_sPassword
        End Get
    End Property

    Public ReadOnly Property p_iSessionId() As Integer
        Get
            Return m_iSessionId
        End Get
    End Property
    Public ReadOnly Property p_iHomeInstalationId() As Long
        Get
            Return m_iHomeInstalationId
        End Get
    End Property

    Public ReadOnly Property p_bIsValid() As Boolean
        Get
            Return m_eiidUser.p_bIsOccupied
        End Get
    End Property
    ''' <summary>
    ''' I know that there is write permissions and I have an ?open? write route so I have permission to write.
    ''' </summary>
    ''' <param name="iSessionId"></param>
    ''' <param name="iHomeInstalationId"></param>
    Friend Sub SetLogonProperties_AssumeWrite(ByVal iSessionId As Integer, ByVal iHomeInstalationId As Long)
        ' Writes straight to the element, then reads all logon fields back so the cache matches
        ' what was stored.
        m_eiidUser.p_e.p_fval_int32("SessionId") = iSessionId
        m_eiidUser.p_e.p_fval_int64("SessionMachineInstallationId") = iHomeInstalationId
        ReadLogonProperties()
    End Sub
End Class

''' <summary>
''' m_zUsers is keyed by the lower-cased name, so name lookups ignore case and Collection.Add would
''' raise an error for a second name that differs only in case.
''' </summary>
Class CUserManager
    Private m_zUsers As New Collection()
    Private m_eUserManager As CElement
    Private m_fieldUsers As CField
    Private m_iLocalUpdateVersion As Integer = -1
	Private m_store As CStore
    ''' <summary>
    ''' Stays All until EnsureUptoDate_AR reads the stored uwpDefault or
    ''' SetDefualtUserWritePermissions_Aw sets it.
    ''' </summary>
    Private m_UserWritePermissions_Default As EUserPermissions = EUserPermissions.All
    Friend ReadOnly Property p_AllowNewUsersAtLogon() As Boolean
        Get
            ' The stored AllowNewUsersAtLogon field holds the opposite sense: this getter negates
            ' it and SetAllowNewUserAtLogon_aw stores the negation, so the two agree.
            Return Not m_eUserManager.p_fval_bool("AllowNewUsersAtLogon")
        End Get
    End Property


    Friend ReadOnly Property p_UserWritePermissions_Default() As EUserPermissions
        Get
            Return m_UserWritePermissions_Default
        End Get
    End Property

    ''' <summary>
    ''' Looks the name up in any activation state first. An inactive match is reactivated with the
    ''' new password and keeps its old id and permissions, then falls through to the final Return
    ''' Nothing. An active match sets sError and also returns Nothing. Only a newly created user is
    ''' returned.
    ''' </summary>
    Friend Function AddNewUser_AssWr(ByVal sUser As String, ByVal sPassword As String, ByVal UserWritePermissions As EUserPermissions,ByRef sError As String) As CUser
       	gAssert(m_eUserManager IsNot Nothing, "d s3")
        Dim user As CUser = p_User(sUser, EActivationRequirements.Either)
        If user IsNot Nothing Then
            If Not user.p_bActive Then

                user.SetActivityState_AW(True)
                user.SetPassword_AW(sPassword)

            Else
                sError = "Can not create '" & sUser & "' because it is already a user on the database"
            End If
        Else
            ' Ids come from the manager's NextUserId counter, which is advanced before the element
            ' is created; a stored 7 gives this user id 7 and leaves 8 for the next.
            Dim nextUserId As Integer = m_eUserManager.p_fval_int32("NextUserId")
            m_eUserManager.p_fval_int32("NextUserId") = nextUserId + 1

            Dim eUser As CElement = m_eUserManager.CreateNewChildElement_AW(m_store.p_etUser, sUser, "Users", -999)
            eUser.p_fval_int32("id") = nextUserId
            eUser.p_fval_str("Password") = sPassword

            eUser.CreateNewChildElement_AW(m_store.p_etChildElementFolder, "ETDisplayManagersFolder", -999)

            ' The CUser constructor reads back the id and password just written; the two calls
            ' after it write the active flag, permissions and password to both the element and the
            ' cache.
            user = AddUser(eUser.p_Eiid, sUser)
            user.SetActivityState_AW(True)
            user.SetUserWritePermissionsAndPassword_AW(UserWritePermissions, sPassword)

            Return user
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Callers check p_User beforehand, because Collection.Add raises an error on a duplicate key.
    ''' </summary>
    Private Function AddUser(ByVal eiidUser As CEIID, ByVal sName As String) As CUser
        Dim user As New CUser(eiidUser)
        m_zUsers.Add(user, sName.ToLower)

        Return user
    End Function
    ''' <summary>
    ''' Loads no users: m_zUsers stays empty until EnsureUptoDate_AR finds a manager version other
    ''' than the initial -1.
    ''' </summary>
    Public Sub New(ByVal eUserManager As CElement, ByVal store As CStore)
        MyBase.New()
        m_store = store
        m_eUserManager = eUserManager
        m_fieldUsers = eUserManager.p_field("Users")
        gAssert(m_fieldUsers.p_bIsOpenOrOpening, "10717 fu open")

    End Sub

    ''' <summary>
    ''' Builds a new Collection on each call, filtered by activation state, so callers can change it
    ''' without changing m_zUsers; the CUser objects inside are shared.
    ''' </summary>
    Public ReadOnly Property p_zUsers(Optional ByVal ActivationRequirements As EActivationRequirements = EActivationRequirements.Either) As Collection
        Get
            Dim zUsers As New Collection()
            Dim user As CUser
            For Each user In m_zUsers
                Select Case ActivationRequirements
                    Case EActivationRequirements.Active
                        If user.p_bActive Then
                            zUsers.Add(user)
                        End If
                    Case EActivationRequirements.Either
                        zUsers.Add(user)
                    Case EActivationRequirements.Inactive
                        If Not user.p_bActive Then
                            zUsers.Add(user)
                        End If
                End Select

            Next

            Return zUsers
        End Get
    End Property

    Friend Sub SetAllowNewUserAtLogon_aw(ByVal bAllowNewUserAtLogon As Boolean)
        If m_eUserManager IsNot Nothing Then
            m_eUserManager.p_fval_bool("AllowNewUsersAtLogon") = Not bAllowNewUserAtLogon
        End If
    End Sub
    Friend Sub SetDefualtUserWritePermissions_Aw(ByVal UserWritePermissions_default As EUserPermissions)
        If m_eUserManager IsNot Nothing Then
            m_eUserManager.p_fval_int32("uwpDefault") = UserWritePermissions_default
        End If
        m_UserWritePermissions_Default = UserWritePermissions_default
    End Sub


    'Syncrinise object model with data representation.
    Friend Sub EnsureUptoDate_AR()

        Dim user As CUser
        ' Does nothing while the manager's version is unchanged. On a change it opens the Users
        ' field, drops each cached user whose Review fails because its element is no longer
        ' occupied, adds a CUser for each element whose key is not cached yet, and finally
        ' re-reads the default permissions.
        If m_iLocalUpdateVersion <> m_eUserManager.p_iLocalUpdateVersion Then
            m_iLocalUpdateVersion = m_eUserManager.p_iLocalUpdateVersion
            m_fieldUsers.EnsureOpen_try(True)

            For Each user In m_zUsers
                If Not user.Review() Then
                    m_zUsers.Remove(user.p_sName.ToLower)
                End If
            Next

            ' Elements are scanned only when the field's list and the cache differ in size.
            If m_fieldUsers.m_zeiidList.Count <> m_zUsers.Count Then
                Dim eiidUser As CEIID
                For Each eiidUser In m_fieldUsers.m_zeiidList
                    Dim m_sname As String = eiidUser.p_e.p_fval_Key()

                    If p_User(m_sname, EActivationRequirements.Either) Is Nothing Then
                        AddUser(eiidUser, m_sname)
                    End If
                Next
            End If

            m_UserWritePermissions_Default = m_eUserManager.p_fval_int32("uwpDefault")
        End If
    End Sub
    ''' <summary>
    ''' Searches all cached users by id, whatever their activation state, and returns Nothing when
    ''' none matches.
    ''' </summary>
    Friend ReadOnly Property p_User(ByVal idUser As Integer) As CUser
        Get
            For Each user As CUser In m_zUsers
                If user.p_id = idUser Then
                    Return user
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Ignores case. A user who exists but fails the activation requirement gives Nothing, just as
    ''' an unknown name does.
    ''' </summary>
    Friend ReadOnly Property p_User(ByVal sUser As String, Optional ByVal ActivationRequirements As EActivationRequirements = EActivationRequirements.Either) As CUser
        Get

            If m_zUsers.Contains(sUser.ToLower) Then
                Dim user As CUser = m_zUsers.Item(sUser.ToLower)

                Select Case ActivationRequirements
                    Case EActivationRequirements.Active
                        If user.p_bActive Then
                            Return user
                        End If
                    Case EActivationRequirements.Either
                        Return user
                    Case EActivationRequirements.Inactive
                        If Not user.p_bActive Then
                            Return user
                        End If
                End Select
            Else
                Return Nothing
            End If
            Return Nothing
        End Get
    End Property
End Class


''' <summary>
''' Changing this copy writes nothing to any element.
''' </summary>
Class CUserImg
    Private m_sName As String = ""
    Private m_sPassword As String = ""
    Private m_UserWritePermissions As EUserPermissions = EUserPermissions.none

    Public Property p_UserWritePermissions() As EUserPermissions
        Get
            Return m_UserWritePermissions
        End Get
        Set(ByVal value As EUserPermissions)
            m_UserWritePermissions = value
        End Set
    End Property

    Public ReadOnly Property p_sName() As String
        Get
            Return m_sName
        End Get
    End Property
    Public Property p_sPassword() As String
        Get
            Return m_sPassword
        End Get
        Set(ByVal value As String)
            m_sPassword = value
        End Set
    End Property
    Public Sub New(ByVal u As CUser)
        Me.New(u.p_sName, u.p_sPasswrod, u.p_UserWritePermissions)
    End Sub
    Public Sub New(ByVal sName As String, ByVal sPassword As String, ByVal UserWritePermissions As EUserPermissions)
        m_sName = sName
        m_sPassword = sPassword
        m_UserWritePermissions = UserWritePermissions
    End Sub
    Public Overrides Function ToString() As String
        Return m_sName
    End Function
End Class

End Namespace
