' Implements an abstract paragraph control for a page: it hosts one height-controlled data control
' next to or below a name label and a hint, and handles layout, minimizing, the selection border,
' mouse resizing, column-split dragging, key navigation, printing and test-script actions. The
' owning page is held in m_pageParent, and its p_paras container (WParas) holds the column split
' positions, split rollover and separator settings that every paragraph shares. SetParrent and
' then SetLayout_Control are expected before Reformat, because layout and many event handlers
' dereference the page and the hosted control. Mouse drags follow a fixed cycle: OnMouseDown
' starts a drag and captures the mouse, OnMouseMove applies it, and OnMouseUp ends it and tells
' the page.
Imports IXTETO.general.modGeneral
Imports IXTETO.general

Namespace UI_Page
Friend MustInherit Class CPara
    Inherits CNamed
    Implements general.IUpdateBubbleConsumer


    ''' <summary>
    ''' The hosted data control. It is declared WithEvents so that its Event_PreferredHeightChanged
    ''' reaches c_data_Event_PreferredHeightChanged. SetLayout_Control sets it;
    ''' SetLayoutControl_ToNothing and DoTearDown clear it.
    ''' </summary>
    Private WithEvents c_MyConttrol As IXTETO.UI_General.IHeightControled
    ''' <summary>
    ''' The hosted control's p_control, cached when SetLayout_Control runs. SetToolTip uses it.
    ''' </summary>
    Private WithEvents c_MyControl_Control As Control
    ''' <summary>
    ''' After base teardown, this drops the page and hosted-control references, so p_parasParent
    ''' returns Nothing from then on.
    ''' </summary>
    Public Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        m_pageParent = Nothing
        c_MyConttrol = Nothing
        c_MyControl_Control = Nothing
    End Sub
    ''' <summary>
    ''' Gives a window-name fragment built from the creation stamp, for example stamp 7 gives
    ''' "Para7". It asserts that a positive stamp was assigned first.
    ''' </summary>
    Public ReadOnly Property p_sWinNameBit() As String
        Get
            gAssert(m_iCreationStamp > 0, "")
            Return "Para" & Me.m_iCreationStamp.ToString
        End Get
    End Property
    ''' <summary>
    ''' The default design update reports OK and leaves Changed untouched; subclasses override it.
    ''' </summary>
    Public Overridable Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As EChanged) As general.ETryOpenResult
        Return ETryOpenResult.OK
    End Function
    Public Overridable Sub Event_AddedToParent()
    End Sub

    'rendering
    Private m_bShowSelectionBorder As Boolean = True
    ''' <summary>
    ''' Setting the current value returns at once and skips the border reset and refresh. Otherwise
    ''' the border is recomputed from both the selection and this flag.
    ''' </summary>
    Public Property p_bShowSelection() As Boolean
        Get
            Return m_bShowSelectionBorder
        End Get
        Set(ByVal Value As Boolean)
            If m_bShowSelectionBorder = Value Then Return
            m_bShowSelectionBorder = Value
            EnsureBorderConforms()
            Refresh()
        End Set
    End Property

    Public Overridable ReadOnly Property p_ToolTipDesc() As general.CToolTipDesc
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Sub Event_Closing()
    End Sub

    ''' <summary>
    ''' Assigned from outside this class. It stays 0 until set, which p_sWinNameBit asserts against.
    ''' </summary>
    Friend m_iCreationStamp As Int32 = 0
    ''' <summary>
    ''' Caches the hosted control's preferred height at the end of each Reformat that has a hosted
    ''' control.
    ''' </summary>
    Private m_iPrefferedHeight As Int32 = 0
    Private m_MinimizedState As EMinimizedState = EMinimizedState.MAximized
    Protected Overridable Sub Event_MinimizeStateChanged()
    End Sub
    Public Overridable Sub Event_Selected()
    End Sub
    Public Overridable Sub Event_DeSelected()
    End Sub
    ''' <summary>
    ''' A real change hides both the child controls and the paragraph itself when minimized, and
    ''' shows both otherwise. It then runs the subclass hook and asks the paras container to
    ''' reformat, so neighbouring paragraphs move to close or open the space.
    ''' </summary>
    Public Property p_MinimizedState() As EMinimizedState
        Get
            Return Me.m_MinimizedState
        End Get
        Set(ByVal Value As EMinimizedState)
            If Me.m_MinimizedState <> Value Then
                m_MinimizedState = Value
                p_bControlsHidden = (Value = EMinimizedState.Minimized)
                p_bIsHiddenFromView = (Value = EMinimizedState.Minimized)
                Event_MinimizeStateChanged()

                'repaint req below
                If p_parasParent IsNot Nothing Then
                    p_parasParent.Reformat()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Test-script and macro entry point, where an empty return string means success. "CheckState"
    ''' with k_sCheckStateType_ParaMenu serializes the context menu state into bufferAck; any other
    ''' check type returns an error message. Ids not handled here go to the base class.
    ''' </summary>
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
        Select Case idAct
            Case "CheckState"
                Dim ct As TestScript.CActArg_Text = CType(arg, TestScript.CActArg_Text)
                Select Case ct.p_sText0
                    Case k_sCheckStateType_ParaMenu
                        bufferAck = UI_General.modUI_General.MakeContextMenuStateCheck(ContextMenuStrip).MakeBuffer
                        Return ""
                    Case Else
                        Return "Checkstate type '" & ct.p_sText0 & "' not recognized."
                End Select

            Case "Navigate"
                Dim ct As Macro.CActArg_Navigate = CType(arg, Macro.CActArg_Navigate)
                ' Act_Navigate records this act in the macro manager before raising navigation, so
                ' a replayed navigation is recorded again.
                Act_Navigate(ct.m_Nav, ct.m_NavSource)

            Case Else
                Return MyBase.DoAct(idAct, arg, bufferAck)
        End Select
        Return ""
    End Function


    ''' <summary>
    ''' The flag bits choose which sub-states are added, label first and then hint. For example,
    ''' passing only ParaNames adds just p_sLabel.
    ''' </summary>
    Friend Overridable Overloads Function MakeCheckState(ByVal PageStateBit As EPageStateBit) As TestScript.CCheckState
        Dim r As TestScript.CCheckState = New TestScript.CCheckState("Para", Nothing)
        If ((PageStateBit And EPageStateBit.ParaNames) <> 0) Then r.AddSubState(p_sLabel, 0)
        If (PageStateBit And EPageStateBit.ParaHints) <> 0 Then r.AddSubState(p_sHint, 0)
        Return r
    End Function
    ''' <summary>
    ''' The parameterless form includes every sub-state by passing EPageStateBit.All.
    ''' </summary>
    Friend Overrides Function MakeCheckState() As TestScript.CCheckState
        Return MakeCheckState(EPageStateBit.All)
    End Function
    Friend Overridable ReadOnly Property p_iPrefferedHeight() As Integer
        Get
            Return m_iPrefferedHeight
        End Get
    End Property
    Friend Overridable Function PrintPage(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As EPrintPrepState
        ' Shifts the page graphics right by the paragraph's X before rendering, which is why
        ' Rennder is called with EOffset.None.
        PageContext.m_graphics.TranslateTransform(Location.X, 0, Drawing2D.MatrixOrder.Prepend)


        ' The paragraph prints if its whole height fits in the space left, or if the page is
        ' fresh, so an oversized paragraph still prints at a page top. For example, height 120
        ' with 80 remaining is skipped, unless the page is at its top.
        If (Height <= PageContext.p_iPageHeightRemaining Or PageContext.m_PageTop = EPageTop.Yes) Then
            Rennder(PageContext.m_graphics, EOffset.None)
            PageContext.MoveNextPrintY(Height)
            Return EPrintPrepState.Visible
        End If

        ' When the paragraph is skipped, the horizontal shift is undone so the caller can retry on
        ' the next page with clean graphics.
        PageContext.m_graphics.TranslateTransform(-Location.X, 0, Drawing2D.MatrixOrder.Prepend)

        'not printed, not enough room
    End Function
    Friend Overridable Sub PrePrint(ByVal PrePrintCmd As EPrePrintCmd, ByVal PrePrintDetail As CPrePrintDetail)
    End Sub
    Private m_DisplayStyle As UI_General.EDisplayStyle
    ''' <summary>
    ''' The display style always comes from the owning page, and defaults to Screen with no page.
    ''' Assigning it goes to gStop.
    ''' </summary>
    Friend Overrides Property p_DisplayStyle() As UI_General.EDisplayStyle
        Get
            If m_pageParent IsNot Nothing Then
                Return m_pageParent.p_DisplayStyle
            End If
            Return UI_General.EDisplayStyle.Screen
        End Get
        Set(ByVal Value As UI_General.EDisplayStyle)
            gStop()
        End Set
    End Property

    Private m_bEditableName As Boolean = False
    Private m_bEditableHint As Boolean = False

    ''' <summary>
    ''' Subclasses turn on in-place editing of the name or hint here. OnMouseDown tests both flags
    ''' before it starts an edit.
    ''' </summary>
    Protected Sub SetNameAndHintEditablity(ByVal bName As Boolean, ByVal bHint As Boolean)
        m_bEditableName = bName
        m_bEditableHint = bHint
    End Sub

    ''' <summary>
    ''' After base handling, this reformats and tells the page only if the paragraph's height
    ''' actually changed.
    ''' </summary>
    Public Overrides Sub Event_MightNeedResize()
        MyBase.Event_MightNeedResize()
        ReformatWithResizeRequest()
    End Sub

    ''' <summary>
    ''' Label validation is delegated to the owning page, so m_pageParent must be set.
    ''' </summary>
    Protected Overrides Function IsPotentialLabelVallid(ByVal sName As String) As String
        Return m_pageParent.IsParaLabelValid(sName)
    End Function
    Friend Overrides Sub OnNameOrHintChangedByUserEdit()
        MyBase.OnNameOrHintChangedByUserEdit()
        m_pageParent.OnNameOrHintChangedByUserEdit()
    End Sub



    ''' <summary>
    ''' Forwards navigation to the container without recording it in the macro manager, unlike
    ''' Act_Navigate.
    ''' </summary>
    Protected Overridable Sub OnNavigate(ByVal e As UI_General.CEventArgs_Navigate)
        p_parasParent.Event_ParaRequestsNavigation(Me, e.m_Navigation, e.m_NavSource)
    End Sub

    '////////////////////////  paragraph furniture
    Public Overridable Function SetFocusFrom(ByVal df As EDirectionFrom) As Boolean
        ' The direction is not used here. Focus goes to the subclass's focus target if there is
        ' one, otherwise to the paragraph itself.
        If p_controlFocusTarget IsNot Nothing Then
            Return FocusOn(p_controlFocusTarget)
        End If
        Return FocusOn(Me)
    End Function
    Friend Overridable ReadOnly Property p_controlPanel() As Control
        Get

            Return Nothing
        End Get
    End Property
    Friend Overridable ReadOnly Property p_controlFocusTarget() As Control

        Get

            Return Nothing
        End Get
    End Property
    Private Sub Act_Navigate(ByVal Nav As UI_General.Navigation, ByVal NavSource As UI_General.ENavSource)
        ' The act is recorded before navigation is raised, so the recorded sequence matches the
        ' order of effects. p_parasParent must not be Nothing.
        Macro.Macro.g_MacroManager.AddActorAct(p_sWinName, "Navigate", New Macro.CActArg_Navigate(Nav, NavSource))

        'raise logic
        p_parasParent.Event_ParaRequestsNavigation(Me, Nav, NavSource)
    End Sub

    ''' <summary>
    ''' Maps a key to a navigation, but only while the paragraph itself has focus. Down is rewritten
    ''' to Tab, so the down arrow moves on like Tab, while Ret, Up and Esc pass through unchanged.
    ''' Other navigation types return False and fall through to Windows.
    ''' </summary>
    Private Function Act_ProcessCmdKey(ByVal keydata As System.Windows.Forms.Keys) As Boolean
        Act_ProcessCmdKey = False
        Dim Nav As UI_General.Navigation = UI_General.Navigation.Make(keydata)
        If Nav.m_NavType <> UI_General.ENavType.None AndAlso p_bIsFocused Then
            Select Case Nav.m_NavType
                Case UI_General.ENavType.Tab, UI_General.ENavType.Down
                    Nav.m_NavType = UI_General.ENavType.Tab
                    Act_Navigate(Nav, UI_General.ENavSource.NonSpecific)
                    Return True


                Case UI_General.ENavType.Ret
                    Act_Navigate(Nav, UI_General.ENavSource.NonSpecific)
                    Return True

                Case UI_General.ENavType.Up
                    Act_Navigate(Nav, UI_General.ENavSource.NonSpecific)
                    Return True

                Case UI_General.ENavType.Esc
                    Act_Navigate(Nav, UI_General.ENavSource.NonSpecific)
                    Return True
            End Select
        End If
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'user pressed a key

        'return true to say handled, false for windows to handle
        ProcessCmdKey = False
        ' The base class and child handling get the key first. Only keys it leaves unhandled reach
        ' paragraph navigation.
        If Not MyBase.ProcessCmdKey(msg, keyData) Then


            Return Act_ProcessCmdKey(keyData)
        End If
        Return True
    End Function

    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            ' These five keys are claimed as input keys so they reach ProcessCmdKey instead of
            ' being consumed by dialog key processing.
            Case Keys.Down, Keys.Tab, Keys.Return, Keys.Escape, Keys.Up
                Return True

            Case Else
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function


    ''' <summary>
    ''' Returns the paragraph's position as reported by the paras container. This needs a parent
    ''' page.
    ''' </summary>
    Friend Function GetIndex() As Integer
        Return p_parasParent.GetParaIndex(Me)
    End Function
    Friend Overridable ReadOnly Property p_bIsParaCmdAlowed() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
    End Sub

    Friend Overridable Sub OnCmdManagementChanged()
    End Sub
#Region "title,hints,rollouts"
    ''' <summary>
    ''' Set when a mouse button is released while the paragraph is selected, and cleared whenever
    ''' selection changes. Name and hint editing in OnMouseDown require it, so the first click
    ''' selects and a later click edits.
    ''' </summary>
    Private m_bMouseRaisedOnSelection As Boolean = False
    Protected Overrides Sub Event_c_lblHint_MouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If p_IsSellected Then m_bMouseRaisedOnSelection = True
    End Sub

    Protected Overrides Sub Event_c_rteHint_Event_PreferredHeightChanged(ByVal e As System.EventArgs)
        ' A change in the hint's preferred height changes the paragraph's height, so the page
        ' reflows.
        m_pageParent.OnReformatRequestedByContents(New EventArgs)
    End Sub

    Protected Overrides Sub Event_c_lblName_MouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The furniture hook runs only if focus actually moved to the paragraph.
        If FocusOn(Me) Then
            Event_MouseDownOnParagraphFurniature(e.Button)
        End If
    End Sub
    Protected Overrides Sub Event_c_lblName_MouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If p_IsSellected Then m_bMouseRaisedOnSelection = True
    End Sub



    ''' <summary>
    ''' Set by SetParrent. OnEnter, the p_IsSellected setter, DrawFurniture and the edit-validation
    ''' members dereference it without checking it.
    ''' </summary>
    Friend m_pageParent As WPage_Paras 'page that owns this para
    Friend m_contextVal As Object
