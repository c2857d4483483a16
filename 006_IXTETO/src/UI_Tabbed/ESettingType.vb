' Setting kinds for the tabbed namespace; Tabs is the only member.
Imports IXTETO.general


Namespace UI_Tabbed
    Friend Enum ESettingType
        Tabs
    End Enum
End Namespace
