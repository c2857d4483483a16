' Event arguments holding one object in a Friend field; the parameterless constructor leaves it
' Nothing.
Namespace general
Public Class CEventArgs_ObjReturn
   Inherits EventArgs
   Friend m_objReturn As System.Object

   Public Sub New()
   End Sub

   Public Sub New(ByVal objReturn As Object)
      m_objReturn = objReturn
   End Sub
End Class
End Namespace
