' Carries the sequence a connection received to handlers of its received event.
Namespace Storage
Friend Class CEventArgs_SequenceReceived : Inherits EventArgs
    Friend m_sequence As CSequence
    Public Sub New(ByVal sequence As CSequence)
        m_sequence = sequence
    End Sub
End Class
End Namespace
