' Renders a ZObj list as text for display, and treats two lists as the same by their referenced
' object uid and count.
Namespace UI_General
   Friend Class CFormatter_ObjList
      Inherits general.CFormatter
      Public Sub New(ByVal sTypedFormat As String)
         p_sTypedFormat = sTypedFormat
      End Sub
      Friend Overrides Function GetRenderableData_try(ByVal value As Object, ByVal env As calc.IEnv, ByRef objectRet As Object) As general.ETryOpenResult
         Dim eleObjList As calc.ZObj
         eleObjList = value
         objectRet = IXTETO.UI_Format.modFormat.Format_ZObjsToString(eleObjList, env)
         Return general.ETryOpenResult.OK
      End Function

      Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
         Dim v1a, v2a As calc.ZObj
         Try
            v1a = v1
            v2a = v2
            ' Only the uid and the length are compared, so lists with the same uid and count but
            ' different members count as the same; a failed cast or Nothing gives False.
            Return v1a.p_uidRefObj = v2a.p_uidRefObj And v1a.Count = v2a.Count
         Catch ex As Exception
            Return False
         End Try
      End Function
   End Class
End Namespace
