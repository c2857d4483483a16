' Holds a link's text and target, and builds the shown text from the text plus an optional prefix.
Namespace UI_General
   Friend Class CLinkDesc
      Friend m_sText As String = ""
      Friend m_sLink As String = ""
      Friend m_AddHelpWith As EAddHelpWith = EAddHelpWith.Yes
      Public ReadOnly Property p_sFullText() As String
         Get
            If m_AddHelpWith = EAddHelpWith.Yes Then
               ' For "Save", Yes gives "Help with Save..." and No gives "Save...".
               Return "Help with " & m_sText & "..."
            Else
               Return m_sText & "..."
            End If
         End Get
      End Property

      Public Sub New(ByVal sText As String, ByVal sLink As String, Optional ByVal AddHelpWith As EAddHelpWith = EAddHelpWith.Yes)
         MyBase.New()
         m_sText = sText
         m_sLink = sLink
         m_AddHelpWith = AddHelpWith
      End Sub


   End Class
End Namespace
