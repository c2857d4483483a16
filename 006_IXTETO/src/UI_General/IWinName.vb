' Contract for setting and clearing a window-name string on an implementer.
Namespace UI_General
    Friend Interface IWinName
        Sub SetWinName(ByVal sWinName As String)
        Sub ClearWinName()
    End Interface

End Namespace
