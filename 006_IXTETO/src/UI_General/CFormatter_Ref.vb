' Formats references to stored objects, refusing any string-to-reference conversion and ordering
' references through the objects' own CompareTo.
Option Strict Off
Option Explicit On
Imports IXTETO.general
Imports IXTETO.Store

Namespace UI_General
   Friend Class CFormatter_Ref
      Inherits IXTETO.UI_Ref.CFormatter_R


      Protected m_store As IXTETO.Store.CStore

      Public Sub New(ByVal store As CStore)
         MyBase.New()
         m_store = store
      End Sub
      Friend Overrides Function GetObjectFromStringValue(ByVal value As String, ByRef sError As String) As Object
         ' Always fails with this message and returns Nothing.
         sError = "It is not possible to cast a string to a reference."
         Return Nothing
      End Function

      Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
         Dim v1a As calc.IObj
         ' Nothing sorts before any reference, and two Nothings are equal.
         If v1 Is Nothing Then
            If v2 Is Nothing Then
               Return ECompareResults.EqualTo
            Else
               Return ECompareResults.LessThan
            End If
         ElseIf v2 Is Nothing Then
            Return ECompareResults.GreaterThan
         End If
         v1a = v1
         ' Only CompareTo results of -1, 0 and 1 are mapped to compare results.
         Select Case v1a.CompareTo(v2)
            Case -1
               Return ECompareResults.LessThan
            Case 0
               Return ECompareResults.EqualTo
            Case 1
               Return ECompareResults.GreaterThan
         End Select
      End Function

      Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
         ' Sameness is object identity.
         Return v1 Is v2
      End Function
   End Class
End Namespace
