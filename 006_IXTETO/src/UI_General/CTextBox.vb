' A text-entry control that wraps a CText child, passes most text box properties through to it,
' and handles the Edit commands and focus for it. The Text setter sets three baselines (the
' validation baseline, the last accepted text and the value baseline) unless
' SetTextWithoutOldCopies is running, and it keeps its own assignment from being forwarded as a
' user text change. While the user types, Float and Int modes put back the last accepted text
' whenever the input stops parsing. On Validating, text that differs from the baseline is checked
' first against the mode and then by EditFinished listeners; an error can keep the user in the box
' through a query or roll the text back with an Abort. Validated then reports Final and moves the
' baseline. Cut, Copy and Paste are enabled by the selection and the clipboard, and their state is
' reviewed after each key, mouse, selection, focus and text event.
Imports IXTETO.Obsolete.TestCmd.CUtility
Imports IXTETO.Obsolete.TestCmd
Imports TestScript
Imports IXTETO.UI_Commands
Imports IXTETO.general

Imports IXTETO.GenericUI
Imports IXTETO.Obsolete.TestCmd.TestActors
Imports System.Drawing.Design
Imports IXTETO.UI_Page
Imports IXTETO.calc
Imports System.Diagnostics.Debugger
Imports IXTETO.Element
Imports IXTETO.UI_DataSouce
Imports IXTETO.Properties

Namespace UI_General
Friend Class CTextBox
    Inherits CMyControl
    Implements ICmdHandler
    Implements IFocusable

#Region "Getters And Setters and their management"

    ''' <summary>
    ''' The wrapped box holds all text, selection, font, scroll and border state; this control adds
    ''' margins, validation and commands around it.
    ''' </summary>
    Private WithEvents m_TextBox As New CText
    Dim m_FieldSize As EFormatterSize = EFormatterSize.SingleLine

    Protected Overrides Sub DoSetValue(ByVal value As Object)
        Text = CType(value, String)
    End Sub

    Public Overrides ReadOnly Property p_Value() As Object
        Get
            Return Text
        End Get
    End Property

    ''' <summary>
    ''' For EOffset.Location the transform is shifted by the control's position, so the inner box
    ''' draws where this control sits, and is shifted back afterwards so the caller's transform
    ''' comes back unchanged.
    ''' </summary>
    Friend Overrides Sub Rennder(ByVal g As Graphics, ByVal offset As EOffset)
        If offset = EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If
        m_TextBox.Rennder(g, offset)
        If offset = EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If
    End Sub
    ''' <summary>
    ''' Only a multiline box can be resized; a single-line box gets its height from OnResize.
    ''' </summary>
    Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
        Get
            Return CType(m_TextBox, System.Windows.Forms.TextBox).Multiline
        End Get
    End Property


    Public Overrides ReadOnly Property p_iPreferredHeight() As Integer
        Get
            Return m_TextBox.PreferredHeight
        End Get
    End Property

    Public Overrides ReadOnly Property p_FieldSize() As EFormatterSize
        Get
            Return m_FieldSize
        End Get
    End Property

    Dim m_TextBoxMode As ETextBoxMode = ETextBoxMode.Text

    'This rourine is need because we can not set both text and m_oldText 
    'ro the same string before the on change event gets fired becuse this will 
    'stop it from firing (if it is already set to that string)
    'Therefore DoClear_Val clears the testBox firing the changed event, followed by a call to 
    'SetTextWithoutOldCopies which sets the m_OldText the saves it to a string from the calling fucntioctions
    'variable, (that is why it is passed by refference) - B1684
    Dim m_sLastFormatterText As String = ""
    Dim m_oldText As String = ""
    ''' <summary>
    ''' The flag stops the Text setter from moving the baselines, so text restored while typing is
    ''' shown without becoming the value that validation compares against.
    ''' </summary>
    Friend Sub SetTextWithoutOldCopies(ByVal sText As String)
        m_bDoNotUpdateOldText = True
        Text = sText
        m_bDoNotUpdateOldText = False
    End Sub
    Dim m_bDoNotUpdateOldText As Boolean = False
    Dim m_bTextChangeEventSupressed As Boolean = False
    Overrides Property Text() As String
        Get
            Return m_TextBox.Text
        End Get
        Set(ByVal Value As String)
            Dim old As String
            old = m_TextBox.Text
            If Not m_bDoNotUpdateOldText Then
                m_oldText = Value
                m_sLastFormatterText = Value
                m_valueOld = Value
            End If
            ' While set, the inner box's TextChanged still re-checks the text, height and
            ' commands, but OnTextChangedConditionaly does not forward it, so only user edits
            ' reach OnTextChanged.
            m_bTextChangeEventSupressed = True
            m_TextBox.Text = Value
            m_bTextChangeEventSupressed = False
        End Set
    End Property
    Public Sub OnTextChangedConditionaly()
        If Not m_bTextChangeEventSupressed Then
            OnTextChanged(New EventArgs) 'we call this to have UI_PageManager do the work
        End If
    End Sub

    ''' <summary>
    ''' Despite the Boolean-style name this returns an error text, and the callers treat an empty
    ''' string as acceptable; Text mode always accepts.
    ''' </summary>
    Public ReadOnly Property p_bIsTextAppropriateToMode() As String
        Get
            'switch on mode to see if the text is appropriate to this mode
            Select Case m_TextBoxMode
                Case ETextBoxMode.Float
                    Return IsFloat(Text)
                Case ETextBoxMode.Int
                    Return IsInt(Text)
                Case ETextBoxMode.Text
                    Return ""
                Case Else
                    gStop()
                    Return ""
            End Select

        End Get
    End Property

    Protected Overridable ReadOnly Property p_bIsChangedByUser() As Boolean
        Get
            ' The baseline is the last text set through Text or accepted in Validated, so
            ' programmatic sets never count as user changes.
            Return m_oldText <> Text
        End Get
    End Property


