' Lower-case yes/no on including environments; yes is zero.
Namespace UI_calc
    Friend Enum EIncEnvirons
        yes
        no
    End Enum

End Namespace
