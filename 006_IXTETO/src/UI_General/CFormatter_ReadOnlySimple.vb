' Shows a value as read-only text, choosing the text by the runtime type name of the value.
' Numbers, dates and strings use ToString, and booleans become TRUE or FALSE. Enum values are
' shown by name when an environment is available to look up their type.
Option Strict Off
Option Explicit On
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Store

Namespace UI_General

   Friend Class CFormatter_ReadOnlySimple
      Inherits CFormatter
      Private m_env As IEnv
      Private m_sNumberFormat As String

      Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
         ' Formatters count as alike when their number format strings match; the environment is
         ' not compared.
         Return CType(f, CFormatter_ReadOnlySimple).m_sNumberFormat = m_sNumberFormat
      End Function
      Public Sub New(ByVal env As IEnv, ByVal sNumberFormat As String)
         m_sNumberFormat = sNumberFormat
         m_env = env
      End Sub

      Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
         Dim sReturn As String

         sReturn = ""
         ' Nothing yields an empty string.
         If value IsNot Nothing Then
            With value.GetType.Name
               If .CompareTo(general.modGeneral.k_sType_Double) = 0 OrElse .CompareTo(general.modGeneral.k_sType_Int32) = 0 Then
                  sReturn = value.ToString
               ElseIf .CompareTo(general.modGeneral.k_sType_Boolean) = 0 Then
                  If value Then
                     sReturn = "TRUE"
                  Else
                     sReturn = "FALSE"
                  End If
               ElseIf .CompareTo(general.modGeneral.k_sType_Date) = 0 Then
                  sReturn = value.ToString
               ElseIf .CompareTo(general.modGeneral.k_sType_Enum) = 0 Then
                  Dim coa As CEnum
                  Dim enm As Element.CEnumType

                  coa = value
                  If m_env IsNot Nothing Then
                     ' The enum value's uid selects its type in the environment, and that type's
                     ' name for the integer is shown; without an environment the bare integer is
                     ' shown instead, such as 2.
                     enm = m_env.p_EnumType(coa.m_uidEnum)
                     sReturn = enm.p_sEnum(coa.m_nValue)
                  Else
                     sReturn = coa.m_nValue.ToString
                  End If
               ElseIf .CompareTo(general.modGeneral.k_sType_String) = 0 Then
                  sReturn = value.ToString

               Else
                  ' Any other type is reported by its type name, so the reader sees which type has
                  ' no rendering.
                  sReturn = "Can not show '" & value.GetType.Name & "'"
               End If
            End With
         End If
         sRet = sReturn
      End Function

   End Class

End Namespace
