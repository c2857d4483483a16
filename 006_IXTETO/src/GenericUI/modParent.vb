' Declares the Edit command-manager identifier, its cut/copy/paste command codes and image-index
' slots.
Namespace GenericUI

Module modEdit
Friend Const k_sCmdMngrID_Edit as String = "Edit"

Friend g_ImdIndex_Edit_Cut as Integer
Friend g_ImdIndex_Edit_Copy as Integer
Friend g_ImdIndex_Edit_Paste as Integer


Enum EEditCmds
   Cut
   Copy
   Paste
End Enum

End Module
End Namespace
