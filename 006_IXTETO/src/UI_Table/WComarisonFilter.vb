' Builds a filter condition for one column from two text boxes and a set of radio buttons, and
' shows a readable name for it. The left side pairs a value with greater-than, greater-or-equal or
' not-equal; the right side pairs a value with equals, less-than or less-or-equal. Each value is
' parsed according to the column's data type into a term of the form "value op literal", and the
' two are joined with a logical AND when both are present. MakeTerm is the single routine behind
' validation, the term and name properties and the live label, and it rebuilds everything from the
' current control state on every call, so nothing is cached. The change handlers shown call
' MakeTerm again to refresh the label.
Imports IXTETO.calc

Namespace UI_Table
Partial Friend Class WComarisonFilter
    Inherits IXTETO.UI_Page.CMargined
    ''' <summary>
    ''' Runs the full term build only for its error text; an empty result means the inputs are
    ''' acceptable, which includes both boxes being empty.
    ''' </summary>
    Friend Function Vallidate() As String
        Dim sError As String = ""
        Dim sTermName As String = ""

        MakeTerm(sError, sTermName)

        Return sError
    End Function

#Region " General variables"
    ''' <summary>
    ''' Kept from the constructor; not read anywhere in this class.
    ''' </summary>
    Private m_store As IXTETO.Store.CStore
    ''' <summary>
    ''' Environment handed to every term constructor built here.
    ''' </summary>
    Private m_env As IXTETO.calc.IEnv
    ''' <summary>
    ''' Column data type; MakeTerm uses it to choose which parser turns the box text into a literal.
    ''' </summary>
    Private m_dt As IXTETO.calc.EDataType
    ''' <summary>
    ''' Format string passed to each parser.
    ''' </summary>
    Private m_sFormat As String = ""

    ''' <summary>
    ''' None marks a side with an empty text box. The left side only yields GreaterThan,
    ''' GreaterThanOrEqual or NotEqual, and the right side only Equals, LessThan or LessThanOrEqual.
    ''' </summary>
    Private Enum EComparisonOp
        None
        Equals
        GreaterThan
        GreaterThanOrEqual
        LessThan
        LessThanOrEqual
        NotEqual
    End Enum

#End Region

