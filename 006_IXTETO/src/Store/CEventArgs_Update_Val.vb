' Plain holder, not an EventArgs, carrying a recalculate instruction and optional update tags;
' m_bOK starts False and is not set by this class.
Namespace Store
Friend Class CEventArgs_Update_Val
    Friend m_RecalculateInstruction As general.ERecalculateInstruction
    Friend m_zUpdateTags As Collection
    Friend m_bOK As Boolean = False 'initialized handler
    Public Sub New(ByVal RecalculateInstruction As general.ERecalculateInstruction, Optional ByVal zUpdateTags As Collection = Nothing)
        Me.m_RecalculateInstruction = RecalculateInstruction
        Me.m_zUpdateTags = zUpdateTags
    End Sub
End Class
End Namespace
