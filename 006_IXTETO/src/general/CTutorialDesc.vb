' Describes a tutorial by file, display name, type and id; ToString returns the name, so anything
' showing the object as text shows that name.
Namespace general
Class CTutorialDesc
   Friend m_sFile As String = ""
   Friend m_sName As String = ""

   Friend m_Type As ETutorialType = ETutorialType.Regular
   Friend m_id As Int32 = 0

   Overrides Function ToString() As String
      Return m_sName
   End Function

   Sub New(ByVal sFile As String, ByVal sName As String, ByVal Type As ETutorialType, ByVal id As Integer)
      m_sFile = sFile
      m_sName = sName
      m_Type = Type
      m_id = id
   End Sub
End Class
End Namespace
