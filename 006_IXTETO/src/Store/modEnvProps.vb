Option Strict On
Option Explicit On
Imports VB = Microsoft.VisualBasic

Namespace Store
Module modEnvProps
    ''' <summary>
    ''' Ids 1 to 4 in this module are distinct; a new property needs an unused id.
    ''' </summary>
    Friend Const k_pidSheetInstanceEnvProp_Page As Integer = 1      'pid of sheet storing page id.
    Friend Const k_pidSheetInstanceEnvProp_Host As Integer = 2      'Property, of same type and id as page property on sheet . Meaningful only for non-top level pages: contains page in which sheet is woven.
    Friend Const k_pidSheetInstanceEnvProp_CurrentUser As Integer = 3

    Friend Const k_pidEnvProperty_Home As Integer = 4
    Friend Const k_sEnvProperty_Home As String = "Tables"
End Module
End Namespace
