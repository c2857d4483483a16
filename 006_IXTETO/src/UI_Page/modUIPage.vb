' Shared page constants: paragraph-name font scale and style, selection border and resize handle
' sizes, check-state type names, and a debug counter.
Namespace UI_Page
Module modUIPage

    Friend Const k_nParaNameFontMultiplier As Double = 1.4
    Friend Const k_fsParaNameFontStyle As FontStyle = FontStyle.Bold

    Friend Const k_iSelectionBorderWidth As Integer = 4
    Friend Const k_iParaResizeHandleDepth As Integer = 10

    Friend g_debugcount As Integer = 0

    Friend Const k_sCheckStateType_Page As String = "Page"
    Friend Const k_sCheckStateType_ParaMenu As String = "ParaMenu"

End Module
End Namespace
