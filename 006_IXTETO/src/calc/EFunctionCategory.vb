Imports IXTETO.general
Namespace calc
    ''' <summary>For grouping the catigories in the function list in the function catigory</summary>
    Friend Enum EFunctionCategory
        ''' <summary>
        ''' Values are positional from 0; inserting a category renumbers those after it.
        ''' </summary>
        Mathematical
        Logical
        List
        Time
        Trigonomical
        ''' <summary>
        ''' Bracketed because String is a Visual Basic keyword.
        ''' </summary>
        [String]
    End Enum
End Namespace
