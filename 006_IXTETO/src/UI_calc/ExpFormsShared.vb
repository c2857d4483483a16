' Declares the expression-edit modes in UI_calc and the public term-type list in the calc
' namespace.
Imports IXTETO.general
Namespace UI_calc
    Friend Enum EExpEditType
        Exp
        Wizard
        Choice
    End Enum
End Namespace

Namespace calc
    ''' <summary>
    ''' Literal, FlatList and DotField take 0 to 2 on this line, so Calc is 3.
    ''' </summary>
    Public Enum ETermType : Literal : FlatList : DotField
        Calc
        PassThru
        Func
        This
        None
        Null
        EnvVariable
        ObjRef
        Err
        Test
        OldBinaryVersion
        EnumRef
    End Enum

End Namespace
