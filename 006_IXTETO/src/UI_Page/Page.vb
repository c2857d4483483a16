' Defines two page controls. WPage is a named control that sets tooltip timings and attaches one
' tooltip description to a control and to its name and hint labels. WPage_Paras hosts one WParas
' child panel that holds the paragraphs. It forwards most layout, styling, help and selection
' calls to that panel and re-raises the panel's events as its own. It also walks the paragraph
' collection to build check states, prepare printing, validate, update, mark non-garbage and pass
' on command-repository changes. The command repository must be set before opening is tried, and
' it is cleared again on closing.
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Clause
Namespace UI_Page
Friend Class WPage
    Inherits CNamed
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal NameFontMultiplier As Double, ByVal NameFontStyle As FontStyle)
        MyBase.New(store, NameFontMultiplier, NameFontStyle)
        ' Tooltip delays are in milliseconds: about 1.3 seconds before it first shows, 5 seconds
        ' on screen, and 1.3 seconds again when moving between controls.
        p_ToolTip.InitialDelay = 1300
        p_ToolTip.AutoPopDelay = 5000
        p_ToolTip.ReshowDelay = 1300
    End Sub
    ''' <summary>
    ''' Does nothing when tt is Nothing. The title is a single property of the tooltip component, so
    ''' the most recent call decides the title for every control it covers. The same text goes on
    ''' the control and both of its labels, so hovering over any part of it shows the tip.
    ''' </summary>
    Public Sub SetToolTip(ByVal tt As IXTETO.general.CToolTipDesc, ByVal n As CNamed)
        If (Not tt Is Nothing) Then
            p_ToolTip.ToolTipTitle = tt.m_sTitle
            p_ToolTip.SetToolTip(n, tt.m_sToolTip)
            p_ToolTip.SetToolTip(n.c_lblName, tt.m_sToolTip)
            p_ToolTip.SetToolTip(n.c_lblHint, tt.m_sToolTip)
        End If
    End Sub
End Class

Partial Friend Class WPage_Paras
    Inherits WPage
    Implements IXTETO.UI_General.IBrowsableSheetControl, IXTETO.UI_Commands.ICmdHandler

    ''' <summary>
    ''' Raised through OnParaDeleted whenever the child panel reports that a paragraph was deleted.
    ''' </summary>
    Friend Event Event_Paradeleted As IXTETO.general.EventType_NoArgs
    Public Event Event_SelectionChanged As IXTETO.general.EventType_NoArgs Implements IXTETO.UI_General.IBrowsableSheetControl.Event_SelectionChanged

    Public Event Event_ToolBarChanging As IXTETO.UI_Commands.EventType_ToolBarAction Implements IXTETO.UI_Commands.IHas_CmdMngr_ToolBar.Event_ToolBarChanging

    Public Event Event_UnableToContinue As IXTETO.general.EventType_NoArgs Implements IXTETO.UI_General.IBrowsableSheetControl.Event_UnableToContinue
    Public Event Event_PageInSituEditStarted As EventType_InSituEditEvent Implements IXTETO.UI_General.IInSituEditCreator.Event_PageInSituEditStarted
    Friend Event Event_Navigate As IXTETO.UI_General.EventType_Navigate
    ''' <summary>
    ''' The child panel that owns the paragraph collection. It is created in the constructor, and
    ''' most members below call it directly, so they assume it is already set.
    ''' </summary>
    Protected WithEvents c_paras As WParas
    Public Event Event_SavableViewChange As IXTETO.general.EventType_NoArgs Implements IXTETO.UI_General.IBrowsableSheetControl.Event_SavableViewChange
    Friend m_bAreHintsVisible As Boolean = True
    ''' <summary>
    ''' The getter guards against a missing panel and returns False in that case. The setter
    ''' silently does nothing until the panel exists.
    ''' </summary>
    Public Property p_bClearSelectionOnLeaving() As Boolean
        Get
            Return Not c_paras Is Nothing AndAlso c_paras.p_bClearSelectionOnLeaving
        End Get
        Set(ByVal Value As Boolean)
            If Not c_paras Is Nothing Then
                c_paras.p_bClearSelectionOnLeaving = Value
            End If
        End Set
    End Property

    Public Sub SetFrontAndCenter(ByVal cFrontAndCenter As Control)
        c_paras.SetFrontAndCenter(cFrontAndCenter)
    End Sub

    ''' <summary>
    ''' True only when the panel returns a non-empty selection. A Nothing result counts as no
    ''' selection.
    ''' </summary>
    Public ReadOnly Property p_bParagraphsSelected() As Boolean
        Get
            Dim l As Collection = GetSelectedParas()
            Return Not l Is Nothing AndAlso l.Count > 0
        End Get
    End Property
    Public Sub OnSavableViewChange()
        RaiseEvent Event_SavableViewChange(Me, New EventArgs)
    End Sub
    Public Sub ReformatAndUpdate()
        c_paras.ReformatAndUpdate()
    End Sub
    Public Sub EnsureVScrollSettings()
        c_paras.EnsureVScrollSettings()
    End Sub
    Public Property p_bScrollBars() As Boolean
        Get
            Return c_paras.p_bScrollBars
        End Get
        Set(ByVal Value As Boolean)
            c_paras.p_bScrollBars = Value
        End Set
    End Property
    Friend Property p_bAutoFormatParagraphs() As Boolean
        Get
            Return c_paras.p_bAutoFormatParagraphs
        End Get
        Set(ByVal Value As Boolean)
            c_paras.p_bAutoFormatParagraphs = Value
        End Set
    End Property
    ''' <summary>
    ''' While this suspender reports suspended, Update_try skips all work and returns OK.
    ''' </summary>
    Friend m_suspenderUpdate As New IXTETO.general.CSuspender
    Public Sub FocusOnPara(ByVal p As CPara)
        c_paras.FocusOnPara(p)
    End Sub
    Public Overridable Property p_iDataHeightOverhead() As Integer
        Get
            Return c_paras.p_iDataHeightOverhead
        End Get
        Set(ByVal Value As Integer)
            c_paras.p_iDataHeightOverhead = Value
        End Set
    End Property
    Friend Overridable Sub Event_ParaEntered()

    End Sub
    Friend Overridable Sub Event_ParaLeft()

    End Sub

    Public Sub SetHintId(ByVal sHintId As String)
        c_paras.SetHintId(sHintId)
    End Sub

    ''' <summary>
    ''' The selection state last reported to subclasses. ReviewParaSelectionEvents compares against
    ''' it so that the Event_ParaSelected and Event_ParasDeSelected hooks fire only when the state
    ''' actually changes.
    ''' </summary>
    Dim m_bLastRecordedParaSelectionState As Boolean = False
    Friend Sub ReviewParaSelectionEvents()
        'raises confirm events to selectable 'containers' who's pages know nothing about them.
        'e.g. CWPageAsserts are selectable, (operator+ to move into next click handler).
        'e.g. CWPage_Screens are selectable (movee mouse onto set next screens radio group).
        'definition of 'selecte3d' is if any clause is selected.
        'this selection is then a safe enabler for 'automated' validation. ( click Runtests to evaluate all paras with checkstates and images )

        Dim bNewParaSelectionState As Boolean = False
        Dim ParaSelected As CPara
        ' Stops at the first selected paragraph, so ParaSelected keeps that paragraph for the hook
        ' below. With no selected paragraph the loop simply runs to the end.
        For Each ParaSelected In p_zParas
            If ParaSelected.p_IsSellected Then
                bNewParaSelectionState = True
                GoTo TheEnd
            End If
        Next