#Region "private methods to make terms from strings"
    ''' <summary>
    ''' Returns Nothing with no error when the side is unused. Otherwise the parsed date becomes the
    ''' right operand of a comparison whose left operand passes the tested value through. For
    ''' example, GreaterThan with a date gives "value &gt; date".
    ''' </summary>
    Private Function StringToImmidiateDateTerm(ByVal ComparisonOp As EComparisonOp, ByVal sText As String, ByRef sError As String) As IXTETO.calc.CTerm
        If ComparisonOp <> EComparisonOp.None AndAlso sText <> "" Then
            Dim d As Date
            Try
                d = IXTETO.UI_Format.modFormat.Format_StringToDateTime_fe(sText, m_sFormat, IXTETO.general.EErrorResponse.ThrowError)
            Catch ex As IXTETO.general.CException_FormatingError
                ' Only formatting errors are caught and turned into a message; any other exception
                ' reaches the caller.
                sError = IXTETO.general.modGeneral.SafeExMsg(ex, "Internal Error.")
            End Try
            ' The caller only calls this with an empty sError, so a non-empty one here means the
            ' parse just failed and no term is built.
            If sError = "" Then
                Return New IXTETO.calc.CTermCalc(m_env, New IXTETO.calc.CTermPassThru(m_env), ComparisonOpToMathsOp(ComparisonOp), New IXTETO.calc.CTermLiteral(m_env, d))
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern as the date version, but the text is parsed as a TimeSpan.
    ''' </summary>
    Private Function StringToImmidiateDurationTerm(ByVal ComparisonOp As EComparisonOp, ByVal sText As String, ByRef sError As String) As IXTETO.calc.CTerm
        If ComparisonOp <> EComparisonOp.None AndAlso sText <> "" Then
            Dim ts As System.TimeSpan
            Try
                ts = IXTETO.UI_Format.modFormat.Format_StringToDuration_fe(sText, m_sFormat, IXTETO.general.EErrorResponse.ThrowError)
            Catch ex As IXTETO.general.CException_FormatingError
                sError = IXTETO.general.modGeneral.SafeExMsg(ex, "Internal Error.")
            End Try
            If sError = "" Then
                Return New IXTETO.calc.CTermCalc(m_env, New IXTETO.calc.CTermPassThru(m_env), ComparisonOpToMathsOp(ComparisonOp), New IXTETO.calc.CTermLiteral(m_env, ts))
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern, with the text parsed as a Double; both Float and Int columns use it.
    ''' </summary>
    Private Function StringToImmidiateNumberTerm(ByVal ComparisonOp As EComparisonOp, ByVal sText As String, ByRef sError As String) As IXTETO.calc.CTerm
        If ComparisonOp <> EComparisonOp.None AndAlso sText <> "" Then
            Dim dbl As Double
            Try
                dbl = IXTETO.UI_Format.modFormat.Format_StringToNumber_fe(sText, m_sFormat, IXTETO.general.EErrorResponse.ThrowError)
            Catch ex As IXTETO.general.CException_FormatingError
                sError = IXTETO.general.modGeneral.SafeExMsg(ex, "Internal Error.")
            End Try
            If sError = "" Then
                Return New IXTETO.calc.CTermCalc(m_env, New IXTETO.calc.CTermPassThru(m_env), ComparisonOpToMathsOp(ComparisonOp), New IXTETO.calc.CTermLiteral(m_env, dbl))
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Strings need no parsing, so this never sets sError; the raw text becomes the literal.
    ''' </summary>
    Private Function StringToImmidiateStringTerm(ByVal ComparisonOp As EComparisonOp, ByVal sText As String, ByRef sError As String) As IXTETO.calc.CTerm
        If (sText <> "") AndAlso (ComparisonOp <> EComparisonOp.None) Then
            Return New IXTETO.calc.CTermCalc(m_env, New IXTETO.calc.CTermPassThru(m_env), ComparisonOpToMathsOp(ComparisonOp), New IXTETO.calc.CTermLiteral(m_env, sText))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the combined term, or Nothing when both sides are empty or an error occurs. sError
    ''' receives the first problem and sTermName the display text, which is "Error" on failure.
    ''' </summary>
    Private Function MakeTerm(ByRef sError As String, ByRef sTermName As String) As IXTETO.calc.CTerm
        ' Equals is only allowed on its own, with the left box empty.
        If p_ComparisonOpSecondary = EComparisonOp.Equals And p_ComparisonOpPrimary <> EComparisonOp.None Then
            sError = "Can not combine the 'equals' operator with another operator."
        End If

        ' If the left side is not-equal and the right side is equals, both checks match and this
        ' message replaces the previous one.
        If p_ComparisonOpPrimary = EComparisonOp.NotEqual And p_ComparisonOpSecondary <> EComparisonOp.None Then
            sError = "Can not combine the 'not equals' operator with another operator."
        End If

        Dim GrTerm As IXTETO.calc.CTerm
        Dim LsTerm As IXTETO.calc.CTerm
        Dim term As IXTETO.calc.CTerm
        Dim sPrimary As String
        Dim sSecondary As String

        If sError = "" Then
            ' A data type not listed here leaves both terms Nothing, so the result is Nothing with
            ' no error.
            Select Case m_dt
                Case calc.EDataType.D8
                    GrTerm = StringToImmidiateDateTerm(p_ComparisonOpPrimary, c_tbValuePrimary.Text, sError)
                    ' The right side is parsed only if the left side succeeded, so sError always
                    ' reports the left side's failure first.
                    If sError = "" Then
                        LsTerm = StringToImmidiateDateTerm(p_ComparisonOpSecondary, c_tbValueSecondary.Text, sError)
                    End If
                Case calc.EDataType.Duration
                    GrTerm = StringToImmidiateDurationTerm(p_ComparisonOpPrimary, c_tbValuePrimary.Text, sError)
                    If sError = "" Then
                        LsTerm = StringToImmidiateDurationTerm(p_ComparisonOpSecondary, c_tbValueSecondary.Text, sError)
                    End If
                Case calc.EDataType.Float, calc.EDataType.Int
                    GrTerm = StringToImmidiateNumberTerm(p_ComparisonOpPrimary, c_tbValuePrimary.Text, sError)
                    If sError = "" Then
                        LsTerm = StringToImmidiateNumberTerm(p_ComparisonOpSecondary, c_tbValueSecondary.Text, sError)
                    End If
                Case calc.EDataType.Str
                    GrTerm = StringToImmidiateStringTerm(p_ComparisonOpPrimary, c_tbValuePrimary.Text, sError)
                    If sError = "" Then
                        LsTerm = StringToImmidiateStringTerm(p_ComparisonOpSecondary, c_tbValueSecondary.Text, sError)
                    End If
            End Select
        End If

        ' Example: left ">=" with 10 and right "<" with 20 gives (value >= 10) AND (value < 20).
        ' If only one side is set, that side's term is returned alone.
        If sError = "" Then
            If Not (GrTerm Is Nothing) Then
                If LsTerm Is Nothing Then
                    term = GrTerm
                Else
                    term = New IXTETO.calc.CTermCalc(m_env, GrTerm, calc.EMathsOp.LogicalAnd, LsTerm)
                End If
            ElseIf Not (LsTerm Is Nothing) Then
                term = LsTerm
            End If

            ' When both sides are set, the left side cannot be NotEqual here, since that case
            ' already failed above. The name is written as a range with the left operator
            ' reversed: left >= 10 and right < 20 gives "10 <= x < 20".
            If p_ComparisonOpPrimary <> EComparisonOp.None And p_ComparisonOpSecondary <> EComparisonOp.None Then
                sTermName = c_tbValuePrimary.Text & " " & ComparisonGrOpToReverseString(p_ComparisonOpPrimary) & " x " & ComparisonOpToString(p_ComparisonOpSecondary) & " " & c_tbValueSecondary.Text
            Else
                ' With one side set, the name is the operator followed directly by the value, with
                ' no space, as in ">=10".
                sPrimary = ""
                If p_ComparisonOpPrimary <> EComparisonOp.None Then
                    sPrimary = ComparisonOpToString(p_ComparisonOpPrimary) & c_tbValuePrimary.Text
                End If
                sSecondary = ""
                If p_ComparisonOpSecondary <> EComparisonOp.None Then
                    sSecondary = ComparisonOpToString(p_ComparisonOpSecondary) & c_tbValueSecondary.Text
                End If
                If sPrimary <> "" Then
                    If sSecondary = "" Then
                        sTermName = sPrimary
                    Else
                        sTermName = sPrimary & " AND " & sSecondary
                    End If
                Else
                    sTermName = sSecondary
                End If
            End If
        End If

        ' Any error replaces the name, even a partial one built before the failure.
        If sError <> "" Then
            sTermName = "Error"
        End If

        Return term
    End Function

    ''' <summary>
    ''' Turns a left-side operator around so its value can be written to the left of x; any operator
    ''' other than the two greater-than forms gives an empty string.
    ''' </summary>
    Private Function ComparisonGrOpToReverseString(ByVal ComparisonOp As EComparisonOp) As String
        Select Case ComparisonOp
            Case EComparisonOp.GreaterThan
                Return "<"
            Case EComparisonOp.GreaterThanOrEqual
                Return "<="
            Case Else
                Return ""
        End Select
    End Function

    Private Function ComparisonOpToString(ByVal ComparisonOp As EComparisonOp) As String
        Select Case ComparisonOp
            Case EComparisonOp.Equals
                Return "="
            Case EComparisonOp.GreaterThan
                Return ">"
            Case EComparisonOp.GreaterThanOrEqual
                Return ">="
            Case EComparisonOp.LessThan
                Return "<"
            Case EComparisonOp.LessThanOrEqual
                Return "<="
            Case EComparisonOp.NotEqual
                Return "<>"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Callers check for None before they get here, so the exception is only a guard.
    ''' </summary>
    Private Function ComparisonOpToMathsOp(ByVal ComparisonOp As EComparisonOp) As IXTETO.calc.EMathsOp
        Select Case ComparisonOp
            Case EComparisonOp.Equals
                Return calc.EMathsOp.Equal
            Case EComparisonOp.GreaterThan
                Return calc.EMathsOp.GrThan
            Case EComparisonOp.GreaterThanOrEqual
                Return calc.EMathsOp.GrEquThan
            Case EComparisonOp.LessThan
                Return calc.EMathsOp.LssThan
            Case EComparisonOp.LessThanOrEqual
                Return calc.EMathsOp.LssEquThan
            Case EComparisonOp.NotEqual
                Return calc.EMathsOp.NotEqual
            Case EComparisonOp.None
                Throw New System.Exception("Can not convert comparison Op - none to a mathematical Op")
        End Select
    End Function
#End Region

#Region "public properties"

    ''' <summary>
    ''' Rebuilds the term just to get its name; errors are discarded, so a failed build reads as
    ''' "Error".
    ''' </summary>
    Public ReadOnly Property p_sTermName() As String
        Get
            Dim sTermName As String = ""
            Dim sError As String = ""
            MakeTerm(sError, sTermName)
            Return sTermName
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds on each read and discards errors, so invalid input yields Nothing; run Vallidate
    ''' first to get the reason.
    ''' </summary>
    Public ReadOnly Property p_termComparison() As IXTETO.calc.CTerm
        Get
            Dim sError As String = ""
            Dim sTermName As String = ""
            Return MakeTerm(sError, sTermName)
        End Get
    End Property
#End Region

#Region "constructors"
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As IXTETO.calc.IEnv, ByVal dt As IXTETO.calc.EDataType)
        ' Chained so the form's controls exist before the fields are assigned.
        Me.New()

        m_store = store
        m_dt = dt
        m_env = env
    End Sub
#End Region

#Region "private properties"

    ''' <summary>
    ''' An empty box means the side is unused, whatever radio button is selected. With no Gr or
    ''' NotEqual button checked, GreaterThanOrEqual is the fallback, which covers the GrEqu button.
    ''' </summary>
    Private ReadOnly Property p_ComparisonOpPrimary() As EComparisonOp
        Get
            If c_tbValuePrimary.Text = "" Then
                Return EComparisonOp.None
            Else
                If c_rbLeft_Gr.Checked Then
                    Return EComparisonOp.GreaterThan
                Else
                    If c_rbLeft_NotEqual.Checked Then
                        Return EComparisonOp.NotEqual
                    Else
                        Return EComparisonOp.GreaterThanOrEqual
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule for the right side: an empty box gives None, and with neither Equ nor Less checked
    ''' the result falls back to LessThanOrEqual.
    ''' </summary>
    Private ReadOnly Property p_ComparisonOpSecondary() As EComparisonOp
        Get
            If c_tbValueSecondary.Text = "" Then
                Return EComparisonOp.None
            Else
                If c_rbRight_Equ.Checked Then
                    Return EComparisonOp.Equals
                Else
                    If c_rbRight_Less.Checked Then
                        Return EComparisonOp.LessThan
                    Else
                        Return EComparisonOp.LessThanOrEqual
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shows the current name, or "Error", in the label; the term that is built is thrown away.
    ''' </summary>
    Private Sub UpdateNameLabel()
        Dim sTermName As String = ""
        Dim sError As String = ""
        MakeTerm(sError, sTermName)
        c_lblFilterName.Text = sTermName
    End Sub
