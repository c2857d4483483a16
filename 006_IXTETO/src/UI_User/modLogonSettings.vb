' Short section and key names for saved logon choices, shared across the assembly so that the code
' writing them and the code reading them use the same names.
Namespace UI_User
Module modLogonSettings
    Friend Const k_sRegSec_Logon As String = "Ln"
    Friend Const k_sRegKey_Logon_RememberPassword As String = "rpw"
    Friend Const k_sRegKey_Logon_RememberDb As String = "db"
    Friend Const k_sRegKey_Logon_RememberUSer As String = "u"
    Friend Const k_sRegKey_Logon_RememberPasswd As String = "p"
    Friend Const k_sRegKey_Logon_ConnectedAtClosure As String = "cac"
End Module
End Namespace
