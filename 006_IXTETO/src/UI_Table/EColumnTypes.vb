' Column selection: All (zero default), CalcOnly or BoundOnly.
Namespace UI_Table
    Friend Enum EColumnTypes
        All
        CalcOnly
        BoundOnly
    End Enum
End Namespace