#Region "selection styles"
    Private m_BorderStyle_Desired As System.Windows.Forms.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle

#End Region  'selection styles
#Region "look on paras"
    Private m_bAutoSize As Boolean = False
    Private m_bResizable As Boolean = True
    ''' <summary>
    ''' True from StartDragingResize until the mouse is released.
    ''' </summary>
    Private m_bResizing As Boolean = False
    ''' <summary>
    ''' The column split being dragged, or None. OnMouseUp and any button-less mouse move reset it.
    ''' </summary>
    Private m_DraggingSplit As EDraggableSplit = EDraggableSplit.None
    Private m_NameLabling As ENameLabeling = ENameLabeling.None
    Private m_MostRecentButton_Down As MouseButtons = MouseButtons.None
    ''' <summary>
    ''' Selects side-by-side (columns) or top-down (stacked) layout. It is set by SetLayout_Control
    ''' and read by every cell-rectangle and layout member.
    ''' </summary>
    Protected m_layout As IXTETO.UI_Clause.EParaLayout = IXTETO.UI_Clause.EParaLayout.SideBySide

    Public Property p_NameLabeling() As ENameLabeling
        Get
            Return m_NameLabling
        End Get
        Set(ByVal Value As ENameLabeling)
            m_NameLabling = Value
        End Set
    End Property
    Friend ReadOnly Property p_CmdMngr_Reposatory() As UI_Commands.CCmdManager_Repository
        Get
            Return m_pageParent.p_CmdMngr_Reposatory
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when there is no page. Members that touch the container mostly check this
    ''' first.
    ''' </summary>
    Friend ReadOnly Property p_parasParent() As WParas
        Get
            If m_pageParent IsNot Nothing Then
                Return m_pageParent.p_paras
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Column splits show only in side-by-side layout, and only when the container turns them on.
    ''' </summary>
    Friend ReadOnly Property p_bIsColSplitsVisible() As Boolean
        Get
            Return p_parasParent IsNot Nothing AndAlso (p_parasParent.p_bColumnSplitsVisible And m_layout = IXTETO.UI_Clause.EParaLayout.SideBySide)
        End Get
    End Property
    Friend Property p_bResizable() As Boolean
        Get
            Return m_bResizable
        End Get
        Set(ByVal Value As Boolean)
            ' The bottom margin depends on resizability, so margins are reviewed whenever this
            ' changes.
            m_bResizable = Value
            Revew_Margins()
        End Set
    End Property
    Public Property p_bAutoSize() As Boolean
        Get
            ' Reports autosize only when the paragraph is also resizable. For example, a stored
            ' autosize of True with m_bResizable False reads False.
            Return m_bResizable And m_bAutoSize
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Only ever raises the bottom margin: to at least 10 when the user can resize, which leaves
    ''' room for the drag strip that OnMouseDown finds in the bottom 10 pixels, otherwise to at
    ''' least 4. For example, 6 becomes 10 when resizable and stays 6 when not, and 2 becomes 4.
    ''' </summary>
    Friend Overridable Sub Revew_Margins()
        If p_bCanBeResized_ByUser AndAlso p_iBottomMargin < 10 Then
            p_iBottomMargin = 10
        End If
        If p_iBottomMargin < 4 Then
            p_iBottomMargin = 4
        End If
    End Sub
    Friend ReadOnly Property p_bColSplitsAreDraggable() As Boolean
        Get
            Return p_parasParent IsNot Nothing AndAlso p_parasParent.m_bColSplitsDraggable
        End Get
    End Property
    Friend ReadOnly Property p_bIsSeparatorVisible() As Boolean
        Get
            Return p_parasParent IsNot Nothing AndAlso p_parasParent.p_bSeparatorsVisible
        End Get
    End Property
    Friend Overridable ReadOnly Property p_IsVallid() As Boolean
        Get
            Return True
        End Get
    End Property
    Friend ReadOnly Property p_BorderStyleSupported() As Boolean
        Get
            Return False
        End Get
    End Property
    Private Sub EnsureDataControlBorder()
    End Sub
    Public ReadOnly Property p_MyConttrol() As UI_General.IHeightControled
        Get
            Return c_MyConttrol
        End Get
    End Property
    Friend Sub Set_ControlHeight(ByVal iHeight As Int32)
        ' This is ignored when there is no hosted control or the hosted control reports that it
        ' cannot resize.
        If c_MyConttrol IsNot Nothing AndAlso c_MyConttrol.p_bIsResizeAvailable Then
            c_MyConttrol.p_control.Height = iHeight
        End If
    End Sub
    Public ReadOnly Property p_bCanBeDragSized_ByUser() As Boolean
        Get
            ' Drag sizing needs resizability without autosize, since autosize would override the
            ' dragged height.
            Return m_bResizable And Not m_bAutoSize
        End Get
    End Property
    Public ReadOnly Property p_bCanBeResized_ByUser() As Boolean
        Get
            Return m_bResizable
        End Get
    End Property
    Public ReadOnly Property p_bHasAnInherentSize() As Boolean
        Get
            Return Not m_bResizable
        End Get
    End Property


    Private Sub EndDragingSplit()
        m_pageParent.OnParaDragResizeEnded()
    End Sub
    Private Sub EndDragingResize()
        m_pageParent.OnParaDragResizeEnded()
    End Sub

    ''' <summary>
    ''' The height is clamped to a 5-pixel minimum, so a drag above the paragraph top (for example a
    ''' proposed -3) gives 5. The page then reflows and repaints straight away so the drag shows
    ''' live.
    ''' </summary>
    Friend Overridable Sub Event_Size_Draged(ByVal iProposedHeight As Int32)
        Dim iNewHeight As Integer = iProposedHeight
        If iNewHeight < 5 Then iNewHeight = 5

        Height = iNewHeight
        m_pageParent.OnReformatRequestedByContents(New EventArgs)
        m_pageParent.Update()
    End Sub

#End Region  'look on paras
    ''' <summary>
    ''' Default indexed property. For example, h 200 with btm(c_lblHint) 150 and p_BottomGap 4 gives
    ''' 54.
    ''' </summary>
    Default Friend ReadOnly Property GetAppropriateResizableControlHeightForTopDown(ByVal h As Int32) As Integer
        Get
            Return h - btm(c_lblHint) + p_BottomGap
        End Get
    End Property
    ''' <summary>
    ''' Margins are reviewed first so the rectangle uses current margins. Side-by-side: the body
    ''' lies between the name and hint splits, for example splits 100 and 300 give X 100 and width
    ''' 200. Top-down: the body runs from the hosted control's top to the bottom edge, which needs
    ''' c_MyConttrol to be set.
    ''' </summary>
    Protected Function GetDataCellRect() As Rectangle
        Revew_Margins()
        GetDataCellRect = New Rectangle
        If m_layout = IXTETO.UI_Clause.EParaLayout.SideBySide Then
            GetDataCellRect.X = p_iSplitName_Col
            GetDataCellRect.Y = p_iTopMargin
            GetDataCellRect.Width = p_iSplit_HintCol - GetDataCellRect.X
            GetDataCellRect.Height = Me.p_VMarginGap - Me.p_VGap
        Else
            GetDataCellRect.X = Me.p_LeftEdge
            GetDataCellRect.Y = c_MyConttrol.p_control.Top
            GetDataCellRect.Width = Me.p_RightEdge - GetDataCellRect.X
            GetDataCellRect.Height = Me.p_BottomEdge - GetDataCellRect.Y
        End If
    End Function
    ''' <summary>
    ''' Side-by-side: the name cell runs from the left edge to the name split, for example left 2
    ''' and split 100 give width 98. Top-down: it takes the name label's top and height across the
    ''' full width.
    ''' </summary>
    Protected Function GetNameCellRect() As Rectangle
        Revew_Margins()
        GetNameCellRect = New Rectangle
        If m_layout = IXTETO.UI_Clause.EParaLayout.SideBySide Then
            GetNameCellRect.X = p_LeftEdge
            GetNameCellRect.Y = p_iTopMargin
            GetNameCellRect.Width = p_iSplitName_Col - p_LeftEdge
            GetNameCellRect.Height = p_VMarginGap - p_VGap
        Else
            GetNameCellRect.X = p_LeftEdge
            GetNameCellRect.Y = c_lblName.Top
            GetNameCellRect.Width = p_RightEdge - GetNameCellRect.X
            GetNameCellRect.Height = c_lblName.Height
        End If
    End Function
    Protected Function GetHintCellRectangle() As Rectangle
        Revew_Margins()
        GetHintCellRectangle = New Rectangle
        If m_layout = IXTETO.UI_Clause.EParaLayout.SideBySide Then
            ' Starting one pixel right of the split keeps the split line out of the hint cell. For
            ' example, split 300 and right edge 500 give X 301 and width 199.
            GetHintCellRectangle.X = p_iSplit_HintCol + 1
            GetHintCellRectangle.Y = p_iTopMargin
            GetHintCellRectangle.Width = Me.p_RightEdge - GetHintCellRectangle.X
            GetHintCellRectangle.Height = Me.p_VMarginGap - Me.p_VGap
        Else
            GetHintCellRectangle.X = Me.p_LeftEdge
            GetHintCellRectangle.Y = c_lblHint.p_control.Top
            GetHintCellRectangle.Width = Me.p_RightEdge - GetHintCellRectangle.X
            GetHintCellRectangle.Height = c_lblHint.p_control.Height
        End If
    End Function
    ''' <summary>
    ''' Does nothing while the paragraph is not on a form. The page is told only when the height
    ''' really changed, which avoids a page reflow when nothing moved.
    ''' </summary>
    Friend Sub ReformatWithResizeRequest()
        If FindForm() Is Nothing Then Return
        Dim iOldHeight As Integer = Me.Height
        Reformat()
        If iOldHeight <> Me.Height Then
            m_pageParent.OnReformatRequestedByContents(New EventArgs)
        End If

    End Sub

#End Region  'title,hints,rollouts
    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)
    End Sub