TheEnd:

        ' Fires only on a transition. For example, if one paragraph is already selected, selecting
        ' a second raises nothing, and clearing both later raises Event_ParasDeSelected once.
        If Not m_bLastRecordedParaSelectionState = bNewParaSelectionState Then
            m_bLastRecordedParaSelectionState = bNewParaSelectionState
            If m_bLastRecordedParaSelectionState Then
                Event_ParaSelected(ParaSelected)
            Else
                Event_ParasDeSelected()
            End If
        End If

    End Sub
    Friend Overridable Sub Event_ParaSelected(ByVal c As CPara)

    End Sub
    Friend Overridable Sub Event_ParasDeSelected()

    End Sub


    Public Function MakeCheckState1() As TestScript.CCheckState

        Return MakeCheckState()

    End Function


    ''' <summary>
    ''' Meets the interface through MakeCheckState1, which calls the overridable parameterless
    ''' MakeCheckState, so subclasses that override it are respected.
    ''' </summary>
    Private Function IsheBbleSheetControl_MakeCheckState() As TestScript.CCheckState Implements IXTETO.UI_General.ISheetControl.MakeCheckState

        Return MakeCheckState1()

    End Function


    Protected Overrides Sub OnContextMenuChanged(ByVal e As System.EventArgs)
        MyBase.OnContextMenuChanged(e)
        ' Copies the page's context menu onto the paragraph panel so that right-clicking over the
        ' paragraphs shows the same menu.
        c_paras.p_ContextMenuStrip = p_ContextMenuStrip
    End Sub

    Public Sub AddHelp(ByVal sHelp As String)
        c_paras.AddHelp(sHelp)
    End Sub
    Public Sub ClearHelpLines()
        c_paras.ClearHelpLines()
    End Sub
    Public Function AddButton(ByVal sButton As String, ByVal colorFace As Color, ByVal iWidth As Integer, ByVal Brightness As EBrightness, Optional ByVal sToolTip As String = "") As IXTETO.UI_Page.CFlatButton
        Return c_paras.AddButton(sButton, colorFace, iWidth, Brightness, sToolTip)
    End Function
    Friend Function GetParaFromLabel(ByVal sName As String, Optional ByVal paraIgnore As CPara = Nothing) As CPara
        For Each p As CPara In p_zParas
            ' The match ignores case because both sides are lowered. paraIgnore lets a caller skip
            ' one paragraph, such as the one being renamed, when looking for a duplicate label.
            ' Returns the first match, or Nothing.
            If p.p_sLabel.ToLower = sName.ToLower And p IsNot paraIgnore Then Return p
        Next
        Return Nothing
    End Function
    'translates from My p_sumuary spec to spec like all other sheets.

    Friend Overloads Function MakeCheckState(ByVal PageStateBit As EPageStateBit) As TestScript.CCheckState
        ' The resulting tree is the page node, then optional label and hint nodes, then a "Paras"
        ' node with one child per paragraph, in collection order. Each flag test is true when the
        ' bit is present in the mask.
        Dim ch As New TestScript.CCheckState("WPage_Paras", Nothing)
        If (PageStateBit And EPageStateBit.HeadingName) Then ch.AddSubState(Me.p_sLabel, 0)
        If (PageStateBit And EPageStateBit.HeadingHint) Then ch.AddSubState(Me.p_sHint, 0)
        Dim chParas As TestScript.CCheckState = ch.AddSubState("Paras", 0)
        Dim p As CPara
        For Each p In p_zParas
            chParas.AddSubState(p.MakeCheckState(PageStateBit), 0)
        Next
        Return ch
    End Function
    Friend Overrides Function MakeCheckState() As TestScript.CCheckState
        ' Uses EPageStateBit.All, so every heading part and every paragraph detail is included.
        Return Me.MakeCheckState(EPageStateBit.All)
    End Function

    Public ReadOnly Property p_bIsPrintable() As Boolean Implements IXTETO.UI_General.ISheetControl.p_bIsPrintable
        Get
            Return True
        End Get
    End Property

    Friend Function MakePreferredHeight() As Integer
        ' Adds up a height: the gap above the panel plus the gap below it, and then each
        ' paragraph's preferred height. For example, a panel at Top 20 and Bottom 290 on a page
        ' 300 high, with paragraphs of 40 and 60, gives 20 + 10 + 100 = 130.
        Dim iWidth As Integer = c_paras.Top + (Me.Height - c_paras.Bottom)
        Dim p As CPara
        For Each p In p_zParas
            iWidth += p.p_iPrefferedHeight
        Next
        Return iWidth
    End Function
    Friend Overridable Function PrintPage(ByVal PageContext As IXTETO.general.CPageContext, ByVal PrintPos As IXTETO.general.CPrintPos) As Boolean
        ' Moves the print position down by the panel's top offset first, so the paragraphs print
        ' below the page heading, just as they sit on screen.
        PageContext.MoveNextPrintY(c_paras.Top)
        Return c_paras.PrintPage(PageContext, PrintPos)

    End Function

    Friend Sub PrePrint(ByVal PrePrintCmd As EPrePrintCmd, ByVal PrePrintDetail As IXTETO.general.CPrePrintDetail)
        Dim p As CPara
        For Each p In p_zParas
            p.PrePrint(PrePrintCmd, PrePrintDetail)
        Next
    End Sub
    ''' <summary>
    ''' When drawing at the control's location, the graphics are shifted by Location first and
    ''' shifted back at the end, so the caller's transform is left as it was. The name and hint are
    ''' drawn with EOffset.None because the shift is already in place.
    ''' </summary>
    Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
        MyBase.Rennder(g, offset)
        If offset = EOffset.Location Then
            g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If
        RenderNameAndHint(g, EOffset.None)
        c_paras.Rennder(g, offset)
        If offset = EOffset.Location Then
            g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If
    End Sub
    Friend Sub ReFormatParagraphList()
        c_paras.Reformat()
    End Sub
    Friend Sub SetFocusFrom(ByVal Direction As EDirectionFrom)
        c_paras.SetFocusFrom(Direction)
    End Sub

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' The child's window name is derived from the page's. For example, "Main" gives
        ' "Main.Paras".
        c_paras.SetWinName(sWinName & ".Paras")
    End Sub
    Public Overrides Sub ClearWinName()
        ' Only clears when a name was set, so the base and the child are not cleared twice.
        If Not p_sWinName Is Nothing Then
            MyBase.ClearWinName()
            c_paras.ClearWinName()
        End If
    End Sub
    Protected Overridable Sub OnNavigate(ByVal e As CEventArgs_Navigate)
        RaiseEvent Event_Navigate(Me, e)
    End Sub

    ''' <summary>
    ''' Handlers of Event_CalculationInvalidated can set ev.m_eor. Its value after the event returns
    ''' is passed back to the caller.
    ''' </summary>
    Friend Overridable Function OnCalculationInvallidated_val(ByVal ev As IXTETO.general.CEventArgs_val) As IXTETO.general.EOpenResult
        RaiseEvent Event_CalculationInvalidated(Me, ev)
        Return ev.m_eor
    End Function
    Friend Overridable Sub Event_ParagraphGotFocus(ByVal pFocused As CPara)
        'called when the first para. in the list becomes focused.
        '(implying now multiple parag. list focus interests)
    End Sub
    Friend Overridable Sub Event_ParagraphLostFocus(ByVal pFocused As CPara)
    End Sub

    Public Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs) Implements IXTETO.general.IUpdateBubbleConsumer.Test_Validate
        Dim pr As CPara
        For Each pr In p_zParas
            pr.Test_Validate(ua)
        Next
    End Sub

    Friend ReadOnly Property p_CmdMngr_Reposatory() As IXTETO.UI_Commands.CCmdManager_Repository
        Get
            Return m_CmdManager_Reposatory
        End Get
    End Property
    Friend m_CmdManager_Reposatory As IXTETO.UI_Commands.CCmdManager_Repository

    ''' <summary>
    ''' Returns the panel's suspend count, which the caller should hand back to ResumeFormat so the
    ''' formatting suspends stay paired.
    ''' </summary>
    Friend Function SuspendFormat() As Integer
        Return c_paras.SuspendFormat()
    End Function
    Friend Sub ResumeFormat(ByVal iFormatSuspendCount As Integer, Optional ByVal razp As IXTETO.general.EResumeAtZeroPolicy = IXTETO.general.EResumeAtZeroPolicy.Allways)
        c_paras.ResumeFormat(iFormatSuspendCount, razp)
    End Sub
    ''' <summary>
    ''' The base accepts every label by returning an empty message. Subclasses return a non-empty
    ''' message to reject a name.
    ''' </summary>
    Friend Overridable Function IsParaLabelValid(ByVal sParaName As String) As String
        Return ""
    End Function

    Public Property p_colorInner() As System.Drawing.Color
        Get
            Return c_paras.p_colorInner
        End Get
        Set(ByVal Value As System.Drawing.Color)
            c_paras.p_colorInner = Value
        End Set
    End Property

    Friend Sub SetGrid(ByVal color As Color, ByVal ColSplitFlags As EColSplitFlags)
        c_paras.SetGridBorder(color)
        ' The flags are tested bit by bit: Visible controls whether the column splits are shown,
        ' and Dragable controls whether they can be dragged. Separators are turned on whatever
        ' flags are passed.
        p_bColumnSplitsVisible = ColSplitFlags And EColSplitFlags.Visible
        p_bColSplitsAreDraggable = ColSplitFlags And EColSplitFlags.Dragable
        p_bSeparatorsVisible = True
    End Sub

    Public Property p_bSeparatorsVisible() As Boolean
        Get
            Return c_paras.p_bSeparatorsVisible
        End Get
        Set(ByVal Value As Boolean)
            c_paras.p_bSeparatorsVisible = Value
        End Set
    End Property
    Friend Property p_colorGrid() As Color
        Get
            Return c_paras.p_colorGrid
        End Get
        Set(ByVal Value As Color)
            c_paras.p_colorGrid = Value
        End Set
    End Property

    Friend Overridable Sub OnParaMouseDown(ByVal e As CEventArgs_Para)
        c_paras.Event_ParaMouseDown(e)
    End Sub
    Friend ReadOnly Property p_paras() As WParas
        Get
            Return c_paras
        End Get
    End Property
    Friend Sub SetSplits(ByVal NameSplit As Double, ByVal HintSplit As Double)
        c_paras.SetSplits(NameSplit, HintSplit)
    End Sub
    Friend Property p_bHints_Visible() As Boolean
        Get
            Return c_paras.p_bHints_Visible
        End Get
        Set(ByVal bVisible As Boolean)
            c_paras.p_bHints_Visible = bVisible
        End Set
    End Property
    Friend Property p_dblSplitNameCol() As Double
        Get
            Return c_paras.p_dblSplitNameCol
        End Get
        Set(ByVal dblSpp As Double)
            c_paras.p_dblSplitNameCol = dblSpp
        End Set
    End Property
    Friend Property p_dblSplitHintCol() As Double
        Get
            Return c_paras.p_dblSplitHintCol
        End Get
        Set(ByVal dblSpp As Double)
            c_paras.p_dblSplitHintCol = dblSpp
        End Set
    End Property
    Friend Property p_bColumnSplitsVisible() As Boolean
        Get
            Return c_paras.p_bColumnSplitsVisible
        End Get
        Set(ByVal bVisible As Boolean)
            c_paras.p_bColumnSplitsVisible = bVisible
        End Set
    End Property
    Friend Property p_bColSplitsAreDraggable() As Boolean
        Get
            Return c_paras.m_bColSplitsDraggable
        End Get
        Set(ByVal bDraggable As Boolean)
            c_paras.m_bColSplitsDraggable = bDraggable
        End Set
    End Property

    Friend Property p_iMinimumDataWidth() As Integer
        Get
            Return c_paras.p_iMinimumDataWidth
        End Get
        Set(ByVal i As Integer)
            c_paras.p_iMinimumDataWidth = i
        End Set
    End Property

    Friend Overridable Sub OnSelectionChanged(ByVal e As EventArgs)
        RaiseEvent Event_SelectionChanged(Me, e)
    End Sub
    Friend Overridable Sub onToolBarAction(ByVal e As IXTETO.UI_Commands.CEventArgs_ToolBar)
        RaiseEvent Event_ToolBarChanging(Me, e)
    End Sub

    Friend ReadOnly Property p_iPrefferedHeight() As Integer
        Get
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
            ' The panel's stored preferred height plus this page's vertical overhead for the name
            ' and hint area.
            Return c_paras.m_iPrefferedHeight + Me.p_VOverhead
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
        End Get
    End Property
    Friend Property p_EnableVScroll() As Boolean
        Get
            Return c_paras.p_EnableVScroll
        End Get
        Set(ByVal Value As Boolean)
            c_paras.p_EnableVScroll = Value
        End Set
    End Property
    Friend Function GetSelectedParas() As Collection
        Return c_paras.GetSelectedParas()
    End Function
    Friend Sub SetMargins(ByVal iLeft As Integer, ByVal iRight As Integer)
        Me.p_iLeftMargin = iLeft
        Me.p_iRightMargin = iRight
        ' Reformats once, after both margins are set, so layout runs a single time.
        Reformat()
    End Sub
    Protected Overridable Sub Event_CmdManagerReposatoryChanged()
        'interested classes should overide to get the set.
    End Sub
    ''' <summary>
    ''' Stores the repository first and then tells every paragraph, so each paragraph sees the new
    ''' value. Paragraphs added later are told in AddParagraph instead. The subclass hook runs last.
    ''' </summary>
    Public Sub SetCmdManamgerReposotory(ByVal cmr As IXTETO.UI_Commands.CCmdManager_Repository) Implements IXTETO.UI_General.ICmdRepositor.SetCmdManamgerReposotory
        m_CmdManager_Reposatory = cmr
        Dim p As CPara
        For Each p In p_zParas
            p.OnCmdManagementChanged()
        Next
        Event_CmdManagerReposatoryChanged()
    End Sub
    Public Overridable Function Event_Try_Opening() As IXTETO.general.ETryOpenResult Implements IXTETO.UI_General.ISheetControl.Event_Try_Opening
        ' A precondition: SetCmdManamgerReposotory must have been called before the page is
        ' opened.
        gAssert(Not m_CmdManager_Reposatory Is Nothing, "")
        Return ETryOpenResult.OK
    End Function

    ''' <summary>
    ''' Each paragraph is notified and closed while the repository is still set, and only then is it
    ''' cleared. Always returns True, so this page never blocks a closure.
    ''' </summary>
    Public Overridable Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean Implements IXTETO.UI_General.ISheetControl.Event_Closing
        Dim p As CPara
        For Each p In p_zParas
            p.OnCmdManagementChanged()
            p.Event_Closing()
        Next
        m_CmdManager_Reposatory = Nothing
        Return True
    End Function
    Public ReadOnly Property p_zParas() As Microsoft.VisualBasic.Collection
        Get
            Return c_paras.p_zParas
        End Get
    End Property

    Default Public Overloads ReadOnly Property p_Para(ByVal index As Integer) As CPara
        Get
            ' Indexing is one-based, as the VB Collection is. For example, with 3 paragraphs,
            ' index 3 gives the third one, while 0 or 4 gives Nothing.
            If index > 0 And index <= p_zParas.Count Then
                Return CType(p_zParas.Item(index), CPara)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Re-entrancy guard for Update_try, so that a nested update started during an update is
    ''' skipped.
    ''' </summary>
    Dim m_bUpdating As Boolean = False
    Public Overridable Function p_bIsvallid() As Boolean Implements IXTETO.UI_General.IBrowsableSheetControl.p_bIsVallid
        Return True
    End Function
    Public Overridable Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Return ETryOpenResult.OK
    End Function
    Public Overridable Function UpdateValues_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Dim eor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        Dim p As CPara
        ' Invalid paragraphs are gathered first and deleted only after the loop, so the collection
        ' is not changed while it is being enumerated.
        Dim lInvallid As New Collection
        For Each p In p_zParas
            Dim Open_result As IXTETO.general.ETryOpenResult = p.Update_try(ua)


            Select Case Open_result
                Case IXTETO.general.ETryOpenResult.Invallid
                    lInvallid.Add(p)
                ' A lost session or a disconnection stops the loop at once, and that result
                ' becomes the page's result. Paragraphs already found invalid are still deleted
                ' below. Results not listed here are ignored and leave eor as OK.
                Case IXTETO.general.ETryOpenResult.NoReadableSession
                    eor = IXTETO.general.ETryOpenResult.NoReadableSession
                    GoTo TheEnd
                Case IXTETO.general.ETryOpenResult.Disconnected
                    eor = IXTETO.general.ETryOpenResult.Disconnected
                    GoTo TheEnd
            End Select
        Next
TheEnd:
        For Each p In lInvallid
            DeletePara(p, IXTETO.UI_Clause.ETearDown.Yes)
        Next
        Return eor
    End Function
    ''' <summary>
    ''' Runs only when no update is already in progress and updating is not suspended. Otherwise it
    ''' returns OK and does nothing. Values are updated only when the design update returns OK.
    ''' </summary>
    Public Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult Implements IXTETO.general.IUpdateBubbleConsumer.Update_try
        Dim eor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        If Not m_bUpdating And Not m_suspenderUpdate.p_bSuspended Then
            m_bUpdating = True

            If Not p_bIsvallid() Then
                eor = IXTETO.general.ETryOpenResult.Invallid
            End If

            eor = UpdateDesign_try(ua)

            If eor = IXTETO.general.ETryOpenResult.OK Then
                eor = UpdateValues_try(ua)
            End If
            m_bUpdating = False
        End If
        Return eor
    End Function
    Protected Overridable Sub OnUnableToContinue(ByVal e As EventArgs)
        RaiseEvent Event_UnableToContinue(Me, e)
    End Sub
    Public ReadOnly Property GetControl() As System.Windows.Forms.Control Implements IXTETO.UI_General.ISheetControl.GetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Deletes through the panel and then reformats the page, since the page's layout depends on
    ''' the panel's contents.
    ''' </summary>
    Friend Overridable Sub DeletePara(ByVal p As CPara, ByVal TearDown As IXTETO.UI_Clause.ETearDown)
        c_paras.DeletePara(p, TearDown)
        Reformat()
    End Sub

    ''' <summary>
    ''' After the move the panel is scrolled as needed so that the moved paragraph stays in view.
    ''' </summary>
    Protected Sub MoveParaUp(ByVal p As CPara)
        c_paras.MoveParaUp(p)
        c_paras.EnsureParaIsShowing(p)
    End Sub

    Protected Sub MoveParaDown(ByVal p As CPara)
        c_paras.MoveParaDown(p)
        c_paras.EnsureParaIsShowing(p)
    End Sub
    Protected Sub OnPageInSituEditStarted(ByVal e As CEventArgs_InsituEdit)
        RaiseEvent Event_PageInSituEditStarted(Me, e)
    End Sub
    ''' <summary>
    ''' The getter reads the panel's style, while the setter writes both the page and the panel so
    ''' that they stay in step.
    ''' </summary>
    Friend Overrides Property p_DisplayStyle() As IXTETO.UI_General.EDisplayStyle
        Get
            Return c_paras.p_DisplayStyle
        End Get
        Set(ByVal Value As IXTETO.UI_General.EDisplayStyle)
            MyBase.p_DisplayStyle = Value
            c_paras.p_DisplayStyle = Value
        End Set
    End Property
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sName As String, ByVal sHint As String, Optional ByVal borderstyleParaList As System.Windows.Forms.BorderStyle = BorderStyle.None)
        ' The name is drawn at twice the font size and in bold.
        MyBase.New(store, 2, FontStyle.Bold)
        SetAllMargins(0)
        ' The panel is anchored top-left only, so it does not stretch by itself. OnSizeChanged
        ' resizes it instead, through ReformatVerticalNameBodyHint.
        c_paras = New WParas(store, borderstyleParaList)
        Me.Controls.Add(c_paras)
        c_paras.Anchor = AnchorStyles.Top Or AnchorStyles.Left
    End Sub

    Friend Overridable Sub ClearParagraphs()
        c_paras.ClearParagraphs()
    End Sub

    ''' <summary>
    ''' Gives a paragraph only when exactly one is selected. With none or several selected, the
    ''' getter ends without a Return and so yields Nothing.
    ''' </summary>
    Friend ReadOnly Property p_SelectedPara() As CPara
        Get
            Dim l As Collection = c_paras.GetSelectedParas()
            If l.Count = 1 Then
                Return CType(l.Item(1), CPara)
            End If
        End Get
    End Property
    Public ReadOnly Property p_SelectedClause() As CPara_Clause
        Get
            Dim p As CPara = Me.p_SelectedPara
            ' Yields a value only for types derived from CPara_Clause. CPara_Clause itself does
            ' not pass the IsSubclassOf test, and every other case yields Nothing.
            If Not p Is Nothing AndAlso p.GetType.IsSubclassOf(GetType(CPara_Clause)) Then Return CType(p, CPara_Clause)
        End Get
    End Property
    Friend Overloads Overridable Function AddParagraph(ByVal p As CPara _
    , Optional ByVal ParaCondition As CParaCondition = Nothing) As CPara
        ' The parent is set before the paragraph joins the panel. When a repository is already
        ' present, the new paragraph is told at once, because SetCmdManamgerReposotory only
        ' reaches paragraphs that existed when it ran.
        p.SetParrent(Me)
        c_paras.AddParagraph(p, ParaCondition)
        If Not m_CmdManager_Reposatory Is Nothing Then p.OnCmdManagementChanged()
        Return p
    End Function

    Friend Sub ClearSelections()

        c_paras.ClearSelections()

    End Sub
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        ReformatVerticalNameBodyHint(c_paras, EBodyResize.WidthAndHeight)
    End Sub
    Friend Overridable Sub OnParaClicked(ByVal e As CEventArgs_Para)

    End Sub
    Friend Sub OnParaRequestsSelection(ByVal e As CEventArgs_Para)
        c_paras.Event_ParaRequestsSelection(e)
    End Sub
    Friend Overridable Sub OnVerticalSeparatorDragResizeEnded()
    End Sub
    Friend Overridable Sub OnParaDragResizeEnded()
        ' A finished resize drag counts as a change to the view that can be saved, so
        ' Event_SavableViewChange is raised.
        OnSavableViewChange()
    End Sub
    Friend Sub OnReformatRequestedByContents(ByVal e As System.EventArgs)
        ' The panel is reformatted first and then the page, so the page lays out around the
        ' panel's new size.
        c_paras.Reformat()
        Me.Reformat()
    End Sub
    Friend Sub OnInSituEditStarted(ByVal e As CEventArgs_InsituEdit)
        OnPageInSituEditStarted(e)
    End Sub
    Overridable Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements IXTETO.UI_Commands.ICmdHandler.DoCommand_Val
        'The S2Ns can override bits of this class
        'The many pages only implement command behaviour at their level if they present a toolbar.
        'and only present a toolbar if there is a default opperation passed through.
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' Passes the panel's navigation request up through the overridable OnNavigate.
    ''' </summary>
    Private Sub c_paras_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_paras.Event_Navigate
        OnNavigate(e)
    End Sub

    ''' <summary>
    ''' A deletion raises Event_Paradeleted and then marks the view as changed in a way that can be
    ''' saved.
    ''' </summary>
    Private Sub c_paras_Event_ParaDeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_paras.Event_ParaDeleted
        OnParaDeleted()
        OnSavableViewChange()
    End Sub
    Protected Overridable Sub OnParaDeleted()
        RaiseEvent Event_Paradeleted(Me, New EventArgs())
    End Sub
    Friend Overridable Sub Event_ParaListChanged()
    End Sub
    Private Sub c_paras_Event_ParaListChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_paras.Event_ParaListChanged
        Event_ParaListChanged()
    End Sub

    Private Sub c_paras_Event_SavableViewChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_paras.Event_SavableViewChange
        OnSavableViewChange()
    End Sub

    Private Sub c_paras_Event_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_paras.Event_SelectionChanged
        OnSelectionChanged(e)
    End Sub

    Public Function MakeDocumentForPrinting(ByVal pd As System.Drawing.Printing.PrintDocument, ByVal iWidth As Integer) As Object Implements IXTETO.UI_General.IBrowsableSheetControl.MakeDocumentForPrinting
        Return Nothing
    End Function
    Public ReadOnly Property p_sDisplayAddress() As String Implements IXTETO.UI_General.IBrowsableSheetControl.p_sDisplayAddress
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Passes this cycle's arguments to every paragraph so that each one can mark itself as still
    ''' in use.
    ''' </summary>
    Public Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs) Implements IXTETO.UI_General.ISheetControl.MarkNonGarbage
        Dim pr As CPara
        For Each pr In p_zParas
            pr.MarkNonGarbage(idGarbageCollectionCycle)
        Next
    End Sub

    Protected Overridable Sub Event_ParaPanelLostFocus()

    End Sub
    Protected Overridable Sub Event_ParaPanelGotFocus()

    End Sub

    ''' <summary>
    ''' Focus changes on the panel are routed to overridable hooks, which are empty here.
    ''' </summary>
    Private Sub c_paras_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_paras.GotFocus
        Event_ParaPanelGotFocus()
    End Sub

    Private Sub c_paras_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_paras.LostFocus
        Event_ParaPanelLostFocus()
    End Sub

    Public Event Event_CalculationInvalidated As IXTETO.UI_General.EventType_CalculationInvalidated Implements IBrowsableSheetControl.Event_CalculationInvalidated

    Public Sub Event_MissedRecalc() Implements IXTETO.UI_General.ISheetControl.Event_MissedRecalc
    End Sub

    Public ReadOnly Property p_sWinName() As String Implements IXTETO.UI_General.IBrowsableSheetControl.p_sWinName, IXTETO.UI_Commands.ICmdHandler.p_sWinName
        Get
            Return MyBase.p_sWinName
        End Get
    End Property
End Class
End Namespace
