' Dialog button sets: OKCancel (zero default) or the BackFinishCancel wizard set.
Imports IXTETO.general
Namespace UI_Page
    Enum EButtonPackage
        OKCancel
        BackFinishCancel
    End Enum
End Namespace
