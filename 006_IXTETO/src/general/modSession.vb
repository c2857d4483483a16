Namespace general
Module modSession
   ''' <summary>
   ''' As Integer these hex literals are -1, -2 and -3. Any non-negative id is a valid session.
   ''' </summary>
   Friend Const k_idSessionError_SessionFailure As Integer = &HFFFFFFFF
   Friend Const k_idSessionError_Disconnected As Integer = &HFFFFFFFE
   Friend Const k_idSessionError_CancelledByUser As Integer = &HFFFFFFFD

   ''' <summary>
   ''' Negative ids not listed here map to GeneralFailure.
   ''' </summary>
   Function idSessionToTor(ByVal idSession As Integer) As ETryOpenResult
      ' Zero counts as a valid session along with every positive id; only negative ids reach the
      ' Select.
      If idSession >= 0 Then
         Return ETryOpenResult.OK
      Else
         Select Case idSession
            ' The Case values are the negative constants, so -1 matches here, -2 gives
            ' Disconnected and -3 gives CancelledByUser. An id such as -4 matches none of them and
            ' falls through to Case Else.
            Case k_idSessionError_SessionFailure
               Return ETryOpenResult.GeneralFailure
            Case k_idSessionError_Disconnected
               Return ETryOpenResult.Disconnected
            Case k_idSessionError_CancelledByUser
               Return ETryOpenResult.CancelledByUser
            Case Else
               Return ETryOpenResult.GeneralFailure
         End Select
      End If
   End Function

   ''' <summary>
   ''' A new CResult is built on every call. For example, -3 yields CResult(CancelledByUser), -2
   ''' yields CResult(DataBaseDisconnected) and -1 yields CResult(Err).
   ''' </summary>
   Function idSessionToNRC(ByVal idSession As Integer) As IXTETO.Store.CResult
      If idSession >= 0 Then
         Return New IXTETO.Store.CResult(IXTETO.Store.eNRC.OK)
      Else
         ' Goes through idSessionToTor so the two mappings cannot disagree. SessionFailure and
         ' unknown ids become Err.
         Select Case idSessionToTor(idSession)
            Case ETryOpenResult.CancelledByUser
               Return New IXTETO.Store.CResult(IXTETO.Store.eNRC.CancelledByUser)
            Case ETryOpenResult.Disconnected
               Return New IXTETO.Store.CResult(IXTETO.Store.eNRC.DataBaseDisconnected)
            Case Else
               Return New IXTETO.Store.CResult(IXTETO.Store.eNRC.Err)
         End Select
      End If
   End Function

   ''' <summary>
   ''' The branches match idSessionToTor but return EOpenResult. The two are separate Select blocks,
   ''' so a new error constant has to be added to both. idSessionToNRC picks it up through
   ''' idSessionToTor, but only reaches a distinct result if it gets its own Case there.
   ''' </summary>
   Function idSessionToEor(ByVal idSession As Integer) As EOpenResult
      If idSession >= 0 Then
         Return EOpenResult.OK
      Else
         Select Case idSession
            Case k_idSessionError_SessionFailure
               Return EOpenResult.GeneralFailure
            Case k_idSessionError_Disconnected
               Return EOpenResult.Disconnected
            Case k_idSessionError_CancelledByUser
               Return EOpenResult.CancelledByUser
            Case Else
               Return EOpenResult.GeneralFailure
         End Select
      End If
   End Function

End Module
End Namespace
