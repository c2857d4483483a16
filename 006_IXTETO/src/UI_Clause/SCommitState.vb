' Value pair combining a lock state with the action allowed under it, passed together as one
' commit state.
Namespace UI_Clause
Friend Structure SCommitState
    Friend m_LockState As ELockState
    Friend m_AllowedAction As EAllowedAction
    Public Sub New(ByVal LockState As ELockState, ByVal AllowedAction As EAllowedAction)
        Me.m_LockState = LockState
        Me.m_AllowedAction = AllowedAction
    End Sub
End Structure
End Namespace