#End Region

#Region "event handlers"
    ''' <summary>
    ''' Each text and radio button change rebuilds the name, so the label always matches the current
    ''' inputs.
    ''' </summary>
    Private Sub c_tbValuePrimary_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbValuePrimary.TextChanged
        UpdateNameLabel()
    End Sub

    Private Sub c_tbValueSecondary_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbValueSecondary.TextChanged
        UpdateNameLabel()
    End Sub

    Private Sub c_rbLeft_Gr_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbLeft_Gr.CheckedChanged
        UpdateNameLabel()
    End Sub

    Private Sub c_rbLeft_GrEqu_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbLeft_GrEqu.CheckedChanged
        UpdateNameLabel()
    End Sub

    Private Sub c_rbRight_Equ_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbRight_Equ.CheckedChanged
        UpdateNameLabel()
    End Sub

    Private Sub c_rbRight_Less_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbRight_Less.CheckedChanged
        UpdateNameLabel()
    End Sub

    Private Sub c_rbRight_LessEqu_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbRight_LessEqu.CheckedChanged
        UpdateNameLabel()
    End Sub

    Private Sub c_rbLeft_NotEqual_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbLeft_NotEqual.CheckedChanged
        UpdateNameLabel()
    End Sub
#End Region

End Class
End Namespace
