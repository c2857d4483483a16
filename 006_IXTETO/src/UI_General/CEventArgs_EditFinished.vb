' Event data reporting that an edit finished, with its finality, a proposed value, and an OK flag
' plus error text.
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Parser
Imports IXTETO.Store

Namespace UI_General
   Friend Class CEventArgs_EditFinished
      Inherits System.EventArgs
      Friend m_Finality As EFinality = EFinality.None
      Friend m_bDelayChange As Boolean = False
      Friend m_sError As String = ""
      Friend m_bOK As Boolean = True
      Friend m_valueProposed As Object
      Friend m_EditContext As Object

      Friend ReadOnly Property p_sError() As String
         Get
            ' A successful edit reports no error even when m_sError was set; a failed one with no
            ' message gets the generic text "Error".
            If m_bOK Then
               Return ""
            Else
               If m_sError = "" Then
                  'No error message provided, give a default one
                  Return "Error"
               Else
                  'Use the errormessage provided
                  Return m_sError
               End If
            End If
         End Get
      End Property
      Public Sub New(ByVal Finality As EFinality, Optional ByVal valueProposed As Object = Nothing)
         MyBase.New()
         m_Finality = Finality
         m_valueProposed = valueProposed
      End Sub
   End Class

End Namespace
