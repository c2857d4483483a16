' Defines small bitmap buttons and a number-entry control. The drop-down and expander buttons
' share one bitmap list, and the expander maps its image index to an expand or contract
' indication. CNumberBox holds a borderless docked text box and keeps the parsed number apart from
' the shown text, which is always rebuilt from the number by RedoFormattedDisplay. An edit runs
' from OnEnter, which records the entry text, through Validating, which checks, parses,
' range-checks and lets listeners veto or revert, to Validated, which stores the number and
' redisplays it. The two close buttons differ only in margin and ring.
Namespace UI_General


    Friend Class CBtn_DropDown
        Inherits general.CBtn10

        Public Sub New()
            MyBase.New()
            Me.p_BitmapList = modUI_General.g_bmlDropDownBtn
            Me.p_ImageIndex = modUI_General.g_iImgIndex_DropDownBtn_DropDown
        End Sub
    End Class

    Friend Class CBtn_Expander
        Inherits general.CBtn10
        ''' <summary>
        ''' The enum values are the image indices themselves, so the indication and p_ImageIndex
        ''' share one set of numbers.
        ''' </summary>
        Friend Enum EIndication
            Expand = modUI_General.g_iImgIndex_DropDownBtn_ExpandDown
            Contract = modUI_General.g_iImgIndex_DropDownBtn_Contract
        End Enum

        Public Sub New()
            MyBase.New()
            Me.p_BitmapList = modUI_General.g_bmlDropDownBtn
            ' The getter of p_Indictaion recognises only the ExpandDown and Contract indices, so
            ' this starting drop-down index makes it return the enum default 0 unless the index
            ' equals one of them.
            Me.p_ImageIndex = modUI_General.g_iImgIndex_DropDownBtn_DropDown
        End Sub

        Friend Property p_Indictaion() As EIndication
            Get
                ' Any other image index falls out of the Select, and the getter then returns the
                ' enum default value 0.
                Select Case Me.p_ImageIndex
                    Case modUI_General.g_iImgIndex_DropDownBtn_ExpandDown
                        Return EIndication.Expand
                    Case modUI_General.g_iImgIndex_DropDownBtn_Contract
                        Return EIndication.Contract
                End Select

            End Get
            Set(ByVal Value As EIndication)
                ' Values outside the two members leave the image index unchanged.
                Select Case Value
                    Case EIndication.Expand
                        Me.p_ImageIndex = modUI_General.g_iImgIndex_DropDownBtn_ExpandDown
                    Case EIndication.Contract
                        Me.p_ImageIndex = modUI_General.g_iImgIndex_DropDownBtn_Contract
                End Select
            End Set
        End Property
    End Class

    Friend Class CNumberBox
        Inherits GenericUI.CMyControl

        ''' <summary>
        ''' The inner text box takes all typing and focus, and this class forwards its query,
        ''' navigate and validation events.
        ''' </summary>
        Private WithEvents m_TextBox As New CText

        ''' <summary>
        ''' Only read here, so p_FieldSize always reports SingleLine.
        ''' </summary>
        Private m_FieldSize As general.EFormatterSize = general.EFormatterSize.SingleLine

        Private m_TextBoxMode As ETextBoxMode = ETextBoxMode.Text
        Private m_OldNumber As Double = 0

        ''' <summary>
        ''' The number is the real value and the text is derived from it; only Validated and
        ''' DoSetValue change it.
        ''' </summary>
        Private m_number As Double = 0

        ''' <summary>
        ''' Held without its type tag; Nothing until a format is given.
        ''' </summary>
        Private m_sNumberFormat_Display As String = Nothing

        ''' <summary>
        ''' Baseline taken on entry; Validating and Validated compare the current text with it to
        ''' tell a real edit from an abort.
        ''' </summary>
        Private m_sEntryText As String = ""

        Public Overrides Sub ClearHost()

        End Sub

        Public Overrides Property p_font() As System.Drawing.Font
            Get
                Return MyBase.Font
            End Get
            Set(ByVal Value As System.Drawing.Font)
                MyBase.Font = Value
                Me.m_TextBox.Font = Value
                ' A new font changes the inner box height, so the preferred height is recomputed
                ' after the font is passed on.
                Me.SetPreferredHeight(Me.p_iPreferredHeight)
            End Set
        End Property

        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)
            Me.m_TextBox.Font = MyBase.Font
            Me.SetPreferredHeight(Me.p_iPreferredHeight)
        End Sub

        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            MyBase.OnBackColorChanged(e)
            ' Color.Empty clears the child's own colour, so the text box shows its parent's
            ' background instead.
            m_TextBox.BackColor = Color.Empty
        End Sub

        Public Overrides Property p_sTypedFormat() As String
            Get
                ' The getter adds the Number type tag back; the setter strips it, ignores Nothing
                ' and reformats the current number in the new format.
                Return UI_Format.modFormat.FormatString_AddType(m_sNumberFormat_Display, UI_Format.EFormatType.Number)
            End Get
            Set(ByVal Value As String)
                If Value IsNot Nothing Then
                    m_sNumberFormat_Display = UI_Format.modFormat.FormatString_StripType(Value)
                    Me.RedoFormattedDisplay()
                End If
            End Set
        End Property


        Public Overrides ReadOnly Property p_bIsOkToUpdate() As Boolean
            Get
                Debug.Assert(Not p_bIsDisposed)
                ' Blocks outside updates while the user is typing, so their text is not
                ' overwritten.
                Return Not m_TextBox.p_bIsTextBeingEditedByUser
            End Get
        End Property

        Public Overrides ReadOnly Property p_sCheckStateText() As String
            Get
                Return m_TextBox.Text
            End Get
        End Property

        Public Overrides Overloads Sub SetWinName(ByVal sWinName As String)
            MyBase.setWinName(sWinName)
            ' The child gets this control's name plus ".text".
            Me.m_TextBox.SetWinName(Me.p_sWinName + ".text")
        End Sub
        Public Overrides Overloads Sub ClearWinName()
            MyBase.ClearWinName()
            Me.m_TextBox.ClearWinName()
        End Sub

        Public Overrides ReadOnly Property p_controlFocusTarget() As Windows.Forms.Control
            Get
                Return m_TextBox
            End Get
        End Property

        Private Sub m_TextBox_Event_QueryText(ByVal sender As Object, ByVal e As CEventArgs_QueryText) Handles m_TextBox.Event_QueryText
            Me.OnQueryText(e)
        End Sub

        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            ' nothing to do - this is a dead-end class
        End Sub


        Public Sub New(Optional ByVal bs As Windows.Forms.BorderStyle = Windows.Forms.BorderStyle.None)
            MyBase.New(bs)

            m_TextBox.Dock = Windows.Forms.DockStyle.Fill
            m_TextBox.BorderStyle = Windows.Forms.BorderStyle.None

            Me.Controls.Add(m_TextBox)

            ' Starts as tall as the single-line text box.
            Me.Height = m_TextBox.Height

        End Sub

        Public Property MaxLength() As Integer

            Get
                Return m_TextBox.MaxLength
            End Get
            Set(ByVal Value As Integer)
                m_TextBox.MaxLength = Value
            End Set
        End Property

        Public Property p_ReadOnly() As Boolean

            Get
                Return m_TextBox.ReadOnly
            End Get
            Set(ByVal Value As Boolean)
                m_TextBox.ReadOnly = Value
            End Set
        End Property

        Public Property Multiline() As Boolean

            Get
                Return m_TextBox.Multiline
            End Get
            Set(ByVal Value As Boolean)
                m_TextBox.Multiline = Value
            End Set
        End Property

        Public Property AutoSize() As Boolean

            Get
                Return m_TextBox.AutoSize
            End Get
            Set(ByVal Value As Boolean)
                m_TextBox.AutoSize = Value
            End Set
        End Property

        Public Property ScrollBars() As Windows.Forms.ScrollBars

            Get
                Return m_TextBox.ScrollBars
            End Get
            Set(ByVal Value As Windows.Forms.ScrollBars)
                m_TextBox.ScrollBars = Value
            End Set
        End Property

        Friend Property p_TextBoxMode() As ETextBoxMode
            Get
                Return m_TextBoxMode
            End Get
            Set(ByVal Value As ETextBoxMode)
                m_TextBoxMode = Value
            End Set
        End Property


        Friend Overrides Sub Rennder(ByVal g As Drawing.Graphics, ByVal offset As general.EOffset)
            ' For a Location offset the origin moves to this control's position, then this control
            ' and the child are painted, and the shift is undone so the caller's transform is the
            ' same afterwards.
            If offset = general.EOffset.Location Then g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing.Drawing2D.MatrixOrder.Prepend)

            Me.OnPaint(New PaintEventArgs(g, New Rectangle(New Point(0, 0), Me.Size)))
            m_TextBox.Rennder(g, offset)

            If offset = general.EOffset.Location Then g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing.Drawing2D.MatrixOrder.Prepend)
        End Sub


        Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property p_iPreferredHeight() As Integer
            Get
                ' Text box height plus the space the border takes, e.g. Height 24 with a
                ' DisplayRectangle 20 high and a text box 20 high gives 24.
                Return m_TextBox.Height + (Me.Height - Me.DisplayRectangle.Height)
            End Get
        End Property

        Public Overrides ReadOnly Property p_FieldSize() As general.EFormatterSize
            Get
                Return m_FieldSize
            End Get
        End Property

        Public Overrides Property Text() As String
            Get
                Return m_TextBox.Text
            End Get
            Set(ByVal Value As String)
                ' Also records the text in the base's m_valueOld.
                m_valueOld = Value
                m_TextBox.Text = Value
            End Set
        End Property

        ''' <summary>
        ''' Validating reads the result as an error message, where "" means the text is acceptable;
        ''' Text mode always passes and an unknown mode stops through gStop.
        ''' </summary>
        Public ReadOnly Property p_bIsTextAppropriateToMode() As String

            Get
                Select Case m_TextBoxMode
                    Case ETextBoxMode.Float
                        Return (general.modGeneral.IsFloat(Me.Text))

                    Case ETextBoxMode.Int
                        Return (general.modGeneral.IsInt(Me.Text))
                    Case ETextBoxMode.Text
                        Return ""

                    Case Else
                        general.modGeneral.gStop()
                        Return ""
                End Select

            End Get
        End Property

        Private Sub m_TextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_TextBox.Validating
            ' Unchanged text skips every check and is reported to listeners as an abort.
            If Not (m_sEntryText.ToString = Me.Text) Then

                Dim bIsSilent As Boolean = general.modGeneral.gIsSet(Me.m_MyControlFlags, EMyControlFlags.Silent)
                Dim bAbort As Boolean = general.modGeneral.gIsSet(Me.m_MyControlFlags, EMyControlFlags.AbortMode)
                ' In AbortMode no checks run and e.Cancel stays False.
                If bAbort = False Then

                    Dim sError As String = ""


                    Dim n As Double

                    sError = Me.p_bIsTextAppropriateToMode
                    If sError = "" Then
                        Try
                            ' Parses with the display format; a format error is turned into the
                            ' message instead of escaping.
                            n = UI_Format.modFormat.Format_StringToNumber_fe(Text, m_sNumberFormat_Display, general.EErrorResponse.ThrowError)
                        Catch ex As general.CException_FormatingError
                            sError = general.modGeneral.SafeExMsg(ex, "Internal Error.")
                        End Try

                        If sError = "" Then

                            Select Case m_TextBoxMode
                                Case ETextBoxMode.Int
                                    ' n is a Double, so a value such as 3000000000 parses but is
                                    ' above 2147483647 and is rejected here.
                                    If n > Integer.MaxValue Then
                                        sError = "Integer is too big!"
                                    ElseIf n < Integer.MinValue Then
                                        sError = "Integer is less than the minimum value!"
                                    End If

                            End Select
                        End If
                    End If

                    If sError = "" Then

                        ' Listeners get the proposed number and can veto it by setting p_sError.
                        Dim args As New UI_General.CEventArgs_EditFinished(EFinality.Validating, n)
                        OnEditFinished(args)
                        sError = args.p_sError
                    End If


                    If sError <> "" Then
                        If bIsSilent = False Then
                            ' OK in the box cancels validation so focus stays for a fix; Cancel
                            ' lets the text revert. Silent mode never cancels and always reverts.
                            If UI_General.MyMsgBox(sError, MsgBoxStyle.OkCancel, "Text error") = MsgBoxResult.Ok Then e.Cancel = True
                        End If
                        If e.Cancel = False Then
                            ' The text now equals m_sEntryText again, so Validated then reports
                            ' Abort.
                            Me.Text = m_sEntryText
                        End If

                    End If
                End If
            Else
                OnEditFinished(New CEventArgs_EditFinished(EFinality.Abort, Nothing))
            End If

        End Sub

        Private Sub m_TextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TextBox.Validated
            If Not (m_sEntryText.ToString = Me.Text) Then
                ' SupplyDefault turns unparseable text into a default number instead of throwing.
                m_number = UI_Format.modFormat.Format_StringToNumber_fe(Me.Text, m_sNumberFormat_Display, general.EErrorResponse.SupplyDefault)
                OnEditFinished(New CEventArgs_EditFinished(EFinality.Final, Nothing))
            Else
                OnEditFinished(New CEventArgs_EditFinished(EFinality.Abort, Nothing))
            End If
            ' Runs on both paths, so the box always ends up showing the formatted number.
            RedoFormattedDisplay()
        End Sub

        Public Sub RedoFormattedDisplay()

            Text = UI_Format.modFormat.Format_NumberToString(m_number, m_sNumberFormat_Display)
        End Sub

        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            ' The entry text is captured only when the shown text matches the formatted number;
            ' otherwise m_sEntryText keeps its earlier value.
            Dim sTestString As String = UI_Format.modFormat.Format_NumberToString(m_number, m_sNumberFormat_Display)

            If sTestString = Me.Text Then
                ' The text is unchanged here, but setting it again also refreshes m_valueOld.
                Me.RedoFormattedDisplay()
                m_sEntryText = Me.Text

                general.modGenerlPublic.g_Log.Log("General", general.ell.Verbose, "Real entry '" + Me.Text + "'")
            End If

            ' Raised on every entry, before the base Enter handling.
            Me.OnEditStarted(New EventArgs)
            MyBase.OnEnter(e)

        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            ' Focus given to this control goes on to the inner text box.
            general.modGeneral.FocusOn(m_TextBox)
            MyBase.OnGotFocus(e)

        End Sub


        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)

            MyBase.OnSizeChanged(e)
        End Sub

        Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
            MyBase.OnParentChanged(e)

        End Sub

        Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
            MyBase.OnLocationChanged(e)
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)

            MyBase.OnTextChanged(e)
        End Sub

        Protected Overridable Sub Event_TextBox_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles m_TextBox.Enter

        End Sub

        Public Sub New(ByVal sNumberFormat_Display As String, ByVal bs As Windows.Forms.BorderStyle)
            Me.New(bs)
            ' Set as given, without stripping a type tag or redisplaying, unlike p_sTypedFormat.
            m_sNumberFormat_Display = sNumberFormat_Display
        End Sub


        ''' <summary>
        ''' CDbl gives 0 for Nothing; the old and current numbers both take the new value before the
        ''' text is rebuilt.
        ''' </summary>
        Protected Overrides Sub DoSetValue(ByVal value As Object)
            m_OldNumber = CDbl(value)
            m_number = CDbl(value)
            RedoFormattedDisplay()
        End Sub

        Public Overrides ReadOnly Property p_Value() As Object
            Get
                Return m_number
            End Get
        End Property

        Private Sub m_TextBox_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles m_TextBox.Event_Navigate
            ' Navigation requests from the text box are passed on as this control's own.
            Me.OnNavigate(e)
        End Sub
    End Class


    Friend Class CBtn_SmallClose
        Inherits general.CBtn


        Public Sub New()
            MyBase.New()
            Me.p_BitmapList = modUI_General.g_bmlSmallClose
            Me.p_ImageIndex = modUI_General.g_iImg_Close
            ' The bitmap is drawn at 8 by 8 and the button sizes itself, with a margin of 2.
            Me.SetBitmapRenderSize(8, 8)
            Me.p_bIsAutoSized = True
            Me.p_iMargin = 2
        End Sub
    End Class

    Class CBtn_SmallClose_Ringed
        Inherits general.CBtn


        Public Sub New()
            MyBase.New()
            Me.p_BitmapList = modUI_General.g_bmlSmallClose
            Me.p_ImageIndex = modUI_General.g_iImg_Close
            Me.SetBitmapRenderSize(8, 8)
            Me.p_bIsAutoSized = True
            ' The ringed variant uses a margin of 3, one more than the plain close button, with
            ' the ring drawn around it.
            Me.p_iMargin = 3
            Me.p_bIsRinged = True
        End Sub
    End Class

End Namespace
