' Formats enumeration values held as plain integers against a CEnumTypeDef, and supplies a list
' item that carries its own tooltip. The formatter shows an integer as the matching value name,
' parses a name back to its integer, and orders and matches values numerically. Built with no
' argument, it starts from an empty definition in manual mode, and values are then added one at a
' time through AddValue; built with a definition, it uses that one.
Option Strict Off
Option Explicit On
Imports IXTETO.general
Imports IXTETO.calc

Namespace Store

   ''' <summary>
   ''' List entry whose ToString gives the shown text, while the tooltip title and body are returned
   ''' through IToolTipProvider.
   ''' </summary>
   Friend Class CToolTipItem
      Implements IToolTipProvider

      Friend m_sText As String = ""
      Friend m_sToolTip As String = ""
      Friend m_sToolTipTitle As String = ""

      Public Overrides Function ToString() As String
         Return m_sText
      End Function

      Public ReadOnly Property p_ToolTop() As CToolTipDesc Implements IToolTipProvider.p_ToolTop
         Get
            ' A new description is built on each read, so changes to the fields show up on the
            ' next read.
            Return New CToolTipDesc(m_sToolTipTitle, m_sToolTip)
         End Get
      End Property

      Public Sub New(ByVal sText As String, ByVal sToolTipTitle As String, ByVal sToolTip As String)
         MyBase.New()
         m_sText = sText
         m_sToolTip = sToolTip
         m_sToolTipTitle = sToolTipTitle
      End Sub
   End Class

   Friend Class CFormatter_Enum
      Inherits CFormatter_en


      Private m_ent As IXTETO.calc.CEnumTypeDef
      Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
         Return CType(f, CFormatter_Enum).m_ent Is m_ent
      End Function

      ''' <summary>
      ''' Appends a name to the held definition, but only for a formatter built through the
      ''' parameterless constructor; otherwise the call does nothing beyond the assert.
      ''' </summary>
      Friend Sub AddValue(ByVal sVAl As String, Optional ByVal iVal As Integer = -9999)
         gAssert(Me.m_bManual, "")
         If m_bManual Then
            m_ent.AddVal(sVAl, iVal, "")
         End If
      End Sub

      Public Overrides ReadOnly Property p_ent() As calc.CEnumTypeDef
         Get
            Return m_ent
         End Get
      End Property

      Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
         If CInt(v1) > CInt(v2) Then
            Return ECompareResults.GreaterThan
         ElseIf CInt(v1) < CInt(v2) Then
            Return ECompareResults.LessThan
         Else
            Return ECompareResults.EqualTo
         End If
      End Function

      Public Sub New()
         m_bManual = True
         m_ent = New IXTETO.calc.CEnumTypeDef
      End Sub
      Public Sub New(ByVal ent As calc.CEnumTypeDef)
         SetEnumType(ent)
      End Sub
      Friend Sub SetEnumType(ByVal entf As calc.CEnumTypeDef)
         m_ent = entf
      End Sub
      Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
         Dim iVal As Integer
         Dim evv As calc.CEnumVal

         iVal = 0
         Try
            ' A value that cannot convert to Integer is read as 0; an integer with no matching
            ' entry shows as an empty string.
            iVal = value
         Catch ex As Exception
            iVal = 0
         End Try
         evv = m_ent.p_Val(iVal)
         If evv Is Nothing Then
            objectRet = ""
         Else
            objectRet = evv.m_sName
         End If
      End Sub
      Friend Overrides Function GetObjectFromEditValue_fe(ByVal sValue As Object, ByVal er As EErrorResponse) As Object
         Dim s As String
         Dim ex As Exception

         gAssert(m_ent IsNot Nothing, "")
         gAssert(sValue IsNot Nothing, "")
         s = sValue.ToString
         Try
            ' Unknown names fail in the lookup; with any error response other than ThrowError the
            ' result is 0.
            Return m_ent.p_iVal(s)
         Catch ex
            If er = EErrorResponse.ThrowError Then
               Throw New CException_FormatingError("Enum value not found.")
            Else
               Return 0
            End If
         End Try
      End Function

      Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
         Try
            ' Values match when both convert to the same integer, so 3 and "3" match; a failed
            ' conversion means no match.
            Return CInt(v1) = CInt(v2)
         Catch ex As Exception
            Return False
         End Try
      End Function
   End Class

End Namespace
