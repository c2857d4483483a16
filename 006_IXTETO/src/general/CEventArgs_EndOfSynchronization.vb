' Event data for the end of a synchronization. The constructor fills the session description, the
' recalculation instruction and the update tags. The disconnection flag, error text and
' post-session message start as False and empty, and stay writable as Friend fields.
Namespace general
Public Class CEventArgs_EndOfSynchronization
    Inherits EventArgs
    Friend m_SynchronizationDirection As CSessionEventDesc
    Friend m_RecalculateInstruction As ERecalculateInstruction = ERecalculateInstruction.AsPerUserPolicy
    Friend m_bDiconnected As Boolean = False
    Friend m_sDisconnectableError As String = ""
    Friend m_sPostSessionMsg As String = ""
    Friend m_zUpdateTags As Collection

    Friend Sub New(ByVal SynchronizationDirection As CSessionEventDesc, ByVal RecalculateInstruction As ERecalculateInstruction, ByVal zUpdateTags As Collection)
        MyBase.new()
        m_SynchronizationDirection = SynchronizationDirection
        m_RecalculateInstruction = RecalculateInstruction
        m_zUpdateTags = zUpdateTags
    End Sub

End Class
End Namespace
