' Compiled only when isClient is 1, which this line sets. A text box that reports user edits,
' left-button presses and navigation input to g_MacroManager as "NewText", "Focus" and "Navigate"
' acts, and plays those acts back through DoAct. Text set by code is not reported, and the last
' text set by code or accepted by validation is kept, so p_bIsTextBeingEditedByUser can spot a
' pending user edit. Arrow, Home, End, Return and wheel input become Navigation values raised
' through Event_Navigate once the caret can't move further inside the text. With an empty
' BackColor the box follows its parent's back color, and Rennder draws the text onto a Graphics
' through CTextLayout.
#Const isClient = 1
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports IXTETO.general
Imports IXTETO.Macro
Imports TestScript
Namespace UI_General
#If (isClient = 1) Then
Friend Class CText : Inherits TextBox : Implements IWinName, IActor, IRender, ITearDown
    ''' <summary>
    ''' Last text seen without a tab; OnTextChanged restores it when a QueryText handler blocks a
    ''' text containing a tab.
    ''' </summary>
    Private m_sText As String = ""
    Friend Event Event_QueryText As EventType_QueryText
    Friend Event Event_SelecttionChanged As EventType_NoArgs
    Private m_bInProc As Boolean = False
    Private m_bPrintingInProc As Boolean = False
    Public Event Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate)
    Private m_sWinName As String = Nothing
    ''' <summary>
    ''' When True, OnKeyPress marks each key press handled, so typed characters are not inserted;
    ''' setting Text from code still works.
    ''' </summary>
    Private m_bNoUserChange As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so c_parent_BackColorChanged follows whichever control is the current
    ''' parent.
    ''' </summary>
    Private WithEvents c_parent As Control
    ''' <summary>
    ''' True while the last BackColor assigned through the override was Color.Empty;
    ''' UpatedEmptyBackColor then copies the parent's color.
    ''' </summary>
    Private m_bBackColorEmpty As Boolean = False
    ''' <summary>
    ''' When True, Return inserts a line break at the selection instead of going on to the form.
    ''' </summary>
    Private m_bAbsorbsReturn As Boolean = False
    ''' <summary>
    ''' When True, a multiline box still raises a Ret navigation on Return.
    ''' </summary>
    Private m_bIssueMultiLineRetNav As Boolean = False
    Private m_RenderInfo As New CRenderInfo(Me)
    ''' <summary>
    ''' True only inside the Text setter, so OnTextChanged skips reporting "NewText" for text set by
    ''' code.
    ''' </summary>
    Private m_bTextAlteringProgramatically As Boolean = False
    Private m_bEntered As Boolean
    Private m_bFocussed As Boolean = False
    ''' <summary>
    ''' Set by the Text setter and by OnValidated; p_bIsTextBeingEditedByUser compares the current
    ''' text against it.
    ''' </summary>
    Private m_sLastApprovedText As String = ""

    Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size
        Return MyBase.GetPreferredSize(proposedSize)
    End Function

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
    End Sub

    Public Overrides Property SelectionLength() As Integer
        Get
            Return MyBase.SelectionLength
        End Get
        Set(ByVal value As Integer)
            MyBase.SelectionLength = value
        End Set
    End Property

    Protected Overrides Sub [Select](ByVal directed As Boolean, ByVal forward As Boolean)
        MyBase.Select(directed, forward)
    End Sub

    Public Overrides Property SelectedText() As String
        Get
            Return MyBase.SelectedText
        End Get
        Set(ByVal value As String)
            MyBase.SelectedText = value
        End Set
    End Property

    Public Sub New()
        BackColor = Color.White
    End Sub

    Public Property p_bIssueMultiLineRetNav() As Boolean
        Get
            Return m_bIssueMultiLineRetNav
        End Get
        Set(ByVal value As Boolean)
            m_bIssueMultiLineRetNav = value
        End Set
    End Property

    Public Property p_bAbsorbsReturn() As Boolean
        Get
            Return m_bAbsorbsReturn
        End Get
        Set(ByVal value As Boolean)
            m_bAbsorbsReturn = value
        End Set
    End Property

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
            ' UpatedEmptyBackColor writes through MyBase.BackColor, which bypasses this setter, so
            ' the flag stays True and later parent color changes keep being followed.
            If value = Color.Empty Then
                m_bBackColorEmpty = True
                UpatedEmptyBackColor()
            Else
                m_bBackColorEmpty = False
            End If
        End Set
    End Property

    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        c_parent = Me.Parent
        UpatedEmptyBackColor()
    End Sub

    Private Sub UpatedEmptyBackColor()
        ' Does nothing until the box has a parent; OnParentChanged calls it again once one is set.
        If Not (c_parent Is Nothing) And m_bBackColorEmpty Then
            MyBase.BackColor = c_parent.BackColor
        End If
    End Sub

    Private Sub c_parent_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_parent.BackColorChanged
        UpatedEmptyBackColor()
    End Sub

    Friend ReadOnly Property p_sWinName() As String
        Get
            Return m_sWinName
        End Get
    End Property

    Public Property p_bNoUserChange() As Boolean
        Get
            Return m_bNoUserChange
        End Get
        Set(ByVal value As Boolean)
            m_bNoUserChange = value
        End Set
    End Property

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' The base still runs, so KeyPress handlers see the key even when it is blocked.
        If m_bNoUserChange Then
            e.Handled = True
        End If
        MyBase.OnKeyPress(e)
    End Sub

    Public Sub ClearWinName() Implements IWinName.ClearWinName
        g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub

    Public Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        g_MacroManager.RegisterWindow(Me, sWinName)
    End Sub

    ''' <summary>
    ''' "NewText" sets Text through the override, so the played text is not reported again and
    ''' becomes the approved text. "Navigate" goes through OnNavigate, which reports the act again
    ''' and raises Event_Navigate. A failed "Focus" is only logged at verbose level, and unknown ids
    ''' return "Command not recognized.".
    ''' </summary>
    Public Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String Implements IActor.DoAct
        Dim sRet As String = ""
        Dim argText As CActArg_Text
        Dim argNav As CActArg_Navigate
        Select Case idAct
            Case "NewText"
                argText = CType(arg, CActArg_Text)
                Text = argText.p_sText
            Case "Focus"
                If Not FocusOn(Me) Then
                    g_Log.Log("General", ell.Verbose, "Focus failed in CText")
                End If
            Case "Navigate"
                argNav = CType(arg, CActArg_Navigate)
                OnNavigate(argNav.m_Nav)
            Case Else
                sRet = "Command not recognized."
        End Select
        Return sRet
    End Function

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Message &H201 is reported as a "Focus" act with the current text before the base handles
        ' it.
        If m.Msg = &H201 Then
            g_MacroManager.AddActorAct(m_sWinName, "Focus", New CActArg_Text(Text))
        End If
        MyBase.WndProc(m)
    End Sub

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' The flag makes OnTextChanged skip reporting, and the value becomes the approved text
            ' only after the base assignment has finished.
            m_bTextAlteringProgramatically = True
            MyBase.Text = value
            m_bTextAlteringProgramatically = False
            m_sLastApprovedText = value
        End Set
    End Property

    Public ReadOnly Property p_bIsTextBeingEditedByUser() As Boolean
        Get
            ' Both parts are evaluated. For example, after code sets "abc" and the user types
            ' "abcd" while the box is entered, this gives True; after validation, or once focus
            ' has left, it gives False.
            Return Not (Text = m_sLastApprovedText) And m_bEntered
        End Get
    End Property

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        ' Set before the base call, so Enter handlers already see the box as entered.
        m_bEntered = True
        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        ' Cleared after the base call, so Leave handlers still see the box as entered.
        m_bEntered = False
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        m_bFocussed = True
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        m_bFocussed = False
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnValidating(e)
    End Sub

    Protected Overrides Sub OnValidated(ByVal e As System.EventArgs)
        MyBase.OnValidated(e)
        ' Once validation has passed, the current text counts as approved and no longer as an edit
        ' in progress.
        m_sLastApprovedText = Text
    End Sub

    ''' <summary>
    ''' Reports the act first and then raises Event_Navigate. DoAct, the wheel and key paths all
    ''' come through here.
    ''' </summary>
    Protected Overridable Sub OnNavigate(ByVal Nav As Navigation)
        g_MacroManager.AddActorAct(p_sWinName, "Navigate", New CActArg_Navigate(Nav))
        RaiseEvent Event_Navigate(Me, New CEventArgs_Navigate(Nav))
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Only wheel deltas that map to a navigation are raised; the base still scrolls the text
        ' in either case.
        Dim nav As Navigation = Navigation.FromMouseWheelDelta(e.Delta)
        If nav.m_NavType <> ENavType.None Then
            OnNavigate(nav)
        End If
        MyBase.OnMouseWheel(e)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As Keys) As Boolean
        ' Keys the base handles are consumed, except Tab, which always goes on to the navigation
        ' mapping below.
        If keyData <> Keys.Tab AndAlso MyBase.ProcessCmdKey(msg, keyData) Then
            Return True
        End If
        Dim nav As Navigation = Navigation.Make(keyData)
        ' Each case cancels its navigation by setting it to None while the caret can still move
        ' inside the text, so the key then edits the box normally. Only a caret at the edge lets
        ' the navigation leave the box.
        If nav.m_NavType <> ENavType.None Then
            Select Case nav.m_NavType
                Case ENavType.Up
                    If Multiline And GetLineFromCharIndex(SelectionStart + SelectionLength) <> 0 Then
                        nav.m_NavType = ENavType.None
                        ' When the whole text is selected, the selection collapses to the start,
                        ' so the next press of the same key can navigate.
                        If SelectionLength = Text.Length Then
                            SelectionLength = 0
                            SelectionStart = 0
                        End If
                    End If
                Case ENavType.Down
                    If Multiline And GetLineFromCharIndex(SelectionStart) < GetLineFromCharIndex(Text.Length) Then
                        nav.m_NavType = ENavType.None
                    End If
                Case ENavType.Left
                    ' Left navigates only from position 0 with no selection.
                    If SelectionLength <> 0 Or SelectionStart <> 0 Then
                        nav.m_NavType = ENavType.None
                        If SelectionLength = Text.Length Then
                            SelectionLength = 0
                            SelectionStart = 0
                        End If
                    End If
                Case ENavType.Right
                    ' Right navigates only with the caret at the end of the text and nothing
                    ' selected.
                    If SelectionLength <> 0 Or SelectionStart < Text.Length Then
                        nav.m_NavType = ENavType.None
                    End If
                Case ENavType.Ret
                    ' A single-line box raises Ret on every Return, and a multiline box does so
                    ' only when p_bIssueMultiLineRetNav is set.
                    If Not Multiline Or m_bIssueMultiLineRetNav Then
                        OnNavigate(nav)
                    End If
                    If m_bAbsorbsReturn Then
                        ' Replaces the selection with a line break. For "abcdef" with start 2 and
                        ' length 2, the result is "ab" + CrLf + "ef", and the caret goes to 4,
                        ' after the two break characters. Each Text assignment overwrites the
                        ' approved text, so the saved value is put back to keep this counted as a
                        ' user edit, and one "NewText" act is reported for the final text.
                        Dim iStart As Integer = SelectionStart
                        Dim iLength As Integer = SelectionLength
                        Dim sOld As String = Text
                        Dim sApproved As String = m_sLastApprovedText
                        Text = sOld.Substring(0, iStart)
                        Text = Text & vbCrLf
                        If iStart + iLength < sOld.Length Then
                            Text = Text & sOld.Substring(iStart + iLength)
                        End If
                        SelectionStart = iStart + 2
                        m_sLastApprovedText = sApproved
                        g_MacroManager.AddActorAct(m_sWinName, "NewText", New CActArg_Text(Text))
                        Return True
                    End If
                    ' Inside a form, returning False lets Return go on to normal key processing;
                    ' with no form, the key is consumed.
                    If FindForm() IsNot Nothing Then
                        Return False
                    End If
                    Return True
                Case ENavType.Nd
                    ' ENavType.Nd navigates only when the caret is already at the end with nothing
                    ' selected.
                    If SelectionLength > 0 Or SelectionStart < Text.Length Then
                        nav.m_NavType = ENavType.None
                    End If
                Case ENavType.Home
                    ' Home navigates only when the caret is already at 0 with nothing selected.
                    If SelectionLength > 0 Or SelectionStart > 0 Then
                        nav.m_NavType = ENavType.None
                    End If
            End Select
            ' Navigations that were not cancelled are raised, and the key is consumed.
            If nav.m_NavType <> ENavType.None Then
                OnNavigate(nav)
                Return True
            End If
        End If
        Return False
    End Function

    Protected Sub OnQueryText(ByVal e As CEventArgs_QueryText)
        RaiseEvent Event_QueryText(Me, e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' Text with a tab is offered to Event_QueryText instead of the base TextChanged. If a
        ' handler sets m_bBlock, assigning the saved tab-free text re-enters this method, which
        ' raises TextChanged and keeps m_sText. Control then returns here and reports the restored
        ' text as "NewText", because the setter has already cleared the programmatic flag.
        If Text.IndexOf(ControlChars.Tab) >= 0 Then
            Dim args As New CEventArgs_QueryText
            args.m_sText = Text
            OnQueryText(args)
            If args.m_bBlock Then
                Text = m_sText
            End If
        Else
            m_sText = Text
            MyBase.OnTextChanged(e)
        End If
        If Not m_bTextAlteringProgramatically Then
            ' User edits, including text left with a tab, are reported with the full current text.
            g_MacroManager.AddActorAct(m_sWinName, "NewText", New CActArg_Text(Text))
        End If
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        ' Collapsing and then selecting all leaves the whole text selected after every resize.
        ' Mono sizes the text's view in the SizeChanged event, after OnResize, and scrolls to the
        ' caret in steps of a third of the view's width, which never ends under 3 pixels, so the
        ' selection is made here and only once the box has a real width.
        If ClientSize.Width >= 3 Then
            Me.Select(0, 0)
            Me.SelectAll()
        End If
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As System.EventArgs)
        MyBase.OnLocationChanged(e)
    End Sub

    Public Sub Rennder(ByVal g As Graphics, ByVal offset As EOffset) Implements IRender.Rennder
        Dim rect As Rectangle
        Dim rgnOldClip As Region
        Dim layout As CTextLayout
        ' With EOffset.Location, drawing is shifted to the box's place in its parent's
        ' coordinates, and the shift is undone at the end so the caller's transform is left
        ' unchanged.
        If offset = EOffset.Location Then
            g.TranslateTransform(Location.X, Location.Y, MatrixOrder.Prepend)
        End If
        rect = New Rectangle(0, 0, Width, Height)
        ' The clip is limited to the box's own size while drawing; the previous clip is put back
        ' afterwards, and the Region that g.Clip returned is disposed.
        rgnOldClip = g.Clip
        g.SetClip(rect)
        layout = New CTextLayout
        ' The text is laid out with the font height as its line height and wrapped to the box's
        ' width.
        layout.SetText(Text, g, Font, Font.Height, Width)
        layout.Rennder(g, New Point(0, 0), New Size(Width, Height), m_RenderInfo)
        g.Clip = rgnOldClip
        rgnOldClip.Dispose()
        If offset = EOffset.Location Then
            g.TranslateTransform(-Location.X, -Location.Y, MatrixOrder.Prepend)
        End If
    End Sub

    ''' <summary>
    ''' Tears down the render info created with this box.
    ''' </summary>
    Public Sub DoTearDown() Implements ITearDown.DoTearDown
        TearDownValue(m_RenderInfo)
    End Sub
End Class
#End If
End Namespace
