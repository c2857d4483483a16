' Event data holding a text and a flag that a handler can set to block it.
Namespace UI_General
   Friend Class CEventArgs_QueryText

      Public m_sText As String
      Public m_bBlock As Boolean = False

   End Class
End Namespace
