' Declares the names and ids of the evaluation-machine, user and user-manager element types and
' their fields, and checks proposed user names. IsUserNameOk returns a message describing the
' first problem it finds.
Option Strict Off
Option Explicit On
Imports IXTETO.calc
Imports IXTETO.general
Imports VB = Microsoft.VisualBasic
Namespace Store
Module modUser

    ''' <summary>
    ''' Element type name paired with k_uidEt_EvalMac, followed by its slot and installation field
    ''' names.
    ''' </summary>
    Friend Const k_sEt_EvalMac As String = "EvalMac"
    Friend Const k_uidEt_EvalMac As Integer = 211181881
    Friend Const k_sfield_EvalMac_Slot0 As String = "Slot0"
    Friend Const k_sfield_EvalMac_Slot1 As String = "Slot1"
    Friend Const k_sfield_EvalMac_Slot2 As String = "Slot2"
    Friend Const k_sfield_EvalMac_Slot3 As String = "Slot3"
    Friend Const k_sfield_EvalMac_InstallationDate As String = "InstalationDate"
    Friend Const k_sfield_EvalMac_InstallationId As String = "InstallationId"


    Friend Const k_sfield_User_HomeLicenceSerialNumber_NowRedundant As String = "HomeLicenceSerialNumber"
    Friend Const k_sfield_User_HomeLicenceType_NowRedundant As String = "HomeLicenceType"


    Friend Const k_sfield_User_SessionId As String = "SessionId"
    Friend Const k_sfield_User_SessionMachineInstallationId As String = "SessionMachineInstallationId"

    Friend Const k_sfield_User_Password As String = "Password"
    Friend Const k_iUserPassword_strLen As Integer = 32

    Friend Const k_sfield_User_WritePermissions As String = "EditPermissions"
    Friend Const k_sfield_User_Acitive As String = "Active"

    Friend Const k_sEt_User As String = "User"
    Friend Const k_uidEt_User As Long = 9986786794322

    Friend Const k_sEt_UserManager As String = "UserManager"
    Friend Const k_uidEt_UserManager As Long = 293222629965

    Friend Const k_sRegKey_DefaultUser As String = "DefaultUser"    'Value( string) which contains the last default user name.

    '--------------------------------------------------------------------
    'USER manager -  contained in the structure underr the term below.
    '--------------------------------------------------------------------
    Friend Const k_uidUserEnum As Long = 443322344979929494
    Friend Const k_sUserEnum As String = "Users"

    ''' <summary>
    ''' The checks run in order: Nothing, fewer than 3 characters, more than 64, then any space. So
    ''' "ab" is rejected as too short and "bob smith" for its space. A name that passes all four is
    ''' handed to IsValidLabel with spaces disallowed, and its result is returned unchanged.
    ''' </summary>
    Friend Function IsUserNameOk(ByVal env As IEnv, ByVal sNewUser As String) As String
        If sNewUser Is Nothing Then
            Return "No name entered."
        End If
        If sNewUser.Length < 3 Then
            Return "User name must be at least 3 characters long."
        End If
        If sNewUser.Length > 64 Then
            Return "Maximum user name length is " & (64).ToString
        End If
        If sNewUser.IndexOf(" ") >= 0 Then
            Return "User name can not contain spaces."
        End If
        Return IsValidLabel(env, sNewUser, EAllowSpaces.No, "label")
    End Function

End Module
End Namespace
