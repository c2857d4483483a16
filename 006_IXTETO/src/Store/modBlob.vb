' Declares a single Long offset constant, k_uidBlob_Offset, for Store.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Namespace Store
Module modBlob

    Friend Const k_uidBlob_Offset As Long = 556444000000000#

End Module
End Namespace
