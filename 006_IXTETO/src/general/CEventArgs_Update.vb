' Event data for an update. The constructor fills the session description, the recalculation
' instruction and the update tags. The disconnection flag and error text start as False and empty,
' and remain writable Friend fields.
Namespace general
Public Class CEventArgs_Update

    Inherits EventArgs
    Friend m_SynchronizationDirection As CSessionEventDesc
    Friend m_RecalculateInstruction As ERecalculateInstruction = ERecalculateInstruction.AsPerUserPolicy
    Friend m_bDiconnected As Boolean = False

    Friend m_sDisconnectableError As String = ""
    Friend m_zUpdateTags As Collection

    Friend Sub New(ByVal SynchronizationDirection As CSessionEventDesc, ByVal RecalculateInstruction As ERecalculateInstruction, ByVal zUpdateTags As Collection)
        MyBase.new()
        m_SynchronizationDirection = SynchronizationDirection
        m_RecalculateInstruction = RecalculateInstruction
        m_zUpdateTags = zUpdateTags
    End Sub

End Class
End Namespace
