' Lets listeners approve a request to show a sheet control. The event args carry the requested
' control and its display mode, and m_bResult starts False for handlers to set. Handlers run
' synchronously inside OnUserControlRequest_validate, so m_bResult is readable when it returns.
Namespace UI_General
Public Class CEventArgs_UserControlRequest
    Inherits EventArgs
    Friend m_scRequested As IXTETO.UI_General.IBrowsableSheetControl
    Friend m_ControlDisplayMode As IXTETO.UI_General.EControlDisplayMode
    Friend m_bResult As Boolean = False
    Friend Sub New(ByVal scRequested As IBrowsableSheetControl, ByVal ControlDisplayMode As EControlDisplayMode)
        Me.m_scRequested = scRequested
        Me.m_ControlDisplayMode = ControlDisplayMode
    End Sub
End Class

Public Class CUserControlRequestor
    Public Event UserControlRequest_validate As Event_UserControlRequest
    Friend Sub OnUserControlRequest_validate(ByVal e As CEventArgs_UserControlRequest)
        ' The requestor itself is passed as the sender.
        RaiseEvent UserControlRequest_validate(Me, e)
    End Sub
End Class
End Namespace
