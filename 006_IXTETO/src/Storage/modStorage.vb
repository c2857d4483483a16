' Holds, as string constants, the command names sent to the server, grouped as database,
' administrator, client and general calls. The text of each value is what is sent, not the
' constant's name. The network storage client passes the same text as literals to SendCmd, for
' example "AttachToDatabase", "GetRestoreList", "Restore" and "ChangeDataDesign", so changing a
' value here breaks the match with those literals.
Namespace Storage
  Friend Module modStorage
    'DataBase
    Friend Const k_sCall_Db_OpenSession As String = "OpentSessions"
    Friend Const k_sCall_Db_CloseReadSession As String = "CloseReadSession"
    Friend Const k_sCall_Db_OpenWritesSession As String = "OpenWritesSession"
    Friend Const k_sCall_Db_CloseWritesSession As String = "CloseWritesSession"
    Friend Const k_sCall_Db_GetData As String = "GetData"
    Friend Const k_sCall_Db_ChangeDataDesign As String = "ChangeDataDesign"
    Friend Const k_sCall_Db_VerifyDeletedRecs As String = "VerifyDeletedRecs"
    Friend Const k_sCall_Db_AbortSession As String = "AbortSession"
    Friend Const k_sCall_Db_Restore As String = "Restore"
    Friend Const k_sCall_Db_GetRestoreList As String = "GetRestoreList"
    Friend Const k_sCall_Db_BackupNow As String = "BackupNow"
    Friend Const k_sCall_Db_GetTreeData As String = "GetTreeData"
    Friend Const k_sCall_Db_GetFieldValues As String = "GetFieldValues"

    'Administrator
    Friend Const k_sCall_Ad_CreateNewDatabase As String = "CreateNewDatabase"
    Friend Const k_sCall_Ad_GetListOfDatabases = "GetListOfDatabases"
    Friend Const k_sCall_Ad_AttachToDatabase = "AttachToDatabase"
    Friend Const k_sCall_Ad_CheckValidation = "CheckValidation"
    Friend Const k_sCall_Ad_SocketDisconnected = "SocketDisconnected"

    'Client
    Friend Const k_sCall_Cl_Return = "Return"
    Friend Const k_sCall_Cl_Cancelled = "Cancelled"

    'General
    Friend Const k_sCall_Validate = "Validate"
    Friend Const k_sCall_CancelFunction As String = "CancelFunction"

  End Module
End Namespace
