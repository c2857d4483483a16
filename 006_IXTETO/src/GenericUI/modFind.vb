' Declares the Find command-manager identifier and its two command codes.
Namespace GenericUI

Module modFind
Friend Const k_sCmdMngrID_Find as String = "Find"


Enum EFindCmds
   Find
   FindNext
End Enum


End Module
End Namespace
