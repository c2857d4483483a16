' Int32 permission bits; All = &H1F covers the five bits, and FreezeData shares &H10 with
' CommissionSupervisor.
Imports IXTETO.general
Namespace UI_User
    <Flags()> _
    Enum EUserPermissions As Int32
        none = &H0
        Data = &H1
        GlobalViews = &H2
        DataDesign = &H4
        User = &H8
        CommissionSupervisor = &H10
        FreezeData = CommissionSupervisor
        All = &H1F
    End Enum

End Namespace
