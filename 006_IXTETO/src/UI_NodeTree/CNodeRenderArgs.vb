' Groups a Graphics target, X/Y render offsets and top/bottom bounds for node rendering.
Namespace UI_NodeTree
  Friend Class CNodeRenderArgs
    Friend g As Graphics
    Friend iRenderOffset_X As Integer
    Friend iRenderOffset_Y As Integer
    Friend iTopBounds As Integer
    Friend iBotBounds As Integer
  End Class
End Namespace
