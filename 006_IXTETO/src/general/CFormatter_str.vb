' String formatter that decides whether a text field is single-line or multi-line, then builds the
' matching renderer and edit control. The decision is made in p_Size. An explicit ETextControlSize
' wins; AsPerFormat reads the format code "M" or "S"; otherwise AutoSize chooses by maximum
' length. GetRenderer, p_bRequiresResizablePara and the text box's Multiline flag all follow
' p_Size, while p_IsVariablePreferredHeight looks only at an explicit MultiLine setting.
Imports IXTETO.UI_PARA
Imports IXTETO.UI_General
Imports IXTETO.UI_Format

Namespace general

Friend Class CFormatter_str
    Inherits CFormatter

    Private m_tcs As ETextControlSize = ETextControlSize.SingleLine
    ''' <summary>
    ''' Maximum number of characters; a value of 0 or below leaves the text box's own limit in
    ''' place.
    ''' </summary>
    Private m_nMaxStringLen As Integer = -1
    Private m_sFormat As String = ""

    ''' <summary>
    ''' f must be a CFormatter_str or the implicit cast throws InvalidCastException. The two are
    ''' equal only when the size mode, the length limit and the stripped format all match.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
        Dim fstr As CFormatter_str = f

        Return (fstr.m_tcs = Me.m_tcs And _
                fstr.m_nMaxStringLen = Me.m_nMaxStringLen And _
                fstr.m_sFormat = Me.m_sFormat)

    End Function

    ''' <summary>
    ''' True only for an explicit MultiLine mode; a field that p_Size turns multi-line through
    ''' AsPerFormat or Automatic still reports False here.
    ''' </summary>
    Public Overrides ReadOnly Property p_IsVariablePreferredHeight() As Boolean
        Get
            If Me.m_tcs = ETextControlSize.MultiLine Then
                Return True
            Else
                Return False
            End If
        End Get

    End Property

    Friend Overrides Function GetRenderer() As IRenderer
        If Me.p_Size = EFormatterSize.MultiLine Then
            Return New CParaLayout
        Else
            Return New CLineLayout
        End If
    End Function

    Private ReadOnly Property p_bIsResizable() As Boolean
        Get
            Return (Me.p_Size = EFormatterSize.MultiLine)
        End Get
    End Property

    Private Function AutoSize() As EFormatterSize
        ' Example: the default length of 64 gives SingleLine and 200 gives MultiLine; exactly 128
        ' stays single-line.
        If m_nMaxStringLen > 128 Then
            Return EFormatterSize.MultiLine
        Else
            Return EFormatterSize.SingleLine
        End If
    End Function

    Public Overrides ReadOnly Property p_bRequiresResizablePara() As Boolean
        Get
            Return Me.p_Size = EFormatterSize.MultiLine
        End Get

    End Property

    Friend ReadOnly Property p_Size() As EFormatterSize
        Get

            ' if this function (On the base of other properties) decides
            ' that the sting-formatter should have a multi-line edit control (EditMode.MultiLine)
            ' then it should return a resizable paragraph in p_bRequiresResizablePara

            Select Case Me.m_tcs

                Case ETextControlSize.AsPerFormat

                    ' Only the exact codes "M" and "S" override the length rule; any other format
                    ' falls back to AutoSize.
                    If Me.m_sFormat = "M" Then
                        Return EFormatterSize.MultiLine
                    ElseIf Me.m_sFormat = "S" Then
                        Return EFormatterSize.SingleLine
                    Else
                        Return Me.AutoSize

                    End If
                Case ETextControlSize.Automatic
                    Return AutoSize()

                Case ETextControlSize.MultiLine
                    Return EFormatterSize.MultiLine

                Case ETextControlSize.SingleLine
                    Return EFormatterSize.SingleLine
                Case Else
                    ' An unrecognised mode hits gStop and then falls back to single-line.
                    gStop()
                    Return EFormatterSize.SingleLine
            End Select


        End Get

    End Property

    ''' <summary>
    ''' The default length of 64 makes AutoSize choose single-line; the format is kept only after
    ''' passing through FormatString_StripType.
    ''' </summary>
    Public Sub New(ByVal tcs As ETextControlSize, Optional ByVal sTypedFormat As String = "", Optional ByVal nMaxStringLen As Integer = 64)
        m_tcs = tcs
        m_nMaxStringLen = nMaxStringLen
        m_sFormat = FormatString_StripType(sTypedFormat)
    End Sub

    Private Function GetEmptyTextBoxControl(ByVal AccessMode As EAccessMode) As CTextBox
        Dim tb As CTextBox = New CTextBox(System.Windows.Forms.BorderStyle.None)
        tb.Text = ""
        tb.CausesValidation = True
        ' Multiline follows p_Size, so a multi-line decision also produces a multi-line text box.
        tb.Multiline = Me.p_Size = EFormatterSize.MultiLine
        ' AutoSize is off so that the explicit height set below is kept, rather than the control
        ' choosing its own.
        tb.AutoSize = False
        tb.Font = New Font(tb.Font, System.Drawing.FontStyle.Regular)
        ' The box starts exactly one line of the regular font high.
        tb.Height = tb.Font.Height
        tb.p_ReadOnly = (AccessMode = EAccessMode.AccessReadOnly)
        tb.BackColor = Drawing.Color.Empty


        tb.ScrollBars = ScrollBars.None
        tb.p_BorderStyle = System.Windows.Forms.BorderStyle.None

        If m_nMaxStringLen > 0 Then
            tb.MaxLength = m_nMaxStringLen
        End If
        Return tb
    End Function

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IMyControl
        Return GetEmptyTextBoxControl(AccessMode)
    End Function
End Class

End Namespace
