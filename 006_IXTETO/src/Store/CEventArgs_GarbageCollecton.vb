' Event data holding a garbage-collection mark id, which starts at zero.
Namespace Store
Public Class CEventArgs_GarbageCollecton
    Inherits EventArgs
    Friend m_idMark As Integer = 0
End Class
End Namespace
