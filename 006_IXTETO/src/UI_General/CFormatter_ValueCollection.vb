' Renders a ZValues collection as text and judges two collections the same by their size.
Namespace UI_General
   Friend Class CFormatter_ValueCollection
      Inherits general.CFormatter
      Public Sub New()
         MyBase.New()
      End Sub
      Friend Overrides Function GetRenderableData_try(ByVal value As Object, ByVal env As calc.IEnv, ByRef objectRet As Object) As general.ETryOpenResult
         Dim vs As calc.ZValues
         vs = value
         objectRet = IXTETO.UI_Format.modFormat.Format_ZValuesToString(vs)
         Return general.ETryOpenResult.OK
      End Function

      Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
         ' Nothing on either side, even on both, gives False; otherwise only the counts are
         ' compared, so two collections of three different values each count as the same.
         If v1 Is Nothing Then Return False
         If v2 Is Nothing Then Return False
         Return CType(v1, calc.ZValues).Count = CType(v2, calc.ZValues).Count
      End Function
   End Class
End Namespace
