' Formats TimeSpan values as duration text and parses such text back. SetFormat stores the format
' string and builds a CDurationFormat from it. The constructor and Event_TypedFormatChanged both
' go through SetFormat, so the two fields stay in step. Output uses the CDurationFormat object,
' while parsing passes the raw format string to modFormat.Format_StringToDuration_fe.
Imports IXTETO.general


Namespace UI_Format
Friend Class CFormatter_Duration
    Inherits CFormatter
    Private m_sFormat As String = ""
    Private m_DurationFormat As CDurationFormat

    ''' <summary>
    ''' Change the format through this method rather than assigning m_sFormat alone, because
    ''' GetEditValueFromObject reads m_DurationFormat and would otherwise use a stale format.
    ''' </summary>
    Public Sub SetFormat(ByVal sformat As String)
        m_sFormat = sformat
        m_DurationFormat = New CDurationFormat(m_sFormat)
    End Sub

    Public Overrides Sub Event_TypedFormatChanged()
        MyBase.Event_TypedFormatChanged()
        ' Only a typed format that classifies as Duration replaces the current format; any other
        ' type leaves both fields unchanged.
        If modFormat.FormatString_ToType(p_sTypedFormat, "") = EFormatType.Duration Then
            SetFormat(modFormat.FormatString_StripType(p_sTypedFormat))
        End If
    End Sub

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IXTETO.UI_General.IMyControl
        Return MyBase.Default_GetEmptyEditControl(AccessMode, CFormatter.EMultiline.No)
    End Function

    Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
        ' The direct cast throws when f is not a CFormatter_Duration; otherwise the two formatters
        ' match on equal format strings.
        Return CType(f, CFormatter_Duration).m_sFormat = m_sFormat
    End Function

    Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
        Dim d1 As System.TimeSpan = CType(v1, System.TimeSpan)
        Dim d2 As System.TimeSpan = CType(v2, System.TimeSpan)
        ' TimeSpan.Compare yields only -1, 0 or 1, so one case always returns; for example, 1
        ' minute against 90 seconds gives -1 and LessThan.
        Select Case System.TimeSpan.Compare(d1, d2)
            Case -1
                Return ECompareResults.LessThan
            Case 0
                Return ECompareResults.EqualTo
            Case +1
                Return ECompareResults.GreaterThan
        End Select
    End Function

    Public Sub New(ByVal sTypedFormat As String)
        MyBase.New()
        SetFormat(modFormat.FormatString_StripType(sTypedFormat))
    End Sub

    Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
        Dim ts As System.TimeSpan = System.TimeSpan.Zero
        ' Nothing, or a value whose runtime type is not exactly TimeSpan, is shown as
        ' TimeSpan.Zero rather than raising an error.
        If value IsNot Nothing Then
            If value.GetType Is GetType(System.TimeSpan) Then
                ts = CType(value, System.TimeSpan)
            End If
        End If
        objectRet = m_DurationFormat.MakeFormattedString(ts)
    End Sub

    Friend Overrides Function GetObjectFromEditValue_fe(ByVal sValue As Object, ByVal er As EErrorResponse) As Object
        ' Unlike the date formatter there is no blank-text shortcut here, so empty text goes
        ' straight to the parser together with er.
        Return modFormat.Format_StringToDuration_fe(CStr(sValue), m_sFormat, er)
    End Function

    Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
        ' A value that is not a TimeSpan makes the cast throw, which is caught and reported as not
        ' the same.
        Try
            Dim d1 As System.TimeSpan = CType(v1, System.TimeSpan)
            Dim d2 As System.TimeSpan = CType(v2, System.TimeSpan)
            Return System.TimeSpan.Compare(d1, d2) = 0
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