#Region "para sizing"
    Public Overridable ReadOnly Property p_iMinHeight() As Int32
        Get
            ' A minimized paragraph sets no minimum. In side-by-side layout, the minimum is the
            ' current height.
            If Me.m_MinimizedState <> EMinimizedState.MAximized Then Return 0
            Select Case m_layout
                Case UI_Clause.EParaLayout.SideBySide
                    Return Me.Height
                Case UI_Clause.EParaLayout.TopDown
                    ' A stacked layout reserves the label and hint heights plus ten text lines for
                    ' the data control. For example, overhead 20, label 15, hint 15 and font
                    ' height 13 give 20 + 15 + 15 + 130 = 180. The overhead is the margins' alone:
                    ' after a layout p_TopEdge lies under the body, so p_VOverhead would hold the
                    ' whole height and an autosized paragraph would grow at every reformat.
                    Return Height - p_VMarginGap + c_lblName.p_iPreferredHeight + c_lblHint.p_iPreferredHeight + Font.Height * 10
                Case Else
                    gStop()
            End Select
        End Get
    End Property
#End Region  'para sizing
#Region "reformat"
    ''' <summary>
    ''' The layout helpers return the new paragraph height, which is applied at the end. Maximized
    ''' with a hosted control: lay out by m_layout. Minimized: move the children off to the left and
    ''' shrink to 4 pixels. In any other case the height stays as it is.
    ''' </summary>
    Friend Overrides Sub Reformat()
        Dim iNewTop As Int32 'set in here so can be used in layout height set
        Dim iFontHeight As Integer = Font.Height
        If FindForm() Is Nothing And p_DisplayStyle <> UI_General.EDisplayStyle.Print Then Return 'should go back and fix the cases that have this condition
        Revew_Margins()
        ' Starts at the current height, so a maximized paragraph without a hosted control keeps
        ' its size.
        iNewTop = Me.Height
        If m_MinimizedState = EMinimizedState.MAximized Then
            If c_MyConttrol IsNot Nothing Then
                ' Autosize here means user-resizable on screen. Print output always resets the
                ' hosted control to its preferred height, and the layout helper may then change
                ' only the width.
                Dim bIsAutoSize As Boolean = p_bCanBeResized_ByUser And p_DisplayStyle = UI_General.EDisplayStyle.Screen
                If Not bIsAutoSize Then c_MyConttrol.p_control.Height = c_MyConttrol.p_iPreferredHeight

                Dim Resize As CNamed.EBodyResize
                Resize = CNamed.EBodyResize.WidthOnly
                If bIsAutoSize Then Resize = CNamed.EBodyResize.WidthAndHeight

                Select Case m_layout 'this should be a different method it is so important as to how we layout now
                    Case UI_Clause.EParaLayout.SideBySide
                        iNewTop = ReformatHorizontalNameBodyHint(c_MyConttrol.p_control, p_iSplitName_Col, p_iSplit_HintCol, Resize)

                    Case UI_Clause.EParaLayout.TopDown
                        iNewTop = ReformatVerticalNameBodyHint(c_MyConttrol.p_control, Resize)

                    Case Else
                        gStop()
                End Select
            End If
        ElseIf m_MinimizedState = EMinimizedState.Minimized Then
            'layout hidden controls
            c_lblHint.Left = -10000
            c_lblName.Left = -10000
            If c_MyConttrol IsNot Nothing Then
                c_MyConttrol.p_control.Left = -10000
            End If
            iNewTop = 4 'minimized height
        End If

        ' Uses the height chosen above; the cached preferred height is refreshed afterwards from
        ' the hosted control.
        Me.Height = iNewTop
        If c_MyConttrol IsNot Nothing Then
            m_iPrefferedHeight = c_MyConttrol.p_iPreferredHeight
        End If
    End Sub

    Friend Overridable Sub ReformatToPosition(ByVal iWidth As Int32)
        ' The width is set before Reformat so the layout uses the new width.
        Width = iWidth
        Reformat()
    End Sub
#End Region 'reformat
#Region "creation newdestroy"
    'needed because c_data used in serveral places. consider delay instantiation
    Friend Sub SetLayoutControl_ToNothing()
        ' Calling this again after clearing does nothing. The control is removed from Controls
        ' before it is torn down and disposed.
        If c_MyConttrol Is Nothing Then Return
        Controls.Remove(c_MyConttrol.p_control)
        modGenerlPublic.TearDownAndDispose_ControlTree(c_MyConttrol.p_control)
        c_MyConttrol = Nothing
    End Sub
#End Region  'creation newdestroy
    ''' <summary>
    ''' Must run before anything that uses m_pageParent. It copies the page's hint visibility and
    ''' re-derives margins.
    ''' </summary>
    Friend Sub SetParrent(ByVal pageParent As WPage_Paras)
        m_pageParent = pageParent
        p_IsHintVisible = m_pageParent.m_bAreHintsVisible
        Revew_Margins()
    End Sub
    ''' <summary>
    ''' The inherent-size test uses the resizability in place before this call, because p_bResizable
    ''' is updated from the new control only on the last line. A stacked paragraph with an inherent
    ''' size gets its preferred height before the control is added.
    ''' </summary>
    Friend Overridable Sub SetLayout_Control(ByVal cData As UI_General.IHeightControled, ByVal layout As IXTETO.UI_Clause.EParaLayout, ByVal ParaLayoutFlags As EParaLayoutFlags)
        c_MyConttrol = cData
        c_MyControl_Control = c_MyConttrol.p_control
        m_layout = layout

        If layout = IXTETO.UI_Clause.EParaLayout.TopDown And Me.p_bHasAnInherentSize Then c_MyConttrol.p_control.Height = c_MyConttrol.p_iPreferredHeight
        Controls.Add(c_MyConttrol.p_control)
        p_bResizable = c_MyConttrol.p_bIsResizeAvailable
    End Sub
    Friend Sub SetToolTip(ByVal sTitle As String, ByVal sCaption As String)
        ' The same caption goes on the paragraph, both labels and the hosted control, so hovering
        ' over any part shows it.
        p_ToolTip.ToolTipTitle = sTitle
        If c_lblName IsNot Nothing Then
            p_ToolTip.SetToolTip(c_lblName, sCaption)
        End If
        If Me.c_lblHint IsNot Nothing Then
            p_ToolTip.SetToolTip(c_lblHint, sCaption)
        End If
        p_ToolTip.SetToolTip(Me, sCaption)
        If c_MyControl_Control IsNot Nothing Then
            p_ToolTip.SetToolTip(c_MyControl_Control, sCaption)
        End If
    End Sub


    Private Sub ResizeToPreferredHeight()
        ' The page is asked to reflow only when the paragraph is attached to one.
        If c_MyConttrol Is Nothing Then Return
        c_MyConttrol.p_control.Height = c_MyConttrol.p_iPreferredHeight
        If m_pageParent IsNot Nothing Then
            m_pageParent.OnReformatRequestedByContents(New EventArgs)
        End If
    End Sub
    Private Sub c_data_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_MyConttrol.Event_PreferredHeightChanged
        ' Only paragraphs with an inherent size follow the control's preferred height. Resizable
        ' ones keep their dragged or laid-out height.
        If p_bHasAnInherentSize = False Then Return
        ResizeToPreferredHeight()
    End Sub
    Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As general.EOffset)
        ' With EOffset.Location, furniture is drawn at the paragraph's position in the caller's
        ' coordinates, and the shift is undone afterwards. Prepend applies the shift before any
        ' transform already set.
        MyBase.Rennder(g, offset)
        If offset = EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If
        DrawFurniture(g)
        If offset = EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If
    End Sub
    Private m_bHiden As Boolean = False
    ''' <summary>
    ''' Hidden-from-view also drives Visible, so a minimized paragraph disappears from the page.
    ''' </summary>
    Friend Property p_bIsHiddenFromView() As Boolean
        Get
            Return m_bHiden
        End Get
        Set(ByVal Value As Boolean)
            m_bHiden = Value
            Visible = Not m_bHiden
        End Set
    End Property

    Friend ReadOnly Property m_dbs() As Element.CDataBase
        Get
            Return Me.m_store.m_dbs
        End Get
    End Property

#Region "draw"
    ''' <summary>
    ''' Zero margins and user-painted, double-buffered drawing. ResizeRedraw repaints the whole
    ''' paragraph so the split lines and separator follow size changes.
    ''' </summary>
    Public Sub New(ByVal store As Store.CStore, ByVal NameFontMultiplier As Double, ByVal NameFontStyle As FontStyle)
        MyBase.New(store, NameFontMultiplier, NameFontStyle)
        SetAllMargins(0)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        MyBase.OnVisibleChanged(e)
    End Sub

    Public Overridable Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult Implements general.IUpdateBubbleConsumer.Update_try
        Return ETryOpenResult.OK
    End Function

    Public Overridable Sub Test_Validate(ByVal ua As calc.CUpdateArgs) Implements general.IUpdateBubbleConsumer.Test_Validate
    End Sub
#End Region

#Region "selection"
    Protected m_bIsSelected As Boolean = False
    ''' <summary>
    ''' Draws a 4-pixel border only when the paragraph is selected and the selection border is
    ''' shown. Otherwise the border width is 0.
    ''' </summary>
    Public Sub EnsureBorderConforms()
        If Me.m_bIsSelected And Me.m_bShowSelectionBorder Then
            SetBorder(4, Color.FromKnownColor(KnownColor.ActiveCaption))
        Else
            SetBorder(0, Color.FromKnownColor(KnownColor.ActiveCaption))
        End If
    End Sub


    Public Property p_IsSellected() As Boolean
        Get
            Return m_bIsSelected
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the same value returns early, so neither the hooks nor the page notification
            ' run twice.
            If m_bIsSelected = Value Then Return


            ' A new selection state needs another mouse release before a click can start name or
            ' hint editing.
            m_bMouseRaisedOnSelection = False
            m_bIsSelected = Value
            EnsureBorderConforms()
            Invalidate()
            If Value Then
                Event_Selected()

            Else
                Event_DeSelected()
            End If
            ' The page is notified last, after the border and the subclass hooks have been
            ' updated.
            m_pageParent.ReviewParaSelectionEvents()

        End Set
    End Property
    Protected Overridable Sub Event_MouseDownOnParagraphFurniature(ByVal mb As MouseButtons)
    End Sub
    Protected Overrides Sub Event_c_lblHint_MouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If FocusOn(Me) Then
            Event_MouseDownOnParagraphFurniature(e.Button)
        End If
    End Sub

#Region "split dragging"
    Private Function IsXOver_NameSplit(ByVal x As Integer) As Boolean
        ' The bounds are strict, so the hit zone is one pixel each side. For example, split 100
        ' accepts x 99, 100 and 101.
        Return (x > p_iSplitName_Col - 2) And (x < p_iSplitName_Col + 2)
    End Function
    Private Function IsXOverHintSplit(ByVal x As Integer) As Boolean
        Return (x > p_iSplit_HintCol - 2) And (x < p_iSplit_HintCol + 2)
    End Function
#End Region 'split dragging
    Friend Sub StartDragingResize()
        ' Capturing the mouse keeps the moves coming even when the pointer leaves the paragraph
        ' during the drag.
        Capture = True
        m_bResizing = True
    End Sub
    ''' <summary>
    ''' Last mouse point seen. OnMouseMove skips repeated moves at the same point, and OnMouseLeave
    ''' sets it to -1 so the next move is always processed.
    ''' </summary>
    Private m_ProtectMouseMove_Old As Point = Nothing
    ''' <summary>
    ''' Nothing happens unless focus moves to the paragraph. The left button tries actions in
    ''' priority order, and bDidEditStart stops at the first one taken: resize strip, name split,
    ''' hint split, name edit, hint edit, body focus. Clicks that start nothing go to the page. The
    ''' base handler runs in every case.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        m_ProtectMouseMove_Old.X = e.X
        m_ProtectMouseMove_Old.Y = e.Y
        m_MostRecentButton_Down = e.Button
        Dim bDidEditStart As Boolean
        bDidEditStart = False

        Dim bWasSelected As Boolean = Me.p_IsSellected
        If FocusOn(Me) Then 'return focus to paragraph: can cause problems with small controls. 
            If e.Button = MouseButtons.Left Then

                '*********************
                'drag sizing

                If bDidEditStart = False AndAlso p_bCanBeDragSized_ByUser AndAlso e.Button = MouseButtons.Left And e.Y > Height - 10 Then
                    ' Drag resizing starts only in the bottom strip. For example, height 60
                    ' accepts Y 51 to 59.
                    StartDragingResize()
                    bDidEditStart = True

                End If
                'End drag sizing
                '********************

                '*****************************************************
                'column sizing 

                If p_bColSplitsAreDraggable And Not bDidEditStart Then
                    Dim iPosition As Integer
                    If IsXOver_NameSplit(e.X) Then
                        m_DraggingSplit = EDraggableSplit.Name
                        Capture = True
                        bDidEditStart = True
                    End If
                    ' The hint split can be grabbed only when the hint is shown, and the name
                    ' split wins where the two overlap.
                    If bDidEditStart = False And IsXOverHintSplit(e.X) And p_IsHintVisible Then
                        m_DraggingSplit = EDraggableSplit.Hint
                        Capture = True
                        bDidEditStart = True
                    End If
                End If

                    '**********************************************************************
                    'requires at least two clicks to activate edit
                    'only activates on exact hint mouse down
                    If Not bDidEditStart AndAlso m_bEditableName And e.Button = MouseButtons.Left And Me.m_bMouseRaisedOnSelection Then
                        Dim rName As Rectangle = GetNameCellRect()
                        If rName.Contains(e.X, e.Y) Then
                            StartNameEddit()
                            bDidEditStart = True
                        End If
                    End If
                    If Not bDidEditStart AndAlso m_bEditableHint And e.Button = MouseButtons.Left And Me.m_bMouseRaisedOnSelection Then
                        Dim rHint As Rectangle = Me.GetHintCellRectangle
                        If rHint.Contains(e.X, e.Y) Then
                            Start_HintEdit()
                            bDidEditStart = True
                        End If
                    End If
                    ' Unlike name and hint editing, the body needs no earlier release: the first
                    ' click inside it focuses the data control.
                    If bDidEditStart = False Then
                        Dim rBody As Rectangle = GetDataCellRect()
                        If rBody.Contains(e.X, e.Y) Then
                            StartData_Eddit()
                            bDidEditStart = True
                        End If
                    End If
            End If 'mouse down left 
            'style to allow controls minimise
            If Not bDidEditStart Then
                ' Only clicks that started nothing reach the page. The furniture hook runs either
                ' way.
                m_pageParent.OnParaMouseDown(New CEventArgs_Para(Me, e))
            End If
            Event_MouseDownOnParagraphFurniature(e.Button)
        End If
        MyBase.OnMouseDown(e)
    End Sub
    Protected Overridable Sub StartData_Eddit()
        ' The default body edit just focuses the hosted control, which must be set.
        FocusOn(c_MyConttrol.p_control)
    End Sub
    ''' <summary>
    ''' With the left button held, this applies the active drag. Otherwise it clears the drag state,
    ''' picks a cursor (bottom strip first, then hint split, then name split) and reports the split
    ''' under the pointer to the container.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If m_ProtectMouseMove_Old.X <> e.X Or m_ProtectMouseMove_Old.Y <> e.Y Then
            m_ProtectMouseMove_Old.X = e.X
            m_ProtectMouseMove_Old.Y = e.Y
            Dim Split As EDraggableSplit
            If e.Button = MouseButtons.Left Then 'dragging something
                If m_bResizing Then
                    ' e.Y is relative to the paragraph top, so it is the proposed height. For
                    ' example, dragging to Y 90 gives height 90.
                    Event_Size_Draged(e.Y)
                    Cursor = Cursors.SizeNS
                ElseIf m_DraggingSplit <> EDraggableSplit.None Then
                    ' Only the X position goes to the container, which owns the shared split
                    ' positions for every paragraph.
                    p_parasParent.Event_SplitDragged(Me.m_DraggingSplit, e.X)
                End If
            Else
                m_DraggingSplit = EDraggableSplit.None
                m_bResizing = False 'removeing this and adding capt  has no effect but add none has
                Split = EDraggableSplit.None
                If e.Y > Height - 10 And p_bCanBeDragSized_ByUser Then
                    Cursor = Cursors.SizeNS
                ElseIf IsXOverHintSplit(e.X) And p_IsHintVisible And Me.p_bColSplitsAreDraggable Then
                    Cursor = Cursors.SizeWE
                    Split = EDraggableSplit.Hint
                ElseIf IsXOver_NameSplit(e.X) And Me.p_bColSplitsAreDraggable Then
                    Cursor = Cursors.SizeWE
                    Split = EDraggableSplit.Name
                Else
                    Cursor = Cursors.Arrow

                End If
                ' The container stores this as m_SplitRollover. DrawFurniture reads it to draw a
                ' split line even when column splits are hidden.
                p_parasParent.Event_OverSplit(Split)
            End If
        End If
        MyBase.OnMouseMove(e)
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        ' Setting -1 ensures the next mouse move is not skipped as a repeat.
        m_ProtectMouseMove_Old.X = -1
        m_ProtectMouseMove_Old.Y = -1
        'i use to have a mouseover notification -- might have use for in status bar 
        If Not p_parasParent Is Nothing Then p_parasParent.Event_OverSplit(EDraggableSplit.None)
        MyBase.OnMouseLeave(e)
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        m_ProtectMouseMove_Old.X = e.X
        m_ProtectMouseMove_Old.Y = e.Y


        ' Releases capture first, then ends whichever drag was active. Both kinds of drag report
        ' OnParaDragResizeEnded to the page.
        Capture = False
        If m_bResizing Then
            m_bResizing = False
            EndDragingResize()
        End If
        If m_DraggingSplit <> EDraggableSplit.None Then
            m_DraggingSplit = EDraggableSplit.None
            EndDragingSplit()
        End If
        ' Marks the release, which later name or hint edit clicks require.
        If p_IsSellected Then m_bMouseRaisedOnSelection = True
    End Sub
