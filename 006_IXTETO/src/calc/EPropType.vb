' Property shape: Simple (the zero default), ObjRef or CompList.
Namespace calc
    Friend Enum EPropType
        Simple
        ObjRef
        CompList
    End Enum
End Namespace
