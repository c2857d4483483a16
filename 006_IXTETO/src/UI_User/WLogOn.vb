' Log-on picker that fills a user list from the store's active users, selects a default user by
' name, and restores or saves a remembered password in the per-user application settings under
' section "Ln". A caller is expected to construct it with a store, call InitUserList, then
' AttemptToSetDefaultUser, and call ReviewPasswordMemory afterwards so the remember checkbox's
' state is written back. Stored passwords are wrapped with Windows data protection for the current
' user and kept as Base64. Selection changes in the list are forwarded as Event_UserSelected.
Option Strict On
Option Explicit On 
Namespace UI_User
    Partial Friend Class WLogOn

        Friend Event Event_UserSelected As IXTETO.general.EventType_NoArgs

        ReadOnly Property p_sPassword() As String
            Get
                ' Trimmed and lower-cased, so "  Secret " reads as "secret". The remembered
                ' password is saved from the raw box text instead.
                Return c_tbPassword.Text.Trim.ToLower
            End Get
        End Property


        ''' <summary>
        ''' Each child gets the window name plus a fixed suffix, so "Log" gives "Log.cmbUsers".
        ''' ClearWinName clears the same set of children.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)

            Label1.SetWinName(sWinName + ".Label1")
            c_cmbUsers.SetWinName(sWinName + ".cmbUsers")
            labelPassword.SetWinName(sWinName + ".labelPassword")
            c_tbPassword.SetWinName(sWinName + ".c_tbPassword")
            c_cbRememberPassword.SetWinName(sWinName + ".c_cbRememberPassword")


        End Sub

        Public Overrides Sub ClearWinName()

            MyBase.ClearWinName()

            Label1.ClearWinName()
            c_cmbUsers.ClearWinName()
            labelPassword.ClearWinName()
            c_tbPassword.ClearWinName()
            c_cbRememberPassword.ClearWinName()

        End Sub

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            c_cmbUsers.p_BorderStyle = BorderStyle.FixedSingle

            'Add any initialization after the InitializeComponent() call
        End Sub

        Private Sub OnUserSelected()
            RaiseEvent Event_UserSelected(Me, New System.EventArgs())
        End Sub

        ''' <summary>
        ''' This constructor is needed wherever the settings code runs, since
        ''' AttemptToSetDefaultUser and ReviewPasswordMemory read the store's database ID through
        ''' m_store.
        ''' </summary>
        Sub New(ByVal store As IXTETO.Store.CStore)
            Me.New()

            m_store = store
        End Sub

        Friend Sub InitUserList()

            ' The selection is dropped before the items are cleared. Text and selection are
            ' cleared again after refilling, so the list starts with nothing chosen.
            c_cmbUsers.SelectedIndex = -1
            c_cmbUsers.Items.clear()

            Dim UserToAdd As CUser

            ' The store's indexer yields only users that match the Active requirement.
            For Each UserToAdd In m_store(IXTETO.Store.EActivationRequirements.Active)
                c_cmbUsers.Items.Add(UserToAdd)
            Next


            c_cmbUsers.Text = ""
            c_cmbUsers.SelectedItem = Nothing

        End Sub

        Friend Function AttemptToSetDefaultUser(ByVal sDefualtUser As String) As Boolean

            Dim bFoundUser As Boolean = False

            Dim UserToAdd As CUser

            For Each UserToAdd In c_cmbUsers.Items.Itterator


                ' The name match ignores case, and the first match wins because of Exit For.
                If UserToAdd.p_sName.ToLower = sDefualtUser.ToLower Then
                    ' Resetting to Nothing first makes the selection pass through an empty state
                    ' before the match is set.
                    c_cmbUsers.SelectedItem = Nothing
                    c_cmbUsers.SelectedItem = UserToAdd
                    bFoundUser = True

                    ' A non-empty "rpw" ticks the remember box even when the saved user or
                    ' database differs. The password is filled only when both the saved user id
                    ' and the saved database ID match this user and store.
                    If GetSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "rpw", "") <> "" Then
                        Dim sDb As String
                        Dim suser As String
                        Dim sPassword As String
                        sDb = GetSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "db", "")
                        suser = GetSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "u", "")
                        If suser = UserToAdd.p_id.ToString And sDb = m_store.m_sDataBaseID Then
                            sPassword = UnprotectPassword(GetSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "p", ""))
                            c_tbPassword.Text = sPassword
                        End If
                        c_cbRememberPassword.p_checked = True
                    End If

                    Exit For

                End If

            Next

            Update()
            Return bFoundUser

        End Function

        ''' <summary>
        ''' Does nothing when no user is selected. When the box is unchecked, only "rpw" and "p" are
        ''' cleared, leaving "db" and "u" as they were.
        ''' </summary>
        Sub ReviewPasswordMemory()

            If p_SelectedUser IsNot Nothing Then
                If c_cbRememberPassword.p_checked Then
                    SaveSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "rpw", "T")
                    SaveSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "db", m_store.m_sDataBaseID)
                    SaveSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "u", p_SelectedUser.p_id.ToString)
                    SaveSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "p", ProtectPassword(c_tbPassword.Text))
                Else
                    SaveSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "rpw", "")
                    SaveSetting(IXTETO.GenericUI.Global.g_sAppName, "Ln", "p", "")
                End If
                
            End If

        End Sub

        Private Shared Function ProtectPassword(ByVal sPassword As String) As String
            ' An empty password stays empty, so a cleared box stores "" and reads back as "".
            If String.IsNullOrEmpty(sPassword) Then Return ""
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(sPassword)
            Dim protectedBytes As Byte() = System.Security.Cryptography.ProtectedData.Protect(data, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(protectedBytes)
        End Function

        Private Shared Function UnprotectPassword(ByVal sStored As String) As String
            If String.IsNullOrEmpty(sStored) Then Return ""
            Try
                Dim data As Byte() = Convert.FromBase64String(sStored)
                Dim plainBytes As Byte() = System.Security.Cryptography.ProtectedData.Unprotect(data, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
                Return System.Text.Encoding.UTF8.GetString(plainBytes)
            Catch ex As FormatException
                ' Text that is not Base64, or that cannot be unprotected for this Windows user, is
                ' returned exactly as stored.
                Return sStored
            Catch ex As System.Security.Cryptography.CryptographicException
                Return sStored
            End Try
        End Function

        Friend ReadOnly Property p_SelectedUser() As CUser
            Get
                ' Returns Nothing when no item is selected.
                Return CType(c_cmbUsers.SelectedItem, CUser)
            End Get

        End Property

        Private Sub c_cmbUsers_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cmbUsers.SelectedValueChanged
            OnUserSelected()
        End Sub
    End Class
End Namespace
