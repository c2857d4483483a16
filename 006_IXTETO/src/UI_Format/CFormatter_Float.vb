' Handles floating-point values, keeping the edit value as a Double. Editing happens in a
' CNumberBox set to Float mode and given the stored format, and display text comes from
' Format_NumberToString. The format string comes from the constructor and is replaced by
' Event_TypedFormatChanged only when the new typed format classifies as Number.
Imports IXTETO.general

Namespace UI_Format
Friend Class CFormatter_Float
    Inherits CFormatter
    Private m_sFormat As String = ""

    ''' <summary>
    ''' Unlike the date and duration formatters, the edit value stays a Double rather than formatted
    ''' text; anything CDbl cannot convert becomes 0.
    ''' </summary>
    Friend Overrides Sub GetEditValueFromObject(ByVal iValue As Object, ByRef objectEditValue As Object)
        Try
            objectEditValue = CDbl(iValue)
        Catch ex As Exception
            objectEditValue = 0
        End Try
    End Sub

    Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
        ' The direct cast throws when f is not a CFormatter_Float; otherwise the two formatters
        ' match on equal format strings.
        Return CType(f, CFormatter_Float).m_sFormat = m_sFormat
    End Function

    Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
        ' The conversions are unguarded, so a non-numeric argument throws here, whereas DoIsSame
        ' catches the same failure.
        If CDbl(v1) > CDbl(v2) Then
            Return ECompareResults.GreaterThan
        ElseIf CDbl(v1) < CDbl(v2) Then
            Return ECompareResults.LessThan
        Else
            Return ECompareResults.EqualTo
        End If
    End Function

    Public Overrides Sub Event_TypedFormatChanged()
        MyBase.Event_TypedFormatChanged()
        If modFormat.FormatString_ToType(p_sTypedFormat, "") = EFormatType.Number Then
            m_sFormat = modFormat.FormatString_StripType(p_sTypedFormat)
        End If
    End Sub

    Public Sub New(ByVal sTypedFormat As String)
        MyBase.New()
        m_sFormat = modFormat.FormatString_StripType(sTypedFormat)
    End Sub

    Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
        Try
            Return CDbl(v1) = CDbl(v2)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IXTETO.UI_General.IMyControl
        ' The number box receives the format string directly and no border, and only
        ' AccessReadOnly makes it read-only.
        Dim ctlTextBox As New IXTETO.UI_General.CNumberBox(m_sFormat, System.Windows.Forms.BorderStyle.None)
        ctlTextBox.p_TextBoxMode = IXTETO.UI_General.ETextBoxMode.Float
        ctlTextBox.p_ReadOnly = (AccessMode = EAccessMode.AccessReadOnly)
        ' Color.Empty leaves the back colour unset, so the control takes it from its parent.
        ctlTextBox.BackColor = Color.Empty
        Return ctlTextBox
    End Function

    Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
        ' Nothing is shown as formatted zero; other values CDbl rejects throw, so OK is returned
        ' only after formatting succeeds.
        If value Is Nothing Then value = 0
        sRet = Format_NumberToString(CDbl(value), m_sFormat)
        Return ETryOpenResult.OK
    End Function
End Class
End Namespace
