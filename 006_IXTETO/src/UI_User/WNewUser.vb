' A page that collects a user name and a password typed twice, for either a new user or a password
' change. SetUpDetailsAndLockName fills in the name and makes it read-only, and EnsureInitialFocus
' then moves focus to the password box. AreValluesVallid returns the first problem as a message,
' or "" if none. p_sName and p_sPassword give the entered values.
Imports IXTETO.UI_General
Imports IXTETO.general
Namespace UI_User
Friend Class WNewUser
    Inherits IXTETO.UI_Page.CMargined

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Label1.SetWinName(sWinName & ".Label1")
        c_tbName.SetWinName(sWinName & ".c_tbName")
        Label2.SetWinName(sWinName & ".Label2")
        c_tbPassword.SetWinName(sWinName & ".c_tbPassword")
        Label3.SetWinName(sWinName & ".Label3")
        Label4.SetWinName(sWinName & ".Label4")
        Label5.SetWinName(sWinName & ".Label5")
        c_tbPasswordDuplicate.SetWinName(sWinName & ".c_tbPasswordDuplicate")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Label1.ClearWinName()
        c_tbName.ClearWinName()
        Label2.ClearWinName()
        c_tbPassword.ClearWinName()
        Label3.ClearWinName()
        Label4.ClearWinName()
        Label5.ClearWinName()
        c_tbPasswordDuplicate.ClearWinName()
    End Sub

#Region " Properties "

#Region " EnsureInitialFocus "
    Public Sub EnsureInitialFocus()
        ' The name box is read-only only after SetUpDetailsAndLockName, so for a password change
        ' focus goes straight to the password.
        If (Not c_tbName.p_ReadOnly) Then
            c_tbName.focus()
        Else
            c_tbPassword.focus()
        End If
    End Sub
#End Region

#End Region 'Properties

#Region " Implementations "
#Region " Set up for a 'Change Password' "
    Public Sub SetUpDetailsAndLockName(ByVal sUser As String)
        c_tbName.Text = sUser
        ' Name and lock are set together, so for a password change the user edits only the
        ' password boxes.
        c_tbName.p_ReadOnly = True
    End Sub

#End Region 'Set up for a 'Change Password'

#Region " Getting the values put in and checking them is valid "
#Region " PROPERTY p_sName "
    Public ReadOnly Property p_sName() As String
        Get
            ' Trimmed, so "  bob " is returned as "bob".
            Return c_tbName.Text.Trim
        End Get
    End Property

#End Region
#Region " PROPERTY p_sPassword "
    Public ReadOnly Property p_sPassword() As String
        Get
            ' Not trimmed, so leading or trailing spaces are part of the password.
            Return c_tbPassword.Text
        End Get
    End Property

#End Region
#Region " Check validity "
    ''' <summary>
    ''' Checks run in order and the first failure is returned. The name "ab" reports the name error
    ''' even if the passwords also differ, while " abc " trims to 3 characters and passes. An empty
    ''' password passes every check.
    ''' </summary>
    Public Function AreValluesVallid() As String
        If p_sName.Trim.Length < 3 Then
            Return "User name must be at least 3 characters long."
        End If
        If c_tbPassword.Text <> c_tbPasswordDuplicate.Text Then
            Return "Passwords do not match."
        End If
        ' Only the first box is measured, since by this point both boxes hold the same text. A
        ' 33-character password fails, and 32 passes.
        If c_tbPassword.Text.Length > 32 Then
            Return "Password must be " & 32.ToString() & " characters long or less"
        End If
        Return ""
    End Function


#End Region 'Check validity

#End Region 'Getting the values put in and checking them is valid

#End Region 'Implementations
End Class


End Namespace
