' Formats values of one enumeration type that are stored as CEnum objects, each carrying an enum
' uid and an integer value. Edit text comes from looking the integer up as a name in the held
' CEnumType, and parsing looks a name up to get its integer. Comparison and sameness work on the
' integer, and sameness also requires the same enum uid.
Option Strict Off
Option Explicit On
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc

Namespace Store
   Friend Class CFormatter_CEnum
      Inherits CFormatter_en


      ''' <summary>
      ''' The enum type whose names this formatter shows; IsSameAs treats two formatters as alike
      ''' only when they hold this very instance.
      ''' </summary>
      Private m_ent As IXTETO.Element.CEnumType
      Public Overrides Function IsSameAs(ByVal f As general.CFormatter) As Boolean
         Return CType(f, CFormatter_CEnum).m_ent Is m_ent
      End Function

      Public Overrides ReadOnly Property p_ent() As calc.CEnumTypeDef
         Get
            Return m_ent
         End Get
      End Property

      ''' <summary>
      ''' Orders by the integer value alone, so value 2 sorts above value 1 whatever their names;
      ''' both arguments must be CEnum objects of the same enum, as the assert checks.
      ''' </summary>
      Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
         Dim v1a As CEnum
         Dim v2a As CEnum
         v1a = v1
         v2a = v2
         gAssert(v1a.m_uidEnum = v2a.m_uidEnum, "")
         If v1a.m_nValue > v2a.m_nValue Then
            Return ECompareResults.GreaterThan
         ElseIf v1a.m_nValue < v2a.m_nValue Then
            Return ECompareResults.LessThan
         Else
            Return ECompareResults.EqualTo
         End If
      End Function

      Public Sub New(ByVal ent As CEnumType)
         MyBase.New()
         m_ent = ent
      End Sub
      Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
         Dim coa As CEnum

         gAssert(m_ent IsNot Nothing, "")
         gAssert(value IsNot Nothing, "")
         If value Is Nothing Then
            objectRet = Nothing
         Else
            ' Only an exact CEnum type is mapped to a name; any other type, a subclass included,
            ' gives Nothing.
            If value.GetType Is GetType(calc.CEnum) Then
               coa = value
               objectRet = m_ent.p_sEnum(coa.m_nValue)
            Else
               objectRet = Nothing
            End If
         End If
      End Sub

      Friend Overrides Function GetObjectFromEditValue_fe(ByVal sValue As Object, ByVal er As EErrorResponse) As Object
         Dim coa As IXTETO.calc.CEnum
         Dim s As String
         Dim ex As Exception

         gAssert(m_ent IsNot Nothing, "")
         gAssert(sValue IsNot Nothing, "")
         s = sValue   'value is based on the EditString
         Try
            ' The enum type turns the name into its integer. A failed lookup lands in the Catch,
            ' where the caller's error response chooses between a formatting error and a value of
            ' 0 in the same enum.
            coa = New CEnum(m_ent.m_uid, m_ent.p_iVal(s))
            Return coa
         Catch ex
            If er = EErrorResponse.ThrowError Then
               Throw New CException_FormatingError(SafeExMsg(ex, "Internal Error."))
            Else
               coa = New calc.CEnum(m_ent.m_uid, 0)
               Return coa
            End If
         End Try
      End Function
      Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
         Try
            ' A match needs both the integer and the enum uid to agree; a failed cast or a Nothing
            ' argument gives False.
            Return CType(v1, calc.CEnum).m_nValue = CType(v2, calc.CEnum).m_nValue And CType(v1, calc.CEnum).m_uidEnum = CType(v2, calc.CEnum).m_uidEnum
         Catch ex As Exception
            Return False
         End Try
      End Function
   End Class
End Namespace
