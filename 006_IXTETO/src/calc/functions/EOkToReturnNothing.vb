' Yes/No on whether Nothing may be returned; Yes is zero.
Namespace calc.functions
    Enum EOkToReturnNothing
        Yes
        No
    End Enum
End Namespace
