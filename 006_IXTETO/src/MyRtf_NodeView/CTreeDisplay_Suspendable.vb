' Wraps m_suspender so display updates can be suspended around batches of changes. When the
' suspender raises Event_DoSuspendedAction, the view reformats and repaints.
Option Explicit On
Option Strict Off

Namespace MyRtf_NodeView

Partial Class CTree

    ''' <summary>
    ''' Returns the suspender's value, which callers pass back to ResumeDisplayUpdates.
    ''' </summary>
    Friend Function SuspendDisplayUpdates() As Int32

        Return m_suspender.Suspend()
    End Function

    Friend Function ResumeDisplayUpdates(isl As Int32, Optional ResumeAtZeroPolicy As EResumeAtZeroPolicy = EResumeAtZeroPolicy.IfMissed) As Int32
        m_suspender.Resumme(isl, ResumeAtZeroPolicy)
    End Function

#Region "Machine:"

    '''' <summary>
    '''' This is being drawn on for now...
    '''' </summary>
    Public ReadOnly Property p_nodeEdit As CNode
        Get
            Return Nothing
        End Get
    End Property

    Friend Sub StartEdit()

    End Sub

    Friend Sub EndEdit()
    End Sub

#Region "Suspendable"

    ' Set with the ultimate resume
    Private Sub m_suspender_Event_DoSuspendedAction(sender As Object, e As EventArgs) Handles m_suspender.Event_DoSuspendedAction
        ' Reformat runs before Invalidate, so the repaint uses the new layout.
        Me.Reformat()   ' Might be able to use post format sometimes...
        Me.Invalidate()
    End Sub

    Property p_bUpdateMissed As Boolean
        Get
            Return m_suspender.p_bMissed
        End Get
        Set(value As Boolean)
            m_suspender.p_bMissed = value
        End Set
    End Property

    Private ReadOnly Property p_bUpdateSuspended As Boolean
        Get
            Return m_suspender.p_bSuspended
        End Get
    End Property

#End Region

#End Region

End Class

End Namespace
