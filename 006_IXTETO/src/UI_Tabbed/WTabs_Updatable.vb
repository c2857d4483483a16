Imports IXTETO.general

Namespace UI_Tabbed
    ''' <summary>
    ''' Base updatable tab container that passes edit mode, command repository, updates, printing
    ''' and commands on to its tabs.
    ''' </summary>
    Friend Class WTabs_Updatable
        Inherits WTabs
        Implements UI_General.ISheetControl
        Implements UI_Commands.iCmdHandler

        ''' <summary>
        ''' Each WTabUp tab is asked in order, and the first result that is not OK is returned at
        ''' once. With no such tabs the result is OK.
        ''' </summary>
        Public Function DoPreSaveTemplateActions_val() As general.EOpenResult
            DoPreSaveTemplateActions_val = general.EOpenResult.OK
            'CHECK if my control is subclassed from Tab UP
            Dim t As WTab
            For Each t In p_zTabs
                If IsSubClass(t.p_control, GetType(WTabUp)) Then
                    DoPreSaveTemplateActions_val = DirectCast(t.p_control, WTabUp).DoPreSaveTemplateActions_val()
                    If DoPreSaveTemplateActions_val <> general.EOpenResult.OK Then Exit Function
                End If

            Next
        End Function

        'ЄИЧБ ЄИЧБ еее Data Connectivity Operations ЄИЧБ ЄИЧБ
        Public ReadOnly Property p_SelectedITab() As ITab
            Get
                If p_SelectedTab IsNot Nothing Then
                    Return p_SelectedTab.p_control
                End If
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property m_ViewEditMode() As UI_General.EViewEditMode
            Get
                ' Any set View bit counts as Yes.
                If m_EditMode And UI_General.EEditMode.View Then
                    Return UI_General.EViewEditMode.Yes
                End If
                Return UI_General.EViewEditMode.No
            End Get
        End Property
        'EDIT MODE functions
        Protected m_EditMode As UI_General.EEditMode = UI_General.EEditMode.Normal
        ''' <summary>
        ''' Every tab control must implement ITab, or the cast throws. The control is invalidated
        ''' even when it is not reformatted.
        ''' </summary>
        Public Overridable Sub SetEditMode(ByVal EditMode As UI_General.EEditMode, ByVal ReformatNow As UI_General.EReformatNow)
            m_EditMode = EditMode
            For Each t As WTab In p_zTabs
                DirectCast(t.p_control, ITab).SetEditMode(EditMode, ReformatNow)
            Next
            If ReformatNow = UI_General.EReformatNow.Yes Then
                Reformat()
            End If
            MyBase.Invalidate()
        End Sub

        ''' <summary>
        ''' Returns the first WTabUp_Page_View whose name matches, or Nothing.
        ''' </summary>
        Public Function FindTabByViewName(ByVal sViewName As String) As WTab
            For Each t As WTab In p_zTabs
                If IsSubClass(t.p_control, GetType(WTabUp_Page_View)) Then
                    Dim tvp As WTabUp_Page_View = t.p_control
                    If tvp.p_sViewName = sViewName Then
                        Return t
                    End If
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Tabs are told in order until one returns Disconnected, and the rest are not told. The
        ''' value returned is Disconnected in that case, and OK otherwise.
        ''' </summary>
        Public Function AboutToChange_val(ByVal ca As CChangeArgs) As general.EOpenResult
            Dim eOk As general.EOpenResult = general.EOpenResult.OK
            For Each t As WTab In p_zTabs
                If DirectCast(t.p_control, ITab).AboutToChange_val(ca) = general.EOpenResult.Disconnected Then
                    eOk = general.EOpenResult.Disconnected
                    Exit For
                End If
                eOk = general.EOpenResult.OK
            Next
            Return eOk
        End Function
        Public Overridable Function p_bIsVallid() As Boolean
            Return True
        End Function
        Public Overridable Sub Depopulate()
            For Each wt As WTab In p_zTabs
                If IsInterface(wt.p_control, GetType(ITab)) Then
                    DirectCast(wt.p_control, ITab).Depopulate()
                End If
            Next
        End Sub

        ''' <summary>
        ''' A tab added after the repository is set gets it here; its control must implement ITab.
        ''' </summary>
        Friend Overrides Sub Event_TabAdded(ByVal t As WTab)
            MyBase.Event_TabAdded(t)
            If Not m_cmr Is Nothing Then
                DirectCast(t.p_control, ITab).SetCmdManamgerReposotory(m_cmr)
            End If
        End Sub

        ''' <summary>
        ''' The repository is stored so that tabs added later receive it through Event_TabAdded.
        ''' Every existing tab control must be a WTabUp.
        ''' </summary>
        Friend Sub SetCmdManamgerReposotory(ByVal cmr As UI_Commands.CCmdManager_Repository) Implements UI_General.iCmdRepositor.SetCmdManamgerReposotory
            m_cmr = cmr
            Dim wt As WTab
            For Each wt In p_zTabs
                Dim wut As WTabUp = wt.p_control
                wut.SetCmdManamgerReposotory(cmr)
            Next wt
        End Sub
        'ЄИЧБ ЄИЧБ еее ISheetControl ЄИЧБ ЄИЧБ
        Public Overridable Function CreateANewViewFromTheDisplay() As CView_Tabs
            Return Nothing
        End Function
        Public Overridable Sub SaveViewToRegistry()
            'Do not save
        End Sub

        'ЄИЧБ ЄИЧБ еее Contruction ЄИЧБ ЄИЧБ
        Public Sub New(ByVal store As Store.CStore, ByVal env As calc.iEnv)
            MyBase.New()
            m_store = store
            m_env = env
        End Sub

        'ЄИЧБ ЄИЧБ еее Test ЄИЧБ ЄИЧБ
        Public Sub Test_Validate(ByVal ua As calc.CUpdateArgs) Implements general.IUpdateBubbleConsumer.Test_Validate
        End Sub

        'ЄИЧБ ЄИЧБ еее Blob Operations which allow it to repaint itself upon command ЄИЧБ ЄИЧБ
        'This is NOT should i force update , it is has some thing become invallid
        'such that it MUST be reconstructed.
        'It is also just a command to do it now , leaveing trhe discression to update anythig whitch is stale to the implemnatation
        Friend Overridable Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult Implements general.IUpdateBubbleConsumer.Update_try
            'When a view or tab is not visible it can still get updated by gProcessBubble.
            Dim eOk As general.ETryOpenResult = general.ETryOpenResult.OK
            'Put any code you want to run eve if there are no tabs here
            Dim bWasChanged As Boolean = True
            ' While the selected tab reports Invallid it is removed, and whichever tab is then
            ' selected is updated in turn. The loop ends when no tab is selected, a result is not
            ' OK, or a pass removes nothing. A selected control that is not a WTabUp ends it after
            ' one pass.
            While Not p_SelectedTab Is Nothing And eOk = general.ETryOpenResult.OK And bWasChanged
                bWasChanged = False
                Dim ctl As Control = p_SelectedTab.p_control
                If IsSubClass(ctl, GetType(WTabUp)) Then
                    eOk = DirectCast(ctl, WTabUp).Update_try(ua)
                    If eOk = general.ETryOpenResult.Invallid Then
                        RemoveTab(p_SelectedTab, EWithTearDown.Yes)
                        eOk = general.ETryOpenResult.OK
                        bWasChanged = True
                    End If
                End If
            End While
            ' Titles are refreshed only after an OK update, and only for ITab controls.
            If eOk = general.ETryOpenResult.OK Then
                Dim tw As WTab
                For Each tw In p_zTabs
                    If IsInterface(tw.p_control, GetType(ITab)) Then
                        Dim t As ITab = DirectCast(tw.p_control, ITab)
                        tw.EnsureTitle(t.p_sName)
                    End If
                Next
            End If
            Update_try = eOk
        End Function

        'ЄИЧБ ЄИЧБ Page Generic Internal Event Propogation ЄИЧБ ЄИЧБ
        Public Event Event_CalculationInvalidated As UI_General.EventType_CalculationInvalidated Implements UI_General.ISheetControl.Event_CalculationInvalidated
        Public Function Event_Closing(ByVal ReasonForClosure As UI_General.EReasonForClosure) As Boolean Implements UI_General.ISheetControl.Event_Closing
        End Function
        Public Sub Event_MissedRecalc() Implements UI_General.ISheetControl.Event_MissedRecalc
        End Sub
        Public Function Event_Try_Opening() As general.ETryOpenResult Implements UI_General.ISheetControl.Event_Try_Opening
        End Function
        Public Event Event_UnableToContinue As general.EventType_NoArgs Implements UI_General.ISheetControl.Event_UnableToContinue


        Public ReadOnly Property GetControl() As System.Windows.Forms.Control Implements UI_General.ISheetControl.GetControl
            Get
                Return Me
            End Get
        End Property
        Public Function MakeCheckState() As TestScript.CCheckState Implements UI_General.ISheetControl.MakeCheckState
            MakeCheckState = New TestScript.CCheckState("Tabs", Nothing)
        End Function
        ''' <summary>
        ''' Printing uses only the selected tab and returns Nothing without a selection, even though
        ''' p_bIsPrintable reports False.
        ''' </summary>
        Friend Overridable Function MakeDocumentForPrinting(ByVal pd As System.Drawing.Printing.PrintDocument, ByVal iWidth As Integer) As Object Implements UI_General.ISheetControl.MakeDocumentForPrinting
            If p_SelectedITab IsNot Nothing Then
                Return p_SelectedITab.MakeDocumentForPrinting(pd, iWidth)
            End If
            Return Nothing
        End Function
        Public Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs) Implements UI_General.ISheetControl.MarkNonGarbage
            ' Every tab is marked, shown or not, so no tab's rows are disposed of under it.
            For Each t As WTab In p_zTabs
                If IsSubClass(t.p_control, GetType(WTabUp)) Then DirectCast(t.p_control, WTabUp).MarkNonGarbage(idGarbageCollectionCycle)
            Next
        End Sub
        Public ReadOnly Property p_bIsPrintable() As Boolean Implements UI_General.ISheetControl.p_bIsPrintable
            Get
                'When it is this it can not fit on a page.
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Only "ViewSheet" is handled, and only while this control can take focus. The three
        ''' listed commands do nothing here; any other id goes to gStop.
        ''' </summary>
        Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements UI_Commands.iCmdHandler.DoCommand_Val
            Select Case sID
                Case "ViewSheet"
                    If Not FocusOn(Me) Then Exit Sub
                    Select Case CmdId
                        Case UI_Commands.ECmd.ValidateTable
                        Case UI_Commands.ECmd.RebuildTable
                        Case UI_Commands.ECmd.Compress
                        Case Else
                            gStop()
                    End Select
            End Select

        End Sub
        Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
            Get
                ' This cast requires the container to derive from CMargined.
                Return DirectCast(Me, UI_Page.CMargined).p_sWinName
            End Get
        End Property

    End Class
End Namespace
