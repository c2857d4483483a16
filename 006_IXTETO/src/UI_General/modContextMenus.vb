' Creates the shared context menu strips, one per UI area, each identified by its name string,
' when the module is first used.
Option Strict On
Option Explicit On

Imports IXTETO.Element

Imports IXTETO.UI_Commands
Namespace UI_General

Module modContextMenus

  Friend g_contextmenustripRichText As New CContextMenuStrip("RichText")
  Friend g_contextmenustripElementGrid As New CContextMenuStrip("ElementGrid")
  ''' <summary>
  ''' Only this strip passes ECmdItemVibility.AllwaysVisible; the others omit that argument.
  ''' </summary>
  Friend g_contextmenustripEditControl_BoundRef_File As New CContextMenuStrip("BoundRef_File ", ECmdItemVibility.AllwaysVisible)
  Friend g_contextmenustripSheet As New CContextMenuStrip("Sheet")
  Friend g_contextmenustripTreeView As New CContextMenuStrip("TreeView")
  Friend g_contextmenustripScratchLocations As New CContextMenuStrip("ScratchLocations")
  Friend g_contextmenustripSpinTable As New CContextMenuStrip("SpinTable")
  Friend g_contextmenustripSparseEdit As New CContextMenuStrip("SparseEdit")

End Module
End Namespace