#End Region


#Region " Event Handlers "

    Private Sub m_TextBox_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles m_TextBox.Event_Navigate


        OnNavigate(e)
    End Sub
    ''' <summary>
    ''' Base validation runs first; a change is only checked if nothing has cancelled yet and the
    ''' text differs from the baseline.
    ''' </summary>
    Private Sub m_TextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_TextBox.Validating

        MyBase.OnValidating(e)

        If Not e.Cancel Then
            If p_bIsChangedByUser Then
                'We use flas to avoid calling gIsSet for Each validated and releveat event 
                'm_MyControlFlags could change but they would be reset before use. - this is a clean way to do speed-up
                Dim bShowFailureAsError As Boolean = gIsSet(m_MyControlFlags, EMyControlFlags.Flags_DoNotQuery)
                Dim bNotLeaveOnError As Boolean = gIsSet(m_MyControlFlags, EMyControlFlags.Flags_LeaveOnError)
                ' When Flags_LeaveOnError is set, the mode check, the listeners and the rollback
                ' are all skipped.
                If Not bNotLeaveOnError Then
                    Dim sErrorMsg As String = ""
                    sErrorMsg = p_bIsTextAppropriateToMode
                    If sErrorMsg = "" Then
                        ' Listeners see the text only when the mode check passed, and they reject
                        ' it by filling p_sError.
                        Dim e1 As New CEventArgs_EditFinished(EFinality.Validating, Text)
                        OnEditFinished(e1)
                        sErrorMsg = e1.p_sError
                    End If
                    If (sErrorMsg <> "") Then ' user input an error
                        If Not bShowFailureAsError Then  ' Query
                            ' OK cancels validation, so focus stays in the box with the bad text;
                            ' Cancel leads to the rollback below.
                            If MyMsgBox(sErrorMsg, MsgBoxStyle.OkCancel, "Text error", Nothing) = MsgBoxResult.Ok Then
                                e.Cancel = True
                            End If
                        End If
                        If Not e.Cancel Then
                            ' Going through the Text setter also resets the baselines to the
                            ' restored text before Abort is reported.
                            Text = m_oldText
                            OnEditFinished(New CEventArgs_EditFinished(EFinality.Abort, Nothing))
                        End If
                    End If
                End If

            End If
        End If

    End Sub

    Private Sub m_TextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TextBox.Validated
        'B3893
        If p_bIsChangedByUser Then
            ' A real change is reported as Final before the baseline moves, so handlers can still
            ' compare the text against m_oldText.
            OnEditFinished(New CEventArgs_EditFinished(EFinality.Final, Nothing))
            m_oldText = Text
        Else
            'The text has not really changed, so we need not replay
            OnEditFinished(New CEventArgs_EditFinished(EFinality.Abort, Nothing))
        End If

    End Sub

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        'That is the first event fired when text box (or any UI object) gets focus
        'B1990
        MyBase.OnEnter(e)
        ' The Edit manager is pointed at this box on each entry, and the command states are set at
        ' once from the current selection and clipboard.
        If Not m_CmdManager_Edit Is Nothing Then
            m_CmdManager_Edit.Enable(Me)
            ReviewCommandEnabling()
        End If
        OnEditStarted(New System.EventArgs)
    End Sub

    Public Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        ' The manager reference is dropped after disabling, so a second teardown does nothing.
        If Not m_CmdManager_Edit Is Nothing Then
            m_CmdManager_Edit.Dissable(Me)
            m_CmdManager_Edit = Nothing
        End If
    End Sub

    Public Overrides Sub ClearHost()
    End Sub

    Private m_bBackColorEmpty As Boolean = False
    Public Sub OnFontSet()
        ' Field initialisers run after the base constructor, so a font change raised during base
        ' construction finds no inner box yet.
        If Not (m_TextBox Is Nothing) Then
            m_TextBox.Font = Font
            ResetPreferedHeight()
        End If
    End Sub

    Public Overloads Overrides Property p_font() As System.Drawing.Font
        Get
            Return Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            Font = Value
            OnFontSet()
        End Set
    End Property

    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)
        OnFontSet()

    End Sub
    Public Property p_bIsPassword() As Boolean
        Get
            Return m_TextBox.UseSystemPasswordChar
        End Get
        Set(ByVal Value As Boolean)
            m_TextBox.UseSystemPasswordChar = Value
        End Set
    End Property

    Public Property p_bIssueMultiLineRetNav() As Boolean
        Get
            Return m_TextBox.p_bIssueMultiLineRetNav
        End Get
        Set(ByVal Value As Boolean)
            m_TextBox.p_bIssueMultiLineRetNav = Value
        End Set
    End Property

    Public Property p_bAbsorbsReturn() As Boolean
        Get
            Return m_TextBox.p_bAbsorbsReturn
        End Get
        Set(ByVal Value As Boolean)
            m_TextBox.p_bAbsorbsReturn = Value
        End Set
    End Property

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
            ' Color.Empty means following the parent's colour: the flag is kept and the parent's
            ' colour is copied now and on each of the parent's colour changes.
            If Value = Color.Empty Then
                m_bBackColorEmpty = True
                UpatedEmptyBackColor()
            Else
                m_bBackColorEmpty = False
            End If
            If Not m_TextBox Is Nothing Then
                m_TextBox.BackColor = BackColor
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents on the current parent lets c_parent_BackColorChanged follow its colour;
    ''' OnParentChanged swaps it whenever the parent changes.
    ''' </summary>
    Private WithEvents c_parent As Control
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        c_parent = Parent


        UpatedEmptyBackColor()  'should happen last
    End Sub
    Private Sub UpatedEmptyBackColor()

        If Not c_parent Is Nothing And m_bBackColorEmpty Then
            MyBase.BackColor = c_parent.BackColor
            If Not m_TextBox Is Nothing Then
                m_TextBox.BackColor = BackColor
            End If
        End If
    End Sub
    Private Sub c_parent_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_parent.BackColorChanged
        UpatedEmptyBackColor()
    End Sub
    Public Property SelectionStart() As Integer
        Get
            Return m_TextBox.SelectionStart
        End Get
        Set(ByVal Value As Integer)
            m_TextBox.SelectionStart = Value
        End Set
    End Property
    Public Property SelectionLength() As Integer
        Get
            Return m_TextBox.SelectionLength
        End Get
        Set(ByVal Value As Integer)
            m_TextBox.SelectionLength = Value
        End Set
    End Property

    Public ReadOnly Property Focused() As Boolean
        Get
            Return p_Focused
        End Get
    End Property
    Public ReadOnly Property p_Focused() As Boolean Implements IFocusable.p_Focused
        Get
            If Not m_TextBox Is Nothing Then
                ' Focus is judged on the inner box, because that is the control that actually
                ' takes keyboard input.
                Return IsFocused(m_TextBox)
            Else
                Return False
            End If
        End Get
    End Property
    Public Function MyFocus() As Boolean Implements IFocusable.MyFocus
        'B2698
        Dim bResult As Boolean = False
        If Not m_TextBox Is Nothing Then
            bResult = FocusOn(m_TextBox)
        End If
        Return bResult
    End Function
    Public Function focus() As Boolean
        Return MyFocus()
    End Function

