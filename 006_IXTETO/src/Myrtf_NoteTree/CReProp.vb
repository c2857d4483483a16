' Pairs a note key with a cloned copy of its properties, kept apart from later edits.
Namespace Myrtf_NoteTree
	Friend Class CReProp
		Friend m_sKey As String
		Friend m_NoteProp As CNoteProp
		Public Sub New(ByVal note As CNote)
			Me.New(note.p_sKey, note.p_prop)
		End Sub
		Public Sub New(ByVal sKey As String, ByVal prop As CNoteProp)
			m_sKey = sKey
			m_NoteProp = prop.clone
		End Sub

	End Class
End Namespace
