' Event data carrying one URL string, which the constructor sets.
Namespace MyRtf_NodeView
Public Class CEventArgs_URL
    Inherits System.EventArgs

    Public m_sURL As String = ""
    Public Sub New(ByVal sUrl As String)
        m_sURL = sUrl
    End Sub
End Class
End Namespace