#End Region

#Region "To Handle Commands"

    Dim m_CmdManager_Edit As CCmdManager

    Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements IXTETO.UI_Commands.ICmdHandler.DoCommand_Val
        ' Commands only act once focus is taken; in "Edit", id 0 is Cut, 1 is Copy and 2 is Paste,
        ' and other ids do nothing but still refresh the states.
        If Not FocusOn(Me) Then
            Exit Sub
        End If

        Select Case sID
            Case "Edit"
                Select Case CmdId
                    Case 1
                        m_TextBox.Copy()
                    Case 0
                        m_TextBox.Cut()
                    Case 2
                        m_TextBox.Paste()
                End Select
        End Select

        ReviewCommandEnabling()
    End Sub


    Sub ReviewCommandEnabling()
        ' States are only pushed while the box is entered, so a box without focus does not change
        ' the shared Edit commands; Cut and Copy need a selection, and Paste needs text on the
        ' clipboard.
        If Not m_CmdManager_Edit Is Nothing AndAlso p_bIsEntered Then
            m_CmdManager_Edit.SetCmdEnableState(0, m_TextBox.SelectionLength > 0)
            m_CmdManager_Edit.SetCmdEnableState(1, m_TextBox.SelectionLength > 0)
            m_CmdManager_Edit.SetCmdEnableState(2,
                IsTextOnClipboard())
        End If
    End Sub



    Protected Overrides Sub Event_CmdManamgerReposotoryChanged()
        ' If the repository becomes Nothing, the earlier Edit manager is kept.
        If Not m_CmdManagerRepository Is Nothing Then
            m_CmdManager_Edit = m_CmdManagerRepository.GetCmdManager("Edit")
        End If
    End Sub
