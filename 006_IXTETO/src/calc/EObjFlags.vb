' Object state bits Invallid (&H2) and Unoccupied (&H4); &H1 is unassigned and None is zero.
Imports IXTETO.general
Namespace calc
    <System.FlagsAttribute()> _
    Enum EObjFlags
        None = &H0
        Invallid = &H2
        Unoccupied = &H4
    End Enum
End Namespace
