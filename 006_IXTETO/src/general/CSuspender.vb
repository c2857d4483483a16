' Nesting counter that defers an action. Each Suspend raises the depth and returns it, and Resumme
' must be given that same depth, so resumes happen in reverse order: for example, two suspends
' return 1 then 2 and must be resumed with 2 then 1. When the depth returns to zero,
' Event_DoSuspendedAction fires always, only when p_bMissed is set, or not at all, depending on
' the policy. Resumme does not clear p_bMissed.
Namespace general
Friend Class CSuspender
    Private m_iSuspensionCounter As Int32 = 0
    Private m_bMissed As Boolean

    Public Event Event_DoSuspendedAction As EventType_NoArgs

    Protected Overloads Sub OnDoSuspended()
        RaiseEvent Event_DoSuspendedAction(Me, New System.EventArgs())
    End Sub

    Public Property p_bMissed() As Boolean
        Get
            Return m_bMissed
        End Get
        Set(ByVal Value As Boolean)
            m_bMissed = Value
        End Set
    End Property

    Friend ReadOnly Property p_bSuspended() As Boolean
        Get
            Return m_iSuspensionCounter > 0
        End Get
    End Property
    Friend Function Suspend() As Int32
        m_iSuspensionCounter += 1
        Return m_iSuspensionCounter
    End Function

    Friend Sub Resumme(ByVal iSuspensionCounter As Int32, Optional ByVal RZP As EResumeAtZeroPolicy = EResumeAtZeroPolicy.IfMissed)
        ' Asserts that this resume matches the latest Suspend.
        gAssert(m_iSuspensionCounter = iSuspensionCounter, "")
        m_iSuspensionCounter -= 1
        If m_iSuspensionCounter = 0 Then
            Select Case RZP
                Case EResumeAtZeroPolicy.Allways
                    Call OnDoSuspended()
                Case EResumeAtZeroPolicy.IfMissed
                    If Me.p_bMissed Then
                        Call OnDoSuspended()
                    End If
                Case Else

            End Select
        ElseIf RZP = EResumeAtZeroPolicy.Allways Then

        End If
    End Sub

End Class
End Namespace