#End Region

    Property CharacterCasing() As CharacterCasing
        Get
            Return m_TextBox.CharacterCasing
        End Get
        Set(ByVal Value As CharacterCasing)
            m_TextBox.CharacterCasing = value
        End Set
    End Property

    Public Overrides ReadOnly Property p_bIsOkToUpdate() As Boolean
        Get
            ' Outside updates are refused while the user is editing, so typed text is not
            ' overwritten.
            Return Not m_TextBox.p_bIsTextBeingEditedByUser
        End Get
    End Property

    Public Overrides ReadOnly Property p_sCheckStateText() As String
        ' Used for Lockstep 
        Get
            Return Text                          'B0943
        End Get
    End Property
    Public Sub PositionTextBox()

        PositionInsideMargins(m_TextBox)

    End Sub
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        If Not Multiline Then
            'B0538
            'Due to mixture of Font size base and pixel base sizesin grid cells, the real height
            'may be diffrent than the prefeered one, so forthe non multi line sinlgle line case
            'we just us the height we get
            Height = m_TextBox.Height + p_VOverhead
        End If
        PositionTextBox()
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub
    Friend Sub ClearSelection()
        m_TextBox.Select(0, 0)
    End Sub
    Public Overrides Sub SetWinName(ByVal sWinName As String)

        MyBase.SetWinName(sWinName)

        m_TextBox.SetWinName(sWinName + ".text")
    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        m_TextBox.ClearWinName()
    End Sub
#Region "Virtual Function Override"
    Public Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
        Get
            Return m_TextBox
        End Get
    End Property

#Region "Event Handlers"

    Protected Overridable Sub Event_GotFocus()

    End Sub

#End Region
    Protected ReadOnly Property p_controls() As System.Windows.Forms.Control.ControlCollection
        Get
            Return m_TextBox.Controls
        End Get
    End Property
    Public Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)

    End Sub

#Region "Pass Through to member CText"
    Public Property p_AutoSize() As Boolean
        Get
            Return CType(m_TextBox, System.Windows.Forms.TextBoxBase).AutoSize
        End Get
        Set(ByVal value As Boolean)
            CType(m_TextBox, System.Windows.Forms.TextBoxBase).AutoSize = value
        End Set
    End Property
    Friend Property p_ScrollBars() As System.Windows.Forms.ScrollBars
        Get
            Return m_TextBox.ScrollBars
        End Get
        Set(ByVal value As System.Windows.Forms.ScrollBars)
            m_TextBox.ScrollBars = value
        End Set
    End Property
    Friend Overrides Property p_BorderStyle() As System.Windows.Forms.BorderStyle
        Get
            Return m_TextBox.BorderStyle
        End Get
        Set(ByVal value As System.Windows.Forms.BorderStyle)
            m_TextBox.BorderStyle = value
        End Set
    End Property
    'Can not pass through methods
