' Formatters that move cell values between stored objects, edit-control values and display text,
' for integers, integers used as booleans, booleans and a fixed label. The integer and boolean
' classes take a typed format string, strip its type part and keep the rest, and
' CFormatter_IntBool also builds a CBoolFormat from it. Editing runs GetEmptyEditControl to make a
' control, GetEditValueFromObject to fill it and GetObjectFromEditValue_fe to turn the edited
' value back into the stored object. CompareObjects orders stored values and DoIsSame matches
' them.
Imports IXTETO.UI_Format

Namespace general
    Friend Class CFormatter_Int
        Inherits CFormatter

        ''' <summary>
        ''' Format with its type part removed, as handed to the number box and to
        ''' Format_NumberToString.
        ''' </summary>
        Dim m_sFormat As String = ""
        ''' <summary>
        ''' Two integer formatters match when their stripped formats are equal; Nothing gives False,
        ''' and f must be a CFormatter_Int for the cast to succeed.
        ''' </summary>
        Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
            Return f IsNot Nothing AndAlso CType(f, CFormatter_Int).m_sFormat = m_sFormat
        End Function

        ''' <summary>
        ''' Both values go through CInt before comparing, so fractions are rounded first; for
        ''' example 7 and 3 give GreaterThan, and 2.4 and 2 give EqualTo.
        ''' </summary>
        Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
            If CInt(v1) > CInt(v2) Then
                Return ECompareResults.GreaterThan
            ElseIf CInt(v1) < CInt(v2) Then
                Return ECompareResults.LessThan
            Else
                Return ECompareResults.EqualTo
            End If
        End Function

        Public Sub New(ByVal sTypedFormat As String)
            MyBase.New()
            m_sFormat = FormatString_StripType(sTypedFormat)
        End Sub
        ''' <summary>
        ''' The number box edits a Double; a value that cannot be converted leaves the Integer 0
        ''' instead.
        ''' </summary>
        Friend Overrides Sub GetEditValueFromObject(ByVal iValue As Object, ByRef objectEditValue As Object)
            Try
                objectEditValue = CType(iValue, Double)
            Catch ex As Exception
                objectEditValue = 0
            End Try
        End Sub

        ''' <summary>
        ''' CInt rounds to the nearest integer with halves going to even, so 3.6 gives 4 and 2.5
        ''' gives 2. On a failed conversion SupplyDefault returns 0, and any other response raises
        ''' CException_FormatingError.
        ''' </summary>
        Friend Overrides Function GetObjectFromEditValue_fe(ByVal dblValue As Object, ByVal er As EErrorResponse) As Object
            Try
                Return CType(CInt(dblValue), Integer)
            Catch ex As Exception
                If er = EErrorResponse.SupplyDefault Then
                    Return 0
                End If
                Throw New CException_FormatingError(SafeExMsg(ex, "Internal Error."))
            End Try
        End Function

        ''' <summary>
        ''' A pair where either value cannot be converted to Integer counts as different rather than
        ''' raising.
        ''' </summary>
        Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
            Try
                Return CInt(v1) = CInt(v2)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The box is borderless, limited to integer input, and read-only only for AccessReadOnly.
        ''' </summary>
        Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As UI_General.IMyControl
            Dim tb As New UI_General.CNumberBox(m_sFormat, Windows.Forms.BorderStyle.None)
            tb.p_TextBoxMode = UI_General.ETextBoxMode.Int
            tb.p_ReadOnly = AccessMode = EAccessMode.AccessReadOnly

            tb.BackColor = Drawing.Color.Empty
            Return tb
        End Function
        ''' <summary>
        ''' Nothing is shown as a formatted 0, and the result is always OK.
        ''' </summary>
        Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
            If value Is Nothing Then
                value = 0
            End If
            sRet = UI_Format.Format_NumberToString(value, m_sFormat)
            Return ETryOpenResult.OK
        End Function

    End Class

    ''' <summary>
    ''' Stores a boolean as an Integer, -1 for true and 0 for false, and edits it through the true
    ''' and false strings of a bool format.
    ''' </summary>
    Friend Class CFormatter_IntBool
        Inherits CFormatter

        Protected m_sFormat As String = ""
        ''' <summary>
        ''' Built from m_sFormat by SetFormat, so edit text is parsed with the same true and false
        ''' strings that are displayed.
        ''' </summary>
        Protected m_BoolFormatter As UI_Format.CBoolFormat

        ''' <summary>
        ''' Compares only the stored formats; f must be a CFormatter_IntBool for the cast to
        ''' succeed.
        ''' </summary>
        Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
            Return CType(f, CFormatter_IntBool).m_sFormat = m_sFormat
        End Function

        ''' <summary>
        ''' An empty format falls back to the default Bool format, and the parser is rebuilt on each
        ''' call so that it and m_sFormat stay in step.
        ''' </summary>
        Private Sub SetFormat(ByVal sFormat As String)
            m_sFormat = sFormat
            If m_sFormat = "" Then
                m_sFormat = Format_GetDefaultFormatString(EFormatType.Bool)
            End If
            m_BoolFormatter = New UI_Format.CBoolFormat(m_sFormat)
        End Sub

        ''' <summary>
        ''' A new typed format is applied only when it names the Bool type; any other type leaves
        ''' the current format in place.
        ''' </summary>
        Public Overrides Sub Event_TypedFormatChanged()
            Dim eNew As EFormatType
            Dim sProposed As String = p_sTypedFormat
            Dim sStrippedFormat As String = ""
            eNew = FormatString_ToType(sProposed, sStrippedFormat)
            If eNew = EFormatType.Bool Then
                SetFormat(FormatString_StripType(p_sTypedFormat))
            End If
        End Sub

        Public Sub New(ByVal sTypedFormat As String)
            MyBase.New()
            SetFormat(FormatString_StripType(sTypedFormat))
        End Sub

        ''' <summary>
        ''' Nothing sorts below any value and two Nothing values are equal; otherwise the values
        ''' compare as integers, so -1 (true) sorts below 0 (false).
        ''' </summary>
        Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
            If v1 Is Nothing Then
                If v2 Is Nothing Then
                    Return ECompareResults.EqualTo
                End If
                Return ECompareResults.LessThan
            End If
            If v2 Is Nothing Then
                Return ECompareResults.GreaterThan
            End If

            If CInt(v1) = CInt(v2) Then
                Return ECompareResults.EqualTo
            End If
            If CInt(v1) > CInt(v2) Then
                Return ECompareResults.GreaterThan
            Else
                Return ECompareResults.LessThan
            End If
        End Function

        ''' <summary>
        ''' Read-write mode gets a drop-down-only combo box carrying the format with the Bool type
        ''' added back; any other mode gets the standard read-only label.
        ''' </summary>
        Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As UI_General.IMyControl

            If AccessMode = EAccessMode.AccessReadWrite Then
                Dim cb As New UI_General.CComboBox_Bool
                cb.Font = New System.Drawing.Font(cb.Font, FontStyle.Regular)
                cb.p_sTypedFormat = FormatString_AddType(m_sFormat, EFormatType.Bool)
                cb.DropDownStyle = ComboBoxStyle.DropDownList
                cb.CausesValidation = False
                cb.BackColor = Drawing.Color.Empty

                Return cb
            Else
                Dim l As WLabel = GetStandardReadonlyLabel()
                Return l
            End If
        End Function

        ''' <summary>
        ''' Only -1 maps to the true string: -1 shows as true, while 0, 1 or an unconvertible value
        ''' all show as false.
        ''' </summary>
        Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
            ' False converts to 0 here, so bValue is an Integer flag and not a Boolean.
            Dim bValue As Integer = False
            Try
                bValue = CType(value, Integer)
            Catch ex As Exception
                bValue = False
            End Try

            objectRet = Format_BoolToString(bValue = -1, m_sFormat)
        End Sub
        ''' <summary>
        ''' The error response is not consulted: text the parser reads as true gives -1, and other
        ''' text gives 0.
        ''' </summary>
        Friend Overrides Function GetObjectFromEditValue_fe(ByVal sValue As Object, ByVal er As EErrorResponse) As Object
            If m_BoolFormatter.StringToBoolean(sValue.ToString) Then
                Return CType(-1, Integer)
            Else
                Return CType(0, Integer)
            End If
        End Function

        ''' <summary>
        ''' Accepts only text equal to the true or false half of the format, so any other spelling
        ''' fails.
        ''' </summary>
        Friend Overrides Function IsEditValueOK(ByVal sText As Object, Optional ByRef sError As String = "") As Boolean
            Dim sTrueString As String = ""
            Dim sFalseString As String = ""
            BreakDownBoolFormat(m_sFormat, sTrueString, sFalseString)
            Return CStr(sText) = sTrueString Or CStr(sText) = sFalseString
        End Function

        Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
            Try
                Return CInt(v1) = CInt(v2)
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Keeps the format handling and edit controls of CFormatter_IntBool, but the stored value is a
    ''' Boolean rather than -1 or 0.
    ''' </summary>
    Friend Class CFormatter_Boolean
        Inherits CFormatter_IntBool
        Public Sub New(ByVal sTypedFormat As String)
            MyBase.New(sTypedFormat)
        End Sub
        ''' <summary>
        ''' True sorts above False, and every other pair is EqualTo.
        ''' </summary>
        Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
            If CBool(v1) And Not CBool(v2) Then
                Return ECompareResults.GreaterThan
            End If
            If Not CBool(v1) And CBool(v2) Then
                Return ECompareResults.LessThan
            End If
            Return ECompareResults.EqualTo
        End Function

        ''' <summary>
        ''' A value that cannot be converted to Boolean is shown with the false string.
        ''' </summary>
        Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
            Dim bValue As Boolean = False
            Try
                bValue = CType(value, Boolean)
            Catch ex As Exception
                bValue = False
            End Try

            objectRet = Format_BoolToString(bValue, m_sFormat)
        End Sub

        ''' <summary>
        ''' Parsing goes through Format_StringToBool_fe, which, unlike the base class, receives the
        ''' error response.
        ''' </summary>
        Friend Overrides Function GetObjectFromEditValue_fe(ByVal sValue As Object, ByVal er As EErrorResponse) As Object
            Return Format_StringToBool_fe(CStr(sValue), m_sFormat, er)
        End Function
        Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
            Try
                Return CBool(v1) = CBool(v2)
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Shows the same text for every value, with the control width taken from the text length.
    ''' </summary>
    Friend Class CFormatter_FixedString
        Inherits CFormatter_str
        Private m_sText As String 'The text to display.
        Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
            Return CType(f, CFormatter_FixedString).m_sText = m_sText
        End Function
        ''' <summary>
        ''' sText must not be Nothing, since its Length sizes the single-line control.
        ''' </summary>
        Public Sub New(ByVal sText As String)
            MyBase.New(ETextControlSize.SingleLine, "", sText.Length)
            m_sText = sText
        End Sub

        Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
            sRet = m_sText
            Return ETryOpenResult.OK
        End Function

    End Class
End Namespace
