' Declares the file commands, numbered 0 to 8 in the listed order.
Namespace UI_File
    Friend Enum EFileCmds
        CheckOut
        Edit
        Read
        SaveLocalCopy
        CheckIn
        AbandonCheckout
        Load
        Clear
        HelpWithFileReferences
    End Enum
End Namespace
