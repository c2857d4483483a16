' Enumerates the creation modes known to the generic UI code.
Namespace GenericUI
    Friend Enum ECreationMode
        Quick
        Load
        ClipBoard
        Ref
        FieldTerms
    End Enum


End Namespace
