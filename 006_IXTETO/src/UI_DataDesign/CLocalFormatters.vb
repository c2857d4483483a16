' Supplies two formatters for the data-design UI: one shows EFieldDataType values under fixed
' labels, the other shows element types by name while storing their uid. The element-type
' formatter keeps the data dictionary it was built with and uses it in both directions. A stored
' uid becomes a name for editing, and an edited name becomes a uid again.
Option Strict On
Option Explicit On
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.UI_General
Namespace UI_DataDesign

Friend Class CFormatterEnum_EFieldDataType
  Inherits CFormatter_Enum
  Sub New(ByVal dd As CDataDictionary)
    ' Two labels differ from their member names: "String" maps to AnsiString and "Date" maps to
    ' CalendarDate.
    Dim enumtypedefElementTypes As New CEnumTypeDef("EFieldDataType")
    enumtypedefElementTypes.AddVal("Float", EFieldDataType.Float, "")
    enumtypedefElementTypes.AddVal("Integer", EFieldDataType.Integer, "")
    enumtypedefElementTypes.AddVal("String", EFieldDataType.AnsiString, "")
    enumtypedefElementTypes.AddVal("Date", EFieldDataType.CalendarDate, "")
    enumtypedefElementTypes.AddVal("Flag", EFieldDataType.Flag, "")
    enumtypedefElementTypes.AddVal("Enumeration", EFieldDataType.Enumeration, "")
    enumtypedefElementTypes.AddVal("Sublist", EFieldDataType.Sublist, "")
    enumtypedefElementTypes.AddVal("Contained", EFieldDataType.Contained, "")
    enumtypedefElementTypes.AddVal("Reference", EFieldDataType.Reference, "")
    enumtypedefElementTypes.AddVal("Duration", EFieldDataType.Duration, "")
    MyBase.SetEnumType(enumtypedefElementTypes)
  End Sub
End Class

Friend Class CFormatter_StringList_ElementTypes
  Inherits CFormatter_StrList
  Private m_dd As CDataDictionary
  Sub New(ByVal dd As CDataDictionary)
    m_dd = dd

    Dim etype As CElementType
    ' List order follows the enumeration of m_zTypes and is not sorted.
    Dim idict As IDictionaryEnumerator = dd.m_zTypes.GetEnumerator
    Do While idict.MoveNext
      etype = CType(idict.Current, CElementType)
      Me.AddValue(etype.m_sName)
    Loop
  End Sub
  Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
    Dim s As Long = 0
    ' Any value that cannot convert to Long falls back to uid 0; for example "12" gives 12 and
    ' "abc" gives 0.
    Try
      s = CLng(value)
    Catch ex As Exception
      s = 0
    End Try
    objectRet = m_dd.GetElementType(s).m_sName
  End Sub
  Friend Overrides Function GetObjectFromEditValue_fe(ByVal value As Object, ByVal er As EErrorResponse) As Object
    Dim etype As CElementType = m_dd.GetElementType(CStr(value))
    If etype Is Nothing And er = EErrorResponse.ThrowError Then
      Throw New CException_FormatingError("Type not found.")
    End If
    If etype Is Nothing Then Return Nothing
    Return etype.m_uid
  End Function
End Class
End Namespace
