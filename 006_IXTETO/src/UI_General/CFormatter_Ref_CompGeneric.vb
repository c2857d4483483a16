' Formats composite references, optionally tied to an element type, and offers neither string
' conversion nor a real ordering.
Namespace UI_General
   Class CFormatter_Ref_CompGeneric
      Inherits IXTETO.UI_Ref.CFormatter_R

      Dim m_store As IXTETO.Store.CStore
      Private m_etRef As Element.CElementType

      Friend Overrides Function GetObjectFromStringValue(ByVal value As String, ByRef sError As String) As Object
         sError = "It is not possible to cast a string to a composite reference."
         Return Nothing
      End Function
      Public Sub New(ByVal store As IXTETO.Store.CStore)
         m_store = store
      End Sub
      Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal etRef As Element.CElementType)
         ' Chains to the store-only constructor, then records the element type.
         Me.New(store)
         m_etRef = etRef
      End Sub
      Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As IXTETO.general.ECompareResults
         ' No order is defined: identical objects are EqualTo and every other pair is LessThan,
         ' whichever argument comes first.
         If v1 Is v2 Then
            Return general.ECompareResults.EqualTo
         Else
            Return general.ECompareResults.LessThan
         End If
      End Function
      Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
         Return v1 Is v2
      End Function

   End Class
End Namespace
