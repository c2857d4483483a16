' Opens and closes sub-tables that hang below a row of the element grid, routes link clicks in
' cells either to those sub-tables or onward as link events, and reapplies or toggles the grid's
' term filter. Most work is split into a _try function that returns an ETryOpenResult and a _val
' or link wrapper. When the result is NoReadableSession, the wrapper starts a database read
' session, checks that the grid is still valid and runs the _try again. Data changes are bracketed
' by SuspendRecalculation, then ResumeRecalculation_try on success or AbortRecalculationSuspension
' on failure, and display changes are bracketed by SuspendDisplayUpdates/ResumeDisplayUpdates.
' SetView rebuilds columns, sort levels and filter state from a stored view, and
' ReviewCommandEnabling derives each command's enabled and visible state from the current row and
' column selection.
Imports IXTETO.Store
Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.GenericUI
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Page
Imports System.Windows.Forms
Imports IXTETO.UI_Search
Imports CmdMessaging
Imports IXTETO.backbone
Imports IXTETO.GenericUI_BusinessLogic
Imports CustomActions


Namespace UI_Table
Partial Friend Class WElementGrid
    Inherits WEGrid
    Implements IKeyboard



    ''' <summary>
    ''' Opens a computed sub-table for a term. The term's return type is evaluated against the
    ''' row-context object definition, and only an object collection with a non-zero element type
    ''' leads to a new WElementGrid_R_Calc. That grid takes this grid's edit mode and is passed to
    ''' the overload below, with the element type as the view id. A host flagged invalid gives
    ''' Invallid. If the type check fails, nothing opens and the result stays ok. A sub-grid whose
    ''' open fails is torn down and disposed here.
    ''' </summary>
    Public Function OpenSub_try(ByVal rowContainer As CRow_Element, ByVal objHost As IObj, ByVal ts As ITermSuplier, ByVal colParent As CColumn) As ETryOpenResult

        Dim eRet As ETryOpenResult = ETryOpenResult.ok
        If objHost.p_IsFlagSet(EObjFlags.Invallid) Then
            eRet = ETryOpenResult.Invallid
        Else
            Dim sError As String = ""
            Dim dt As CDataType = ts.p_term.GetReturnType(New CDataType(EDataType.obj, m_ObjDef_RowContext.p_id), sError)
            If sError = "" And Not dt Is Nothing Then
                If dt.m_dt = EDataType.ObjCollection And Not dt.p_uidElementType = 0 Then
                    'succesful
                    Dim eg As WElementGrid_R = New WElementGrid_R_Calc(m_store, ts, m_env, m_objPageContainer, EStandardCmdManagerDisplayPolicy.Allways, p_DisplayStyle, m_weight)
                    eg.SetEditMode(m_EditMode)
                    eRet = OpenSub_try(rowContainer, objHost, eg, dt.p_uidElementType, colParent)
                    If eRet <> ETryOpenResult.ok Then
                        TearDownAndDispose_ControlTree(eg)
                        eg = Nothing
                    End If
                End If
            End If
        End If
        Return (eRet)

    End Function

    ''' <summary>
    ''' Builds a sub-grid and attaches it below rowContainer; a Nothing row returns ok and does
    ''' nothing. The steps run in order, and each runs only if the previous one returned ok: apply
    ''' the sub-table view for idView, set the root object with slow elements withheld, raise the
    ''' opening event, then update design and values. Recalculation is suspended for the whole call
    ''' and is resumed only when every step succeeded; otherwise the suspension is aborted.
    ''' </summary>
    Public Function OpenSub_try(ByVal rowContainer As CRow_Element, ByVal objRoot As IObj, ByVal eg As WElementGrid_R, ByVal idView As Long, ByVal colParent As CColumn, Optional ByVal SelectAfterOpening As ESelectAfterOpening = ESelectAfterOpening.No) As ETryOpenResult
        Dim eRet As ETryOpenResult = ETryOpenResult.ok
        If rowContainer Is Nothing Then Return eRet
        Dim iRowIndex As Integer = -1
        Dim iSuspend As Integer = SuspendRecalculation()


        ' When the root object is invalid or Nothing, or no grid is given, no step runs and eRet
        ' stays ok.
        If IsObjectVallidAndNonNothing(objRoot) AndAlso Not eg Is Nothing Then
            Cursor.Current = Cursors.WaitCursor


            eg.p_imgRowHeaderSpot = p_imgRowHeaderSpot
            eg.Height = 200
            eg.SetContainer(Me)
            eg.SetCmdManamgerReposotory(m_CmdManager_Reposatory)
            ' One update-cycle id is taken here and shared by SetRoot_try and the design/value
            ' update, so both belong to the same cycle.
            Dim ua As New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.All, Nothing)

            eg.SetView(GetSubTableView(idView), EView_Components.All)
            If eRet = ETryOpenResult.ok Then eRet = eg.SetRoot_try(objRoot, ESetHostMode.WithholdSlowElements, ua)
            If eRet = ETryOpenResult.ok Then eRet = eg.Event_Try_Opening()
            If eRet = ETryOpenResult.ok Then

                eRet = eg.UpdateDisignAndValues_try(ua)
                ' An Invallid result from the update step is reported to the caller as
                ' generalfailure.
                If eRet = ETryOpenResult.Invallid Then eRet = ETryOpenResult.generalfailure

            End If

            If eRet = ETryOpenResult.ok Then


                ' The default height is half the grid panel, clamped to 100..250. A 600-pixel
                ' panel gives 300, which is lowered to 250; a 150-pixel panel gives 75, which is
                ' raised to 100.
                Dim iHeight As Integer = Math.Min(Math.Max(100, CInt(c_pnlGrid.Height / 2)), 250)

                ' An existing sub-table on this row is closed before the new one is added, and its
                ' current height carries over to the replacement.
                If Not rowContainer.p_egRider Is Nothing Then
                    iHeight = rowContainer.p_rider.p_iHeight
                    CloseSubTable(rowContainer.p_index)

                End If
                Dim rider As New CVerticalResizer(iHeight, 100, rowContainer, eg)

                ' The window name is set only when this grid has one itself; it is derived from
                ' the root object.
                If Not p_sWinName Is Nothing Then rider.SetWinName(MakeSubTableWinName(objRoot))
                rider.BackColor = p_colorFurniature
                AddRider(rowContainer.p_index, rider, colParent)
                If SelectAfterOpening = ESelectAfterOpening.Yes Then
                End If
                ' The row index is recorded only after the rider has been added, so the cleanup
                ' below can only close a sub-table this call attached.
                iRowIndex = rowContainer.p_index

            End If
        End If
        If eRet = ETryOpenResult.ok Then
            eRet = ResumeRecalculation_try(iSuspend)
        Else
            AbortRecalculationSuspension(iSuspend)
        End If
        ' If resuming recalculation reports that no read session is open, the sub-table just added
        ' is removed, so a caller such as DoLinkRequest_val can repeat the whole open inside a
        ' read session.
        If eRet = ETryOpenResult.NoReadableSession And iRowIndex >= 0 Then
            CloseSubTable(iRowIndex)
        End If

        Return eRet
    End Function
    ''' <summary>
    ''' Builds the sub-table window name from the parent name, a dot, the root's label and
    ''' ":SubTable". A CEIID root uses its description; any other object uses its instance title.
    ''' With parent name "Main" and title "Orders", the result is "Main.Orders:SubTable".
    ''' </summary>
    Private Function MakeSubTableWinName(ByVal objRow As IObj) As String
        If IsType(objRow, GetType(CEIID)) Then
            Return p_sWinName + "." + CType(objRow, CEIID).p_sDescription + ":" + "SubTable"
        Else
            Return p_sWinName + "." + objRow.p_sInstanceTitle + ":" + "SubTable"

        End If
    End Function
    ''' <summary>
    ''' Runs a link request with display updates suspended. On NoReadableSession it starts a read
    ''' session at once and converts the session id to a result with idSessionToTor. It retries only
    ''' if that result is ok and the grid is still valid, and any failure to end the session turns
    ''' the result into disconnected. The final ETryOpenResult is mapped to an EOpenResult with
    ''' TorToEor.
    ''' </summary>
    Private Function DoLinkRequest_val(ByVal e As CEventArgs_LinkRequested) As EOpenResult
        Dim iSuspend As Integer = SuspendDisplayUpdates()
        Dim eRet2 As ETryOpenResult = DoLinkRequest_try(e)
        If eRet2 = ETryOpenResult.NoReadableSession Then
            Dim iSession As Integer = m_dbs.StartReadSessionNow()
            eRet2 = idSessionToTor(iSession)
            If eRet2 = ETryOpenResult.ok Then
                If p_bIsVallid() Then
                    eRet2 = DoLinkRequest_try(e)
                Else
                    eRet2 = ETryOpenResult.Invallid
                End If
                If Not m_dbs.EndReadSession_att(iSession) Then
                    eRet2 = ETryOpenResult.disconnected
                End If
            End If

        End If
        ' Display updates are resumed on every path, after any read session has ended.
        ResumeDisplayUpdates(iSuspend, EResumeAtZeroPolicy.IfMissed)

        Return TorToEor(eRet2)
    End Function
    ''' <summary>
    ''' Opens the sub-table for one cell. The first path applies when the column's view item
    ''' supplies a table term that, evaluated in the row context, returns an object collection with
    ''' a non-zero element type; the row and supplier are then wrapped in a CTermSupplier_Tts. The
    ''' second path applies to a sub-list property of type CompRefCol or ObjCollection, which is
    ''' opened on the row's host element. When neither path matches, the result is ok and nothing
    ''' opens.
    ''' </summary>
    Private Function OpenSub_try(ByVal ce As CColumn_Element, ByVal re As CRow_Element, Optional ByVal SelectAfterOpening As ESelectAfterOpening = ESelectAfterOpening.No) As ETryOpenResult

        Dim eRet As ETryOpenResult = ETryOpenResult.ok
        Dim bSucc As Boolean = False
        If IsInterface(ce.p_ViewItem_EV, GetType(ITableTermSupplier)) Then

            Dim it As ITableTermSupplier = CType(ce.p_ViewItem_EV, ITableTermSupplier)
            Dim obj As IObj = it.GetHostObject(re)
            Dim term As CTerm = it.p_termTable
            If Not term Is Nothing And Not obj Is Nothing Then
                Dim sError As String = ""
                Dim dt As CDataType = term.GetReturnType(New CDataType(EDataType.obj, m_ObjDef_RowContext.p_id), sError)
                If sError = "" And Not dt Is Nothing Then
                    If dt.m_dt = EDataType.ObjCollection And Not dt.p_uidElementType = 0 Then

                        'succesful
                        Dim ts As CTermSupplier_Tts = New CTermSupplier_Tts(re, it)

                        eRet = OpenSub_try(re, obj, ts, ce)
                        ' bSucc is set as soon as the term path is taken, whatever its result, so
                        ' a failed term open never falls through to the sub-list path.
                        bSucc = True

                    End If

                End If
            End If

        End If
        If Not bSucc AndAlso IsInterface(ce.p_ViewItem_EV, GetType(ISubListSupplier)) Then

            Dim pd As IPropDef = CType(ce.p_ViewItem_EV, ISubListSupplier).p_pdSubList
            If Not pd Is Nothing AndAlso (pd.p_dt = EDataType.CompRefCol Or pd.p_dt = EDataType.ObjCollection) Then
                Dim eiid As CEIID = re.p_eiidRowHost
                eRet = OpenSub_try(re, re.p_eiidRowHost, pd, ce, SelectAfterOpening)
            End If
        End If

        Return eRet
    End Function


    ''' <summary>
    ''' Handles a link from an element row; rows of other types are ignored and return ok.
    ''' "ImplicitHostAndTTerm" opens the sub-table for the clicked column and asks for selection
    ''' after opening. Any other link is split into a command and an argument. An "OpenSublist"
    ''' command whose tree address resolves to a target opens that target's sub-field below the row.
    ''' Clearing sLinkValue marks a link as consumed, and only links still unhandled with an ok
    ''' result are passed on through OnLink.
    ''' </summary>
    Private Function DoLinkRequest_try(ByVal e As CEventArgs_LinkRequested) As ETryOpenResult

        Dim eRet As ETryOpenResult = ETryOpenResult.ok
        Dim sLinkValue, sCommand, sLink As String
        sLink = e.m_sLink
        sCommand = ""
        sLinkValue = ""

        If e.m_row.GetType Is GetType(CRow_Element) Or e.m_row.GetType.IsSubclassOf(GetType(CRow_Element)) Then
            Dim row As CRow_Element = CType(e.m_row, CRow_Element)
            If e.m_sLink = "ImplicitHostAndTTerm" Then
                Dim col As CColumn_Element = CType(e.m_col, CColumn_Element)
                eRet = OpenSub_try(col, row, ESelectAfterOpening.Yes)

            Else
                If LinkIntoCommandAndLinkArg(e.m_sLink, sCommand, sLinkValue) Then

                    ' "#Host" stands for the row's own host element and is replaced by that
                    ' element's tree address before the command is examined.
                    If sLinkValue = "#Host" Then
                        sLinkValue = EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(row.p_eiidRowHost, Nothing, Nothing)
                    End If
                    If sCommand = "OpenSublist" Then
                        Dim t As CTarget = TreeAddressToTarget(m_dbs, sLinkValue)
                        If Not t Is Nothing Then
                            eRet = OpenSub_try(row, t.m_eiidTarget, t.m_fdSubTarget, e.m_col)
                            sLinkValue = ""
                        End If

                    End If
                Else
                    ' A link that cannot be split into command and argument is dropped rather than
                    ' forwarded.
                    sLinkValue = ""
                End If

                ' The forwarded link is rebuilt from command and argument, so a "#Host" argument
                ' reaches listeners as the resolved address.
                If sLinkValue <> "" And eRet = ETryOpenResult.ok Then
                    OnLink(New CEventArgs_Link(CommandAndArgIntoLink(sCommand, sLinkValue)))

                End If
            End If
        End If
        Return eRet

    End Function


    ''' <summary>
    ''' A link request on the column that already has a sub-table open on this row closes that
    ''' sub-table instead of reopening it, so the same link toggles it. The assertion checks that no
    ''' readable session is open when the request arrives.
    ''' </summary>
    Protected Overrides Sub Event_LinkRequested(ByVal e As CEventArgs_LinkRequested)
        gAssert(p_db.p_ReadbleSession Is Nothing, "")
        Dim bDoRelease As Boolean = False
        If Not e.m_row.p_rider Is Nothing AndAlso e.m_row.p_rider.m_sidColumn = e.m_col.p_sidPermanent Then
            CloseSubTable(e.m_row.p_index)
            bDoRelease = True
        End If
        If Not bDoRelease Then DoLinkRequest_val(e)

    End Sub


    Friend Function GetToolBar() As IToolBar
        Return m_CmdManager.GetToolBar()
    End Function


    ''' <summary>
    ''' Checked again after each read session is started: a disposed grid, or one whose store is
    ''' Nothing, is not valid, and the retry is skipped.
    ''' </summary>
    Public Overrides Function p_bIsVallid() As Boolean
        If IsDisposed Then Return False
        Return Not m_store Is Nothing

    End Function

    ''' <summary>
    ''' Reapplies filters and retries once inside a newly started read session if the first attempt
    ''' reported NoReadableSession. Failing to start or end the session, or an invalid grid, gives
    ''' generalfailure. OnFilterConditionsMightHaveChanged is raised only when the final result is
    ''' ok, and that outcome is returned as a Boolean.
    ''' </summary>
    Private Function ReaplyFilters_Val() As Boolean
        Dim eRet As ETryOpenResult = ReaplyFilters_try(Nothing)
        Dim iReadSession As Integer
        If eRet = ETryOpenResult.NoReadableSession Then
            iReadSession = m_store.m_dbs.StartReadSession_att()
            If iReadSession >= 0 Then
                If p_bIsVallid() Then
                    eRet = ReaplyFilters_try(Nothing)
                Else
                    eRet = ETryOpenResult.generalfailure
                End If
                If Not m_store.m_dbs.EndReadSession_att(iReadSession) Then
                    eRet = ETryOpenResult.generalfailure
                End If
            Else
                eRet = ETryOpenResult.generalfailure

            End If
        End If

        If eRet = ETryOpenResult.ok Then
            OnFilterConditionsMightHaveChanged()

        End If
        Return eRet = ETryOpenResult.ok
    End Function
    ''' <summary>
    ''' Reapplies filters with recalculation suspended. On success the result of resuming becomes
    ''' the return value; on failure the suspension is aborted and the filter error is returned.
    ''' </summary>
    Private Function ReaplyFiltersInsideRecalculationSusspension_try() As ETryOpenResult
        Dim eRet As ETryOpenResult = ETryOpenResult.ok
        Dim iSuspend As Integer
        iSuspend = SuspendRecalculation()


        eRet = ReaplyFilters_try(Nothing)

        If eRet = ETryOpenResult.ok Then
            eRet = ResumeRecalculation_try(iSuspend)
        Else
            AbortRecalculationSuspension(iSuspend)
        End If
        Return eRet


    End Function
    ''' <summary>
    ''' Uses the same retry pattern as ReaplyFilters_Val around the suspended variant. A read
    ''' session that cannot be started gives disconnected instead of generalfailure, and no
    ''' filter-change notification is raised.
    ''' </summary>
    Private Function ReaplyFiltersInsideRecalcSuspension_val() As Boolean

        Dim eRet As ETryOpenResult = ReaplyFiltersInsideRecalculationSusspension_try()
        If eRet = ETryOpenResult.NoReadableSession Then
            Dim iReadSession As Integer = m_store.m_dbs.StartReadSession_att()
            If iReadSession >= 0 Then
                If p_bIsVallid() Then
                    eRet = ReaplyFiltersInsideRecalculationSusspension_try()
                Else
                    eRet = ETryOpenResult.generalfailure
                End If
                If Not m_store.m_dbs.EndReadSession_att(iReadSession) Then
                    eRet = ETryOpenResult.generalfailure
                End If
            Else
                eRet = ETryOpenResult.disconnected
            End If
        End If
        Return eRet = ETryOpenResult.ok
    End Function

    ''' <summary>
    ''' Retry wrapper for SetFilterActiveState_try. If the grid is no longer valid after the session
    ''' starts, eRet keeps NoReadableSession, so the function returns False without a retry.
    ''' </summary>
    Private Function SetFilterActiveState_Val(ByVal value As Boolean) As Boolean
        Dim eRet As ETryOpenResult = SetFilterActiveState_try(value)
        If eRet = ETryOpenResult.NoReadableSession Then
            Dim iReadSession As Integer = m_store.m_dbs.StartReadSession_att()
            If iReadSession >= 0 Then
                If p_bIsVallid() Then
                    eRet = SetFilterActiveState_try(value)
                End If
                If Not m_store.m_dbs.EndReadSession_att(iReadSession) Then
                    eRet = ETryOpenResult.generalfailure
                End If
            Else
                eRet = ETryOpenResult.generalfailure
            End If
        End If
        Return eRet = ETryOpenResult.ok
    End Function

    ''' <summary>
    ''' Default permissions for element commands, which derived grids can override: deleting is
    ''' allowed and adding is not.
    ''' </summary>
    Public Overridable ReadOnly Property p_bCanDeleteElement() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overridable ReadOnly Property p_bCanAddElement() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' When True, ReviewCommandEnabling hides the add-element menu item.
    ''' </summary>
    Public Overridable ReadOnly Property p_bIsMetaRefList() As Boolean
        Get
            Return False

        End Get
    End Property
    ''' <summary>
    ''' Recomputes the enabled and visible state of every command manager from the current
    ''' selection. Nothing happens unless the grid is valid and p_bLcalActivation is set. While
    ''' command review is suspended, the call only sets p_bCmdReviewMissed; a review that does run
    ''' clears it.
    ''' </summary>
    Private Sub ReviewCommandEnabling()

        If p_bIsVallid() And p_bLcalActivation Then

            If Not p_bCmdReviewSupended Then
                p_bCmdReviewMissed = False
                Dim bSingleColumnSelected As Boolean
                Dim bAtLeastOneColumnSelected As Boolean
                Dim bMoreThanOneColumnSelected As Boolean
                Dim bMetaRefList As Boolean
                Dim B2 As Boolean
                Dim zRows As Collection
                Dim zColumns As Collection

                zRows = GetSelectedRows()

                zColumns = GetSelectedCols()

                bSingleColumnSelected = zColumns.Count = 1
                bAtLeastOneColumnSelected = zColumns.Count > 0
                bMoreThanOneColumnSelected = zColumns.Count > 1
                bMetaRefList = p_bIsMetaRefList
                ' B2 means whole rows are selected and no columns. It gates row-level Delete and
                ' Copy in the edit manager.
                B2 = zColumns.Count = 0 And zRows.Count > 0

                ' Minimized columns are counted too, so a grid whose only columns are minimized
                ' still has cells for Find.
                Dim bAtLeastOneVallidCell As Boolean = p_iNumColumns(EIncludeMinimzed.yes) > 0 And p_iNumRows > 0

                Dim bIsBlockSelected As Boolean = Me.p_bIsBlockSelected
                Dim bIsPseudoBlockSelected As Boolean = p_bIsPseudoBlockSelected

                Dim bNotInBLockSelectMode As Boolean = Not bIsBlockSelected

                If Not m_CmdManager Is Nothing Then
                    m_CmdManager.SetCmdEnableState(ECmd.Find, p_Rows.Count > 0)
                    Dim bRows_And_Columns As Boolean = p_Rows.Count > 0 And p_zColumns.Count > 0
                    m_CmdManager.SetCmdEnableState(ECmd.ColumnFiltersEnabled, bRows_And_Columns)
                    m_CmdManager.SetCmdEnableState(ECmd.ColumnFilterForceFalse, bRows_And_Columns)
                    Dim bMinimizedColumns As Boolean = False

                    ' The scan stops at the first minimized column; the flag only decides whether
                    ' showing minimized columns is enabled.
                    For Each col As CColumn In p_zColumns
                        If col.p_MinimizedState = EMinimizedState.Minimized Then
                            bMinimizedColumns = True
                            Exit For
                        End If
                    Next

                    ' Column commands require that no rows are selected. ColumnRemove is enabled
                    ' with zero or one selected column, and commands that act on a single column
                    ' need exactly one. PropertySheet, GridHeightResize and minimizing accept
                    ' several columns.
                    m_CmdManager.SetCmdEnableState(ECmd.ColumnRemove, zColumns.Count <= 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(ECmd.RemoveSubTable, zColumns.Count = 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(ECmd.ColumnMoveLeft, zColumns.Count = 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(ECmd.GridHeightResize, zColumns.Count > 0 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(ECmd.ColumnMoveToPosition, zColumns.Count = 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(ECmd.PropertySheet, zColumns.Count >= 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(ECmd.FormatWizard, zColumns.Count = 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(ECmd.FormatPainter, zRows.Count = 0)

                    m_CmdManager.SetCmdEnableState(ECmd.ColumShowMinimizedColumns, bMinimizedColumns)
                    ' The grid's other registered commands have no ECmd name; each is enabled by
                    ' what its handler acts on.
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.MoveColumnDown, zColumns.Count = 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.FreezeCol, zColumns.Count = 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.UnfreezeCol, zColumns.Count = 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.ColumnMinimized, zColumns.Count >= 1 And zRows.Count = 0)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.ReapplyFilters, bRows_And_Columns)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.ReapplySortOrder, p_zSortLevels.Count > 0)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.ClearSorts, p_zSortLevels.Count > 0)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.SaveAsCSV, bRows_And_Columns)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.SaveAsTSV, bRows_And_Columns)
                    m_CmdManager.SetCmdEnableState(EFlatListToolBarindex.SelectAllRows, p_Rows.Count > 0)
                    ' Column menu items are shown only when no rows are selected and the grid is
                    ' not in block-select mode; most of them also need at least one selected
                    ' column.
                    Dim bRowLAndColumn As Boolean = zRows.Count = 0 And bNotInBLockSelectMode


                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.ColumnRemove, bRowLAndColumn)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.RemoveSubTable, bRowLAndColumn And bAtLeastOneColumnSelected)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.ColumnMoveLeft, bRowLAndColumn And bAtLeastOneColumnSelected)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.GridHeightResize, bRowLAndColumn And bAtLeastOneColumnSelected)

                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.ColumnMoveToPosition, bRowLAndColumn And bAtLeastOneColumnSelected)

                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.PropertySheet, bRowLAndColumn)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.ColumShowMinimizedColumns, bRowLAndColumn)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.ColumnAddMenu, bRowLAndColumn)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.FormatWizard, bRowLAndColumn And bAtLeastOneColumnSelected)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.FormatPainter, bRowLAndColumn And bAtLeastOneColumnSelected)

                    ' The formula menus appear only with no column selected and outside
                    ' block-select mode. They are enabled only when exactly one row is selected,
                    ' and hidden in every other case.
                    If zColumns.Count = 0 And bNotInBLockSelectMode Then
                        m_CmdManager.SetCmdEnableState(ECmd.ShowFormulaMenu, zColumns.Count = 0 And zRows.Count = 1)

                        m_CmdManager.SetCmdEnableState(ECmd.EditFormulaMenu, zColumns.Count = 0 And zRows.Count = 1)
                    Else
                        m_CmdManager.HideCmdMenuItem(ECmd.ShowFormulaMenu)
                        m_CmdManager.HideCmdMenuItem(ECmd.EditFormulaMenu)
                    End If
                    'BlockSelect


                    m_CmdManager.SetCmdEnableState(ECmd.CopyMode, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdEnableState(ECmd.PasteMode, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdEnableState(ECmd.PasteSpecial, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.CopyMode, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.PasteMode, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.PasteSpecial, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.SortAndFilterWindowViewMenu, bNotInBLockSelectMode)


                    m_CmdManager.SetCmdEnableState(ECmd.ColumnFilters, True)
                    m_CmdManager.SetCmdEnableState(ECmd.ColumnSorter, True)
                    ' The checked state of ColumnFilters mirrors whether the column filters are
                    ' deployed, and the command stays enabled for every selection.
                    m_CmdManager(ECmd.ColumnFilters) = p_IsColumnFiltersDeployed
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.ColumnFilters, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.ColumnSorter, bNotInBLockSelectMode)
                    m_CmdManager.SetCmdMenuItemVisibility(ECmd.FilterOnOff, bNotInBLockSelectMode)

                End If

                ' Delete, select and copy element commands are enabled only when whole rows are
                ' selected and no columns.
                If Not m_CmdManager_Ellement Is Nothing Then

                    m_CmdManager_Ellement.SetCmdEnableState(CCmdMgr_DeleteElement.ECmd.DeleteElementMenu, zColumns.Count = 0 And zRows.Count >= 1)
                    m_CmdManager_Ellement.SetCmdEnableState(CCmdMgr_DeleteElement.ECmd.SelectElementMenu, zColumns.Count = 0 And zRows.Count >= 1)
                    m_CmdManager_Ellement.SetCmdEnableState(CCmdMgr_DeleteElement.ECmd.CreateCopyOfElementMenu, zColumns.Count = 0 And zRows.Count >= 1)
                    Dim bAllowAdd As Boolean
                    Dim bOneElementOnly As Boolean = False
                    Dim bMultiElementingAllowed As Boolean = False
                    ' With more than 500 selected rows, the per-row commit check is skipped and
                    ' both select and copy are allowed. Otherwise each selected row's host element
                    ' is passed with both flags to GetCommitCmdStates, so 3 rows mean three calls.
                    ' Both flags stay False when p_etSetAsRow is Nothing.
                    If Not p_etSetAsRow Is Nothing AndAlso Not zRows Is Nothing Then
                        If zRows.Count > 500 Then
                            bMultiElementingAllowed = True
                            bOneElementOnly = True

                        Else

                            For Each r As CRow_Element In zRows
                                modElement.GetCommitCmdStates(r.p_eiidRowHost, bOneElementOnly, bMultiElementingAllowed)
                            Next

                        End If
                    End If

                    ' Delete, select and copy menu items share this base condition. Delete also
                    ' needs p_bCanDeleteElement, select needs bOneElementOnly, and copy needs
                    ' bMultiElementingAllowed.
                    Dim bEnableDeleteElement As Boolean = bNotInBLockSelectMode And zColumns.Count = 0 And zRows.Count >= 1
                    m_CmdManager_Ellement.SetCmdMenuItemVisibility(CCmdMgr_DeleteElement.ECmd.DeleteElementMenu, bEnableDeleteElement And p_bCanDeleteElement)
                    m_CmdManager_Ellement.SetCmdMenuItemVisibility(CCmdMgr_DeleteElement.ECmd.SelectElementMenu, bEnableDeleteElement And bOneElementOnly)
                    m_CmdManager_Ellement.SetCmdMenuItemVisibility(CCmdMgr_DeleteElement.ECmd.CreateCopyOfElementMenu, bEnableDeleteElement And bMultiElementingAllowed)


                    ' Adding is enabled with no column and at most one row selected, and only
                    ' where p_bCanAddElement allows it. Its menu item is hidden on meta-reference
                    ' lists and in block-select mode.
                    bAllowAdd = zColumns.Count = 0 And zRows.Count <= 1 And p_bCanAddElement
                    m_CmdManager_Ellement.SetCmdEnableState(CCmdMgr_DeleteElement.ECmd.AddElementMenu, bAllowAdd)

                    Dim bAddElementVisibile As Boolean = bNotInBLockSelectMode And zColumns.Count = 0 And Not bMetaRefList

                    m_CmdManager_Ellement.SetCmdMenuItemVisibility(CCmdMgr_DeleteElement.ECmd.AddElementMenu, bAddElementVisibile)


                End If

                ' Edit commands are set only while this grid is the edit manager's handler. Delete
                ' needs whole rows, no block selection and p_bCanDeleteElement; Copy needs a
                ' pseudo-block selection or whole rows.
                If Not m_CmdManager_Edit Is Nothing AndAlso m_CmdManager_Edit.p_CmdHandler Is Me Then
                    m_CmdManager_Edit.SetCmdEnableState(CCmdMgr_Edit.ECmd.Delete, B2 And bNotInBLockSelectMode And p_bCanDeleteElement)
                    m_CmdManager_Edit.SetCmdEnableState(CCmdMgr_Edit.ECmd.Copy, bIsPseudoBlockSelected Or B2)
                    Dim bPaste As Boolean = False
                    ' With elements on the clipboard, pasting needs no column and at most one row
                    ' selected; otherwise pasting needs a pseudo-block selection.
                    If modElement.IsElementsOnClipboard() Then
                        bPaste = zColumns.Count = 0 And zRows.Count <= 1
                    Else
                        bPaste = bIsPseudoBlockSelected

                    End If
                    m_CmdManager_Edit.SetCmdEnableState(CCmdMgr_Edit.ECmd.Paste, bPaste)
                End If

                If Not m_CmdManager_Find Is Nothing Then


                    ' FindNext needs an earlier search: a find term for expression searches or
                    ' non-empty text otherwise, plus m_iLastFind_Y of 0 or more.
                    Dim bFindLastReady As Boolean
                    If m_SearchType = ESearchTtpe.Expression Then
                        bFindLastReady = Not m_termFind Is Nothing
                    Else
                        bFindLastReady = m_sFindText <> ""
                    End If
                    bFindLastReady = bFindLastReady And m_iLastFind_Y >= 0

                    m_CmdManager_Find.SetCmdEnableState(CCmdMgr_Find.ECmd.Find, bAtLeastOneVallidCell)
                    m_CmdManager_Find.SetCmdEnableState(CCmdMgr_Find.ECmd.FindNext, bAtLeastOneVallidCell And bFindLastReady)

                End If

            Else
                p_bCmdReviewMissed = True
            End If
        End If
    End Sub


    Friend ReadOnly Property p_bTermFilter_Active() As Boolean
        Get
            Return m_bTermFilterAcctive
        End Get
    End Property
    ''' <summary>
    ''' Switches the term filter off and drops its term without reapplying filters, so the visible
    ''' rows stay unchanged until filters are next applied. The top-left area is invalidated.
    ''' </summary>
    Friend Sub ClearTermFilterWithoutRefilter()
        m_bTermFilterAcctive = False
        m_termFilterCond = Nothing
        InvallidateTopLeft()

    End Sub
    ''' <summary>
    ''' The active flag is set before filters are reapplied, so the reapply sees the new state, and
    ''' the flag stays set even when reapplying fails. Recalculation is suspended around the
    ''' reapply, and the top-left area is invalidated on every path.
    ''' </summary>
    Friend Function SetFilterActiveState_try(ByVal value As Boolean) As ETryOpenResult
        Dim eRet As ETryOpenResult = ETryOpenResult.ok
        m_bTermFilterAcctive = value
        Dim iSuspend As Integer
        iSuspend = SuspendRecalculation()
        eRet = ReaplyFilters_try(Nothing)
        If eRet = ETryOpenResult.ok Then
            eRet = ResumeRecalculation_try(iSuspend)
        Else
            AbortRecalculationSuspension(iSuspend)
        End If
        InvallidateTopLeft()
        Return eRet
    End Function

    ''' <summary>
    ''' Setting the filter term does not reapply filters or change whether the filter is active.
    ''' </summary>
    Friend Property p_term_Filter() As CTerm
        Get
            Return m_termFilterCond
        End Get
        Set(ByVal value As CTerm)
            m_termFilterCond = value
        End Set
    End Property


    ''' <summary>
    ''' Adds a column for a view item at the given index. If the new column is due for a value
    ''' update under ua, its values are filled without raising a recalculation. colRet is assigned
    ''' only on an ok result; if no column could be built, the result is ok and colRet is left
    ''' unchanged.
    ''' </summary>
    Friend Function AddCollumnAndUpdateIt_try(ByVal cv As CViewItem_Column_EV, ByVal index As Integer, ByRef colRet As CColumn, ByVal ua As CUpdateArgs) As ETryOpenResult
        Dim colNewCol As CColumn_Element
        Dim eRet As ETryOpenResult = ETryOpenResult.ok
        Dim iSuspend As Integer
        iSuspend = SuspendDisplayUpdates()
        colNewCol = AddColWithoutUpdate(CType(cv, CViewItem_Column_EV), index)
        If Not colNewCol Is Nothing Then
            If IsColumnDueForUpdate(colNewCol, ua, EUpdate.Values Or EUpdate.ValueSeperators, ERenderDataUpdatePolicy.Allways) Then

                eRet = UpdateColValues_try(colNewCol, ua, CDataGrid.ERaiseRecalc.No)

            End If
        End If
        ResumeDisplayUpdates(iSuspend, EResumeAtZeroPolicy.IfMissed)
        If eRet = ETryOpenResult.ok Then colRet = colNewCol
        Return eRet
    End Function
    ''' <summary>
    ''' Creates a column from a view item without computing values. An item whose permanent id is 0
    ''' or less gets the next free id. Nothing is returned when the item supplies no column
    ''' description. A missing item data type is recorded as none, and the item's filter, color,
    ''' minimized state and width are copied to the column.
    ''' </summary>
    Friend Function AddColWithoutUpdate(ByVal cv As CViewItem_Column_EV, ByVal index As Integer) As CColumn_Element
        Dim colNewCol As CColumn_Element = Nothing
        Dim iSuspend As Integer = SuspendDisplayUpdates()
        cv.SetElementGridParent(Me)

        Dim pid As Integer = cv.m_idPermanent
        If pid <= 0 Then pid = GetNextPermanentColumnId()
        Dim colDesc As CColDesc = cv.GetColDesc()
        If Not colDesc Is Nothing Then


            colNewCol = CType(AddColumn_Ignores(cv.p_sName, cv, pid, colDesc, cv.m_MinimizedState, index), CColumn_Element)
            colNewCol.m_tag = cv
            Dim dt As CDataType = cv.p_dtItemValue
            If dt Is Nothing Then

                dt = New CDataType(EDataType.none)
            End If

            colNewCol.m_dtAtCreation = dt
            colNewCol.SetFilter(cv.m_termFilterCond, cv.m_sFilterName)

            colNewCol.p_colorBk = cv.p_color


            SetColumnWidth(colNewCol.m_ind, cv.m_iWidth, CDataGrid.EGrid.Grid)
        End If

        ResumeDisplayUpdates(iSuspend, EResumeAtZeroPolicy.IfMissed)
        Return colNewCol

    End Function

    ''' <summary>
    ''' Applies a stored grid view, with filter events suspended for the whole call; a Nothing view
    ''' is replaced by a default one. The row type switches to the view's only while the grid has no
    ''' rows. The rest of the view is applied only when its row type matches the grid's, so a view
    ''' of another type on a non-empty grid changes nothing.
    ''' </summary>
    Friend Sub SetView(ByVal v As CView_Grid_Element, ByVal ViewComponents As EView_Components)
        Dim vType As CElementType = Nothing
        Dim iSuspend As Integer
        iSuspend = m_suspenderFilterEvent.Suspend()
        If v Is Nothing Then
            v = MakeViewElementGrid()

        End If
        If Not v Is Nothing Then
            vType = v.p_etContext
        End If

        If Not vType Is Nothing Then

            If v.p_etContext IsNot m_etSetAsRowType And p_iNumRows = 0 Then
                SetRowType(v.p_etContext)

            End If

            If v.p_etContext Is m_etSetAsRowType Then

                Dim iSuspendDisplay As Integer = SuspendDisplayUpdates()
                ClearColumns()
                v.SetObjIdSupplier(New CObjDefIdSupplier_Env(m_env))

                p_bIsRowTextShown = v.m_bShowRowTexts
                ResetRowIcons(v.m_bShowRowTexts)
                v.MoveMinimizedColumnsToTheEnd()
                ' Bound permanent ids are kept in a Collection keyed by the ids themselves, so a
                ' duplicate id in the view makes Add throw.
                m_zBoundPids = New Collection
                Dim s As String
                For Each s In v.m_zBoundPids
                    m_zBoundPids.Add(s, s)
                Next s

                ' Columns, sub-table views, the row-context object definition, the term filter and
                ' the sort levels are loaded only when the SubTableViews component is requested.
                If gIsSet(ViewComponents, EView_Components.SubTableViews) Then
                    p_iNextPermanentColumnId = v.m_iNextPermanentColumnId

                    For Each vp As CView_Grid_Element In v.m_zSubTableViews
                        RegisterSubTableView(vp.p_etContext, vp)
                    Next
                    m_ObjDef_RowContext.SetObjDefId(v.m_idObjDef_RowContext)
                    m_ObjDef_RowContext.Event_GridObjdefIdChanged()
                    m_termFilterCond = v.m_termFilterCond
                    m_bTermFilterAcctive = v.m_bFilterTermApplied
                    Dim objDefHost As IObjDef
                    For Each cve As CViewItem_Column_EV In v.p_zViewItems
                        objDefHost = Nothing
                        If Not m_objPageContainer Is Nothing Then
                            objDefHost = m_objPageContainer.p_ObjDef
                        End If

                        ' Each column item receives the grid, environment and row context before
                        ' its validity is checked. Only valid items become columns, and they are
                        ' appended at the end.
                        cve.SetElementGridParent(Me)
                        cve.SetEnvAndObjContext(m_env, m_ObjDef_RowContext)
                        If cve.p_bIsVallid Then
                            AddColWithoutUpdate(cve, -1)

                        End If
                    Next cve

                    ' Integer.MinValue marks a view with no frozen column.
                    If v.m_idPermanentRightMostFrozenCol <> Integer.MinValue Then

                        SetFrozenColumnByRightmosPermanentId(v.m_idPermanentRightMostFrozenCol)
                    End If

                    m_idPropDef_LowestSoFar = v.p_idPropDef_LowestUsed
                    ColFiltersEnabling(m_store, v.m_bColumnFilters)

                    ' Sort levels are deduplicated by column permanent id, keeping the first level
                    ' for each column, and stored as copies. Levels on columns A, B, A keep A then
                    ' B.
                    Dim zSortLevelsFiltered As New Collection

                    Dim sortLev As CSortLevel

                    For Each sortLev In v.m_zSortLevels
                        If Not zSortLevelsFiltered.Contains(sortLev.m_spermanentidCol) Then
                            zSortLevelsFiltered.Add(sortLev.MakeCopy(), sortLev.m_spermanentidCol)
                        End If
                    Next

                    SetSortLevels(zSortLevelsFiltered)
                    ' Filtering and sorting are only flagged as needed here; neither is run.
                    m_bNeedsFiltering = True
                    m_bNeedsSorting = True
                End If

                If gIsSet(ViewComponents, EView_Components.GenericGridView) Then
                    SetGenericGridView(v)

                End If
                ' Command states are reviewed for the rebuilt columns before display updates
                ' resume.
                ReviewCommandEnabling()
                p_iRowHeaderWidth = v.m_iRowHeaderWidth
                ResumeDisplayUpdates(iSuspendDisplay, EResumeAtZeroPolicy.IfMissed)

            End If
        End If
        m_suspenderFilterEvent.Resumme(iSuspend, EResumeAtZeroPolicy.IfMissed)
    End Sub

    ''' <summary>
    ''' Returns the first column whose view item has the given property-definition id, found by a
    ''' linear scan; Nothing when none matches.
    ''' </summary>
    Private Function GetColFromIdPropDef(ByVal idPropDef As Integer) As CColumn_Element
        For Each ce As CColumn_Element In p_zColumns
            If ce.p_ViewItem_EV.p_idPropDef = idPropDef Then Return ce
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Same linear scan, matching the view item's base property-definition id instead.
    ''' </summary>
    Private Function GetColFromBaseIdPropDef(ByVal idBasePropDef As Integer) As CColumn_Element
        For Each ce As CColumn_Element In p_zColumns
            If ce.p_ViewItem_EV.m_idBasePropDef = idBasePropDef Then Return ce
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Always False, and the setter ignores its value; a derived grid can override both accessors.
    ''' </summary>
    Public Overridable Property p_bBackAdder() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property


End Class

End Namespace
