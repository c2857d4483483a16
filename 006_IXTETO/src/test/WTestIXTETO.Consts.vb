Namespace test
    Partial Class WTestIXTETO
        ''' <summary>
        ''' Action identifiers; each value is the constant's name without its k_sActId_ prefix,
        ''' however that prefix is capitalised.
        ''' </summary>
        Private Const k_sActId_InvalidateFixedLicence As String = "InvalidateFixedLicence"
        Private Const k_sActId_ClearLicenceKey As String = "ClearLicenceKey"
        Private Const k_sActId_SetLicenceKey As String = "SetLicenceKey"
        Private Const k_sActId_SetInstalationId As String = "SetInstalationId"
        Private Const k_sactid_TestSession As String = "TestSession"
        ''' <summary>
        ''' Values that follow k_sTestSession_ the same way: the start and end of a write and of a
        ''' read.
        ''' </summary>
        Private Const k_sTestSession_StartWrite As String = "StartWrite"
        Private Const k_sTestSession_EndWrite As String = "EndWrite"
        Private Const k_sTestSession_StartRead As String = "StartRead"
        Private Const k_sTestSession_EndRead As String = "EndRead"
        Private Const k_sActid_NamedAction As String = "NamedAction"
        Private Const k_sActId_TestStrCompare As String = "TestStrCompare"

        ''' <summary>
        ''' Four user names that differ only in their final digit.
        ''' </summary>
        Private Const k_sTestUser1 As String = "TestUser1"
        Private Const k_sTestUser2 As String = "TestUser2"
        Private Const k_sTestUser3 As String = "TestUser3"
        Private Const k_sTestUser4 As String = "TestUser4"
    End Class
End Namespace
