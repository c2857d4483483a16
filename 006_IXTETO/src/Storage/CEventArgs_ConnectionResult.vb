' Event arguments recording whether a connection attempt succeeded.
Namespace Storage
   Class CEventArgs_ConnectionResult : Inherits System.EventArgs

      Friend m_bConnected As Boolean = False

      Sub New(ByVal bConnected As Boolean)
         m_bConnected = bConnected
      End Sub
   End Class
End Namespace
