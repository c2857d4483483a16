' Formats Date values for editing and display, keeping one format string per instance. The
' constructor sets that format from the typed format it receives, and Event_TypedFormatChanged
' replaces it only when the new typed format still classifies as DateTime. GetEditValueFromObject
' turns a value into text through modFormat.Format_DateTimeToString. GetObjectFromEditValue_fe
' parses text back through modFormat.Format_StringToDateTime_fe, and blank text is accepted and
' mapped to one fixed date.
Imports IXTETO.general

Namespace UI_Format
Friend Class CFormatterDate
    Inherits CFormatter
    Private m_sFormat As String = ""

    Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
        ' Casts f directly, so passing a formatter of another class throws rather than returning
        ' False; two date formatters match when their stored format strings are equal.
        Return CType(f, CFormatterDate).m_sFormat = m_sFormat
    End Function

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IXTETO.UI_General.IMyControl
        Return MyBase.Default_GetEmptyEditControl(AccessMode, CFormatter.EMultiline.No)
    End Function

    Public Sub New(ByVal sTypedFormat As String)
        MyBase.New()
        m_sFormat = modFormat.FormatString_StripType(sTypedFormat)
    End Sub

    Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
        ' Both arguments go through CDate without a guard, so a value that cannot convert throws
        ' here; two equal dates fall through to EqualTo.
        If CDate(v1) > CDate(v2) Then
            Return ECompareResults.GreaterThan
        ElseIf CDate(v1) < CDate(v2) Then
            Return ECompareResults.LessThan
        Else
            Return ECompareResults.EqualTo
        End If
    End Function

    Public Overrides Sub Event_TypedFormatChanged()
        MyBase.Event_TypedFormatChanged()
        ' A typed format of another type is ignored, so m_sFormat keeps the last date format.
        If modFormat.FormatString_ToType(p_sTypedFormat, "") = EFormatType.DateTime Then
            m_sFormat = modFormat.FormatString_StripType(p_sTypedFormat)
        End If
    End Sub

    Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
        If value Is Nothing Then
            objectRet = ""
            Return
        End If

        ' A value that cannot be cast to Date is not an error: d falls back to the default Date,
        ' and that default is formatted.
        Dim d As Date = Nothing
        Try
            d = CType(value, Date)
        Catch ex As Exception
            d = Nothing
        End Try

        objectRet = modFormat.Format_DateTimeToString(d, m_sFormat)
    End Sub

    Friend Overrides Function GetObjectFromEditValue_fe(ByVal sValue As Object, ByVal er As EErrorResponse) As Object
        ' Nothing and whitespace-only text both return the same fixed date without calling the
        ' parser, matching IsEditValueOK's acceptance of blank text.
        If (sValue Is Nothing) Then
            Return CDate("#0:0:0#")
        End If
        If (CStr(sValue).Trim = "") Then
            Return CDate("#0:0:0#")
        End If

        Return modFormat.Format_StringToDateTime_fe(CStr(sValue), m_sFormat, er)
    End Function

    Friend Overrides Function IsEditValueOK(ByVal sText As Object, Optional ByRef sError As String = "") As Boolean
        ' Blank text passes before the base check runs, because GetObjectFromEditValue_fe maps it
        ' to a fixed date.
        If CStr(sText).Trim = "" Then Return True
        Return MyBase.IsEditValueOK(sText, sError)
    End Function

    Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
        ' Unlike CompareObjects, conversion failures are caught here and reported as not the same.
        Try
            Return CDate(v1) = CDate(v2)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