#End Region

    Public Sub ResetPreferedHeight()
        ' The preferred height is the inner preferred height plus the vertical overhead, so a
        ' margin change must call this again.
        SetPreferredHeight(m_TextBox.PreferredHeight + p_VOverhead)
    End Sub

    Sub New(Optional ByVal bs As System.Windows.Forms.BorderStyle = BorderStyle.None)
        MyBase.new(bs)

        ' The inner box is added before it is measured and placed; margins are zeroed before
        ' PositionTextBox, and white is set last so the inner box gets it and the Empty flag is
        ' cleared.
        Controls.Add(m_TextBox)
        Height = m_TextBox.Height
        m_TextBox.ScrollBars = ScrollBars.Both
        SetAllMargins(0)
        PositionTextBox()
        ResetPreferedHeight()
        BackColor = Color.White

    End Sub
    Protected Overrides Sub OnMarginChanged(ByVal e As System.EventArgs)
        '
        'B0589 
        '
        MyBase.OnMarginChanged(e)
        ResetPreferedHeight()
    End Sub
    Property MaxLength() As Integer
        Get
            Return m_TextBox.MaxLength
        End Get

        Set(ByVal Value As Integer)
            m_TextBox.MaxLength = Value
        End Set
    End Property
    Property p_ReadOnly() As Boolean
        Get
            Return m_TextBox.ReadOnly
        End Get

        Set(ByVal Value As Boolean)
            m_TextBox.ReadOnly = Value
        End Set
    End Property
    Property Multiline() As Boolean
        Get
            Return CType(m_TextBox, System.Windows.Forms.TextBox).Multiline
        End Get
        Set(ByVal Value As Boolean)
            CType(m_TextBox, System.Windows.Forms.TextBox).Multiline = Value
        End Set
    End Property
    Property AutoSize() As Boolean
        Get
            Return CType(m_TextBox, System.Windows.Forms.TextBoxBase).AutoSize
        End Get
        Set(ByVal value As Boolean)
            CType(m_TextBox, System.Windows.Forms.TextBoxBase).AutoSize = value
        End Set
    End Property
    Property ScrollBars() As ScrollBars
        Get
            Return m_TextBox.ScrollBars
        End Get
        Set(ByVal Value As ScrollBars)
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

#End Region

    Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
        Get
            Return MyBase.p_sWinName
        End Get
    End Property

    Private Sub m_TextBox_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_TextBox.KeyUp
        ReviewCommandEnabling()
    End Sub

    Private Sub m_TextBox_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_TextBox.MouseUp
        ReviewCommandEnabling()
    End Sub

    Private Sub m_TextBox_Event_SelecttionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_TextBox.Event_SelecttionChanged
        ReviewCommandEnabling()
    End Sub


    Private Sub m_TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_TextBox.TextChanged
        ' Do  not set the formated text here - if done, the formatted text will loose marker

        If Text = "" Then
            m_sLastFormatterText = Text
        Else
            'B0589
            Select Case m_TextBoxMode
                Case ETextBoxMode.Float
                    'B1659
                    If IsFloat(Me.Text) <> "" Then
                        SetTextWithoutOldCopies(m_sLastFormatterText)
                    Else
                        m_sLastFormatterText = Text
                    End If
                Case ETextBoxMode.Int
                    If IsInt(Me.Text) <> "" Then
                        SetTextWithoutOldCopies(m_sLastFormatterText)
                    Else
                        m_sLastFormatterText = Text
                    End If
                Case ETextBoxMode.Text
                    'B3850 - need to update m_sLastFormatterText for Text Mode 
                    m_sLastFormatterText = Text

            End Select
        End If

        ' Runs in every mode, after any restore, so height, listeners and command states see the
        ' final text.
        ResetPreferedHeight()
        OnTextChangedConditionaly()
        ReviewCommandEnabling()
    End Sub
    Private Sub m_TextBox_Event_QueryText(ByVal sender As Object, ByVal e As CEventArgs_QueryText) Handles m_TextBox.Event_QueryText
        OnQueryText(e)
    End Sub


    Private Sub m_TextBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles m_TextBox.GotFocus
        Event_GotFocus()
        ReviewCommandEnabling()
    End Sub
End Class
End Namespace
