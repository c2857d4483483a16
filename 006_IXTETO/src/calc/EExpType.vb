' Expression kind: SubExp (the zero default) or Exp.
Namespace calc
    Friend Enum EExpType
        SubExp
        Exp
    End Enum
End Namespace
