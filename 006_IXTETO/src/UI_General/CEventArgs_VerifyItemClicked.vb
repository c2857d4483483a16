' Event data for a clicked item, with a text and a cancel flag that handlers can set and that
' starts False.
Namespace UI_General
   Friend Class CEventArgs_VerifyItemClicked
      Inherits EventArgs
      Friend m_sText As String = Nothing
      Friend m_itemClicked As Object
      Friend m_bCancel As Boolean = False
      Public Sub New(ByVal itemClicked As Object)
         MyBase.New()
         m_itemClicked = itemClicked
      End Sub
   End Class

End Namespace