#Region "paragraph furniture"
    ''' <summary>
    ''' The container keeps the split as a screen X, and it is converted to this paragraph's client
    ''' X so every paragraph lines up. For example, a screen split at 400 with the client origin at
    ''' screen 150 gives 250. With no container it returns Nothing, which reads as 0.
    ''' </summary>
    Public ReadOnly Property p_iSplitName_Col() As Integer
        Get
            If p_parasParent Is Nothing Then Return Nothing
            Return PointToClient(New Point(p_parasParent.p_iScreenNameSplit, 0)).X
        End Get
    End Property
    Public ReadOnly Property p_iSplit_HintCol() As Integer
        'property works out the column that has been fixed upon
        'does not consider the actuall current window position
        Get
            If p_parasParent Is Nothing Then Return Nothing
            ' Same conversion as the name split, applied to the container's screen hint split.
            Return PointToClient(New Point(p_parasParent.p_iScreenHintSplit, 0)).X
        End Get
    End Property
    Public ReadOnly Property p_iHintCol() As Integer
        'property works out the column that has been fixed upon
        'does not consider the actuall current window position
        Get
            Return p_iSplit_HintCol
        End Get
    End Property
    Private ReadOnly Property p_bRolloverNameSplit() As Boolean
        Get
            Return p_parasParent IsNot Nothing AndAlso p_parasParent.m_SplitRollover = EDraggableSplit.Name
        End Get
    End Property
    Private ReadOnly Property p_bHintSplit_Rollover() As Boolean
        Get
            Return p_parasParent IsNot Nothing AndAlso p_parasParent.m_SplitRollover = EDraggableSplit.Hint
        End Get
    End Property
    ''' <summary>
    ''' The Static pen is made once and recoloured on each call from the page's grid colour. The
    ''' name split line is drawn when splits are visible or the name split is rolled over. The hint
    ''' split line needs, in addition, the hint to be visible. The separator sits on the bottom
    ''' pixel row.
    ''' </summary>
    Protected Sub DrawFurniture(ByVal g As Graphics)
        Static aj As Pen = New Pen(Color.Black)
        aj.Color = Me.m_pageParent.p_colorGrid
        If p_bIsColSplitsVisible Or p_bRolloverNameSplit Then
            Dim x As Int32 = p_iSplitName_Col
            g.DrawLine(aj, x, 0, x, Height - 1)
        End If
        If (p_bIsColSplitsVisible Or p_bHintSplit_Rollover) And p_IsHintVisible Then
            Dim x As Int32 = p_iHintCol
            g.DrawLine(aj, x, 0, x, Height - 1) 'simo wierd efect a line is drawn two left of where thought!
        End If
        If p_bIsSeparatorVisible Then
            g.DrawLine(aj, 0, Height - 1, Width, Height - 1)
        End If
    End Sub
    Protected Sub PrintBottomLine(ByVal PageContext As CPageContext)
        ' Draws at the current print origin and advances the print position by one pixel.
        PageContext.m_graphics.DrawLine(Pens.Black, 0, 0, Me.Width, 0)
        PageContext.MoveNextPrintY(1)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Furniture is drawn after the base paint so the lines sit on top.
        MyBase.OnPaint(e)
        DrawFurniture(e.Graphics)
    End Sub
#End Region  'paragraph furniture

#End Region 'selection
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        If m_pageParent IsNot Nothing Then
            ' Focus changes are forwarded only when the paragraph is attached to a page.
            m_pageParent.Event_ParagraphGotFocus(Me)
        End If
    End Sub
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        If m_pageParent IsNot Nothing Then
            m_pageParent.Event_ParagraphLostFocus(Me)
        End If
    End Sub
    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        ' Entering the paragraph or any of its children asks the page to select it and then
        ' signals entry. m_pageParent must be set here.
        MyBase.OnEnter(e)
        'mkgres->ponder state has entered when should be focus state can miss events....
        m_pageParent.OnParaRequestsSelection(New CEventArgs_Para(Me))
        m_pageParent.Event_ParaEntered()
    End Sub
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        ' Leaving is reported only when the paragraph is attached to a page.
        If m_pageParent IsNot Nothing Then
            m_pageParent.Event_ParaLeft()
        End If
    End Sub


End Class
End Namespace
