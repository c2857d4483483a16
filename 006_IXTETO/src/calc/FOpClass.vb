' Operator class bits; All = &H1F covers all five, and ListMember = Equality Or Size = &H3.
Namespace calc
    <System.FlagsAttribute()> _
    Friend Enum FOpClass
        None = &H0
        Equality = &H1
        Size = &H2
        Logical = &H4
        Mathematical = &H8
        Empty = &H10
        All = &H1F
        ListMember = Equality Or Size
    End Enum
End Namespace
