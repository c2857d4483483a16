' Adds searching, test-script actions, check-state snapshots, activation and command-manager
' enabling, garbage marking, closing and nested sub-table handling to an element grid. Cmd_Find
' stores its search settings and end position in fields (m_SearchType, m_termFind, m_sFindText,
' m_aColIncluded, m_iColFindEnd, m_iRowFindEnd), and Cmd_FindNext reuses them only while
' m_iLastFind_Y is non-negative. Sub-tables are rider grids held by carrier rows. Closing, garbage
' marking and window naming are passed down to those riders. Focus entry and view changes travel
' up through m_egContainer, and sub-table views are kept only at the root grid found by
' p_egBaseContainer.
Imports IXTETO.data
Imports IXTETO.Element
Imports IXTETO.Calc
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.general
Imports IXTETO.Datagrid
Imports IXTETO.GenericUI
Imports IXTETO.Elements_Base
Imports IXTETO.UI_Commands
Imports IXTETO.Response
Imports CmdMessaging
Imports IXTETO.Macro
Imports IXTETO.UI_NodeTree
Imports IXTETO.Store

Namespace UI_Table
    Partial Friend Class WElementGrid
        Inherits WEGrid
        Implements IXTETO.general.IKeyboard

#Region "Finde"


        ''' <summary>
        ''' Starts a new search: works out which columns to search, shows the find dialog, then runs
        ''' a text search or a true/false term search from the selected cell, or from the first item
        ''' if there is none.
        ''' </summary>
        Private Sub Cmd_Find()

            EnsureRenderAllItemsValuesUptoDate()
            ' GetSoleSelectedCell reports no single selected cell with a negative Y, so
            ' bSelectionExists is False and the search starts at column 0, row 0.
            Dim coorSelectedCell As Point = GetSoleSelectedCell()
            Dim bSelectionExists As Boolean = (coorSelectedCell.Y >= 0)

            ' Resetting the last hit position leaves Cmd_FindNext inactive until a new
            ' non-negative position is recorded.
            m_iLastFind_X = -1
            m_iLastFind_Y = -1



            If FocusOn(Me) Then
                If p_bIsVallid() Then

                    ' The array has one flag per column, minimized columns included, and is
                    ' indexed by each column's m_ind.
                    m_aColIncluded = Array.CreateInstance(GetType(Boolean), p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes))
                    Dim iIncCount As Integer = 0
                    Dim zSelected As Collection = GetSelectedCols()
                    ' With no columns selected every column is searched; for example, with 5
                    ' columns all 5 flags are True and iIncCount ends at 5.
                    If zSelected.Count = 0 Then
                        For iindex = 0 To p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1
                            m_aColIncluded(iindex) = True
                        Next
                        iIncCount = p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes)
                    Else
                        Dim col As CColumn_Element
                        ' Otherwise a column is included only when its permanent id is among the
                        ' selected column ids.
                        For Each col In p_zColumns
                            If zSelected.Contains(col.p_sidPermanent) Then
                                m_aColIncluded(col.m_ind) = True
                                iIncCount += 1
                            Else
                                m_aColIncluded(col.m_ind) = False
                            End If
                        Next
                    End If

                    Dim zSelectedPropDefNames As New Collection
                    ' Property names go to the dialog only when some columns are left out, so an
                    ' empty collection means all columns are searched.
                    If iIncCount <> p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) Then
                        ' Here iiCol is the column's position in p_zColumns, not its m_ind.
                        Dim iiCol As Integer = 0
                        Dim col As CColumn_Element
                        For Each col In p_zColumns
                            If m_aColIncluded(iiCol) Then
                                zSelectedPropDefNames.Add(col.p_sPropertyName)
                            End If
                            iiCol += 1
                        Next
                    End If

                    ' Selections are cleared before the dialog opens, so a search result is not
                    ' mixed with the old selection.
                    ClearSelections()
                    Dim dlgFind As New WGenericDlg_Find(m_store, zSelectedPropDefNames, m_env, m_ObjDef_RowContext)
                    dlgFind.ShowDialog(FindForm())
                    If dlgFind.p_Result = EGenericDlgResult.OK Then
                        m_SearchType = dlgFind.p_SearchTtpe
                        m_termFind = dlgFind.p_termSearch
                        m_sFindText = dlgFind.p_sFindText
                        Dim iSearchStart_col As Integer = 0
                        Dim iSearchStart_row As Integer = 0
                        If bSelectionExists Then
                            iSearchStart_col = coorSelectedCell.X
                            iSearchStart_row = coorSelectedCell.Y
                        End If

                        ' The end position starts at the start cell and is then stepped back one
                        ' item by DecItemCoordinates, so the search ends on the item just before
                        ' the one it starts from.
                        m_iColFindEnd = iSearchStart_col
                        m_iRowFindEnd = iSearchStart_row
                        DecItemCoordinates(m_iColFindEnd, m_iRowFindEnd)

                        ' Text searches compare cell text within the included columns. Other
                        ' search types evaluate the dialog's term against each row.
                        If dlgFind.p_SearchTtpe = ESearchTtpe.Text Then
                            If dlgFind.p_ResultsType = EResultsType.Find Then
                                Call DoFind(dlgFind.p_sFindText, iSearchStart_col, iSearchStart_row, m_iColFindEnd, _
                                        m_iRowFindEnd, m_aColIncluded, dlgFind.p_ComparisonRules, EIgnoreHitOnFirst.No)
                            Else
                                Call DoFindRows(dlgFind.p_sFindText, iSearchStart_row, _
                                        m_iRowFindEnd, m_aColIncluded, dlgFind.p_ComparisonRules, EIgnoreHitOnFirst.No, dlgFind.p_ResultsType)
                                ' Row-list result types do not produce a single hit, so Find Next
                                ' is left inactive after them.
                                m_iLastFind_Y = -1
                            End If
                        Else
                            ' The term is checked before it is run. On failure the reason is shown
                            ' to the user and nothing is searched.
                            Dim sFindTermError As String = IsFindTermOK(dlgFind.p_termSearch)
                            If sFindTermError = "" Then
                                If dlgFind.p_ResultsType = EResultsType.Find Then
                                    Call DoFind_val(dlgFind.p_termSearch, iSearchStart_row, m_iRowFindEnd, EIgnoreHitOnFirst.No)
                                Else
                                    Call DoFindRows_val(dlgFind.p_termSearch, iSearchStart_row, m_iRowFindEnd, EIgnoreHitOnFirst.No, dlgFind.p_ResultsType)
                                    m_iLastFind_Y = -1
                                End If
                            Else
                                MyMsgBox(sFindTermError, MsgBoxStyle.OkOnly, "Can Not Search", Nothing)
                            End If
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns "" when the term can run against an object of the row context type and yields a
        ''' Bool. Otherwise it returns the reason with an "Invalid search expression : " prefix. For
        ''' example, a term that returns a number gives "Invalid search expression : Does not
        ''' resolve to true/false.", and a missing term gives "Invalid search expression : Not
        ''' defined.".
        ''' </summary>
        Private Function IsFindTermOK(ByVal termFind As CTerm) As String
            Dim sFindTermError As String = ""

            If termFind Is Nothing Then
                sFindTermError = "Not defined."
            Else

                ' The term is evaluated with a row object of the grid's row object definition as
                ' its context.
                Dim dt As New CDataType(EDataType.Obj, m_ObjDef_RowContext.p_id)

                If termFind.IsOkToExecute(dt, sFindTermError) Then

                    Dim dtRet As CDataType = termFind.GetReturnType(dt, sFindTermError)
                    If dtRet Is Nothing Then
                        ' A missing return type that comes without any message still has to count
                        ' as an error, so a generic text is used.
                        If sFindTermError = "" Then sFindTermError = "Unknown problem."
                    Else
                        If dtRet.m_dt <> EDataType.Bool Then
                            sFindTermError = "Does not resolve to true/false."
                        End If
                    End If
                End If

            End If

            If sFindTermError <> "" Then sFindTermError = "Invalid search expression : " & sFindTermError

            Return sFindTermError

        End Function


        ''' <summary>
        ''' Continues the previous search from the last hit, using the settings Cmd_Find stored. It
        ''' does nothing until a hit position exists.
        ''' </summary>
        Private Sub Cmd_FindNext()

            If m_iLastFind_Y >= 0 Then
                If FocusOn(Me) Then
                    If p_bIsVallid() Then
                        ' The end position is clamped to the current column and row counts,
                        ' because the grid may have shrunk since the search began.
                        If m_iColFindEnd >= p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) Then m_iColFindEnd = p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1
                        If m_iRowFindEnd >= p_iNumRows Then m_iRowFindEnd = p_iNumRows - 1
                        Dim iSearchStart_col As Integer = m_iLastFind_X
                        Dim iSearchStart_row As Integer = m_iLastFind_Y

                        If m_SearchType = ESearchTtpe.Text Then
                            ' A text search continues only if both positions are valid and the
                            ' column flag array still has one entry per column. A change in column
                            ' count stops it.
                            If IsVallidItemLocation(iSearchStart_col, iSearchStart_row) And IsVallidItemLocation(m_iColFindEnd, m_iRowFindEnd) And m_aColIncluded.Length = p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) Then
                                If m_sFindText <> "" Then
                                    ' EIgnoreHitOnFirst.Yes is passed because the search starts on
                                    ' the previous hit's cell.
                                    Call DoFind(m_sFindText, iSearchStart_col, iSearchStart_row, m_iColFindEnd, m_iRowFindEnd, m_aColIncluded, m_caseSensitveFind, EIgnoreHitOnFirst.Yes)
                                End If
                            End If
                        Else
                            Dim sFindTermError As String = IsFindTermOK(m_termFind)
                            If sFindTermError = "" Then
                                ' A term search works by row, so it moves on to the next row
                                ' before searching and then passes No.
                                IncRowIndex(iSearchStart_row)
                                If IsVallidRowInd(iSearchStart_row) And IsVallidRowInd(m_iRowFindEnd) Then
                                    If Not m_termFind Is Nothing Then
                                        Call DoFind_val(m_termFind, iSearchStart_row, m_iRowFindEnd, EIgnoreHitOnFirst.No)
                                    End If
                                End If
                            Else
                                MyMsgBox(sFindTermError, MsgBoxStyle.OkOnly, "Can Not Search", Nothing)
                            End If

                        End If
                    End If
                End If
            End If

        End Sub

#End Region 'Finde
#Region "CModuleUIHandler and acton execution"

        ''' <summary>
        ''' Runs a test-script action by id and returns an error text, or "" on success. Ids not
        ''' handled here go to the base grid. Each branch converts arg to the type its action
        ''' expects, and a different argument type fails that conversion.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String

            Dim sErr As String = ""
            Select Case idAct
                Case "TableDragDrop"
                    Dim argRowInd As CActArg_Int = arg
                    ' Simulates a drop on the given row, using the list the macro manager recorded
                    ' at StartDrag as "EiidDescriptor" data with Link effects and zero key state
                    ' and coordinates.
                    Me.Event_DragDrop(argRowInd.m_i, New DragEventArgs(New DataObject("EiidDescriptor", IXTETO.Macro.Macro.g_MacroManager.GetDraggedEDL), 0, 0, 0, DragDropEffects.Link, DragDropEffects.Link))
                Case "CheckState"
                    Dim arg_Check As TestScript.CActArg_Text = arg
                    ' An unrecognised check type leaves bufferAck unchanged and still returns no
                    ' error.
                    Select Case arg_Check.p_sText
                        Case k_sCheckType_ElementGrid_Selection
                            bufferAck = MakeSelectedStateCheck().MakeBuffer
                        Case "CmdMngrReposatry"
                            bufferAck = MakeCmdCheckState().MakeBuffer
                    End Select
                Case "StartDrag"
                    ' The scripted drag list is recorded only when it matches the list built from
                    ' the currently selected rows, so a later TableDragDrop replays a drag the
                    ' grid could actually start.
                    Dim arg_StartDrag As CActArg_EiidDescriptorList = arg
                    Dim edlDraggable As CEiidDescriptorList = MakeEdlFromSelectedRows()
                    If edlDraggable IsNot Nothing Then
                        If arg_StartDrag.m_EiidDescriptorList.Compare(edlDraggable) Then
                            IXTETO.Macro.Macro.g_MacroManager.SetDraggedEDL(arg_StartDrag.m_EiidDescriptorList)
                        Else
                            sErr = "Start Drag EDL does not match."
                        End If
                    Else
                        sErr = "Can not start drag because no rows selected."
                    End If
                Case Else
                    sErr = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
            Return sErr


        End Function

#End Region 'CModuleUIHandler and acton execution
#Region "MakeCheckState"

        ''' <summary>
        ''' Extends the base snapshot with the summary control's state, but only when that control
        ''' exists and is visible.
        ''' </summary>
        Friend Overrides Function MakeCheckState() As TestScript.CCheckState
            Dim zCheckState As TestScript.CCheckState = MyBase.MakeCheckState()
            If Not zCheckState Is Nothing Then
                If Not c_cbSummary Is Nothing Then
                    If c_cbSummary.Visible Then
                        zCheckState.AddSubState(c_cbSummary.MakeCheckState(), 0)
                    End If
                End If
            End If
            Return zCheckState
        End Function

        ''' <summary>
        ''' Collects the state of the general, edit, element and find command managers into one
        ''' snapshot, always in that order.
        ''' </summary>
        Public Function MakeCmdCheckState() As TestScript.CCheckState
            Dim zCmdCheckState As New TestScript.CCheckState("Element Grid Cmds", Nothing)
            AddCmdCheckState(zCmdCheckState, m_CmdManager)
            AddCmdCheckState(zCmdCheckState, m_CmdManager_Edit)
            AddCmdCheckState(zCmdCheckState, m_CmdManager_Ellement)
            AddCmdCheckState(zCmdCheckState, m_CmdManager_Find)
            Return zCmdCheckState
        End Function


#End Region 'MakeCheckState
#Region "OnKeyDown"

        ''' <summary>
        ''' Enter has no handling of its own here, so every key, Enter included, goes to the base
        ''' processing.
        ''' </summary>
        Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
            Select Case keyData
                Case Keys.Enter
            End Select

            Return MyBase.ProcessDialogKey(keyData)
        End Function


#End Region 'OnKeyDown
#Region "Type"

        Protected Overloads Overrides Function MakeResolveCycleId() As Integer
            Return m_store.GetResolveCycleIdInLineWithGlobalPolicyAndSuspension()
        End Function

        Public Overrides ReadOnly Property p_etSetAsRow() As IXTETO.Element.CElementType
            Get
                Return m_etSetAsRowType
            End Get
        End Property

#End Region 'Type
#Region "Number of Items and Simple Items"

        ''' <summary>
        ''' In VB And binds tighter than Or, so this reads: entered AndAlso ((no selected rows And
        ''' no selected columns) Or not active). An entered but inactive grid with a row selected
        ''' therefore allows it.
        ''' </summary>
        Friend ReadOnly Property p_bIsParaCmdAlowed() As Boolean
            Get
                Return p_bIsEntered AndAlso (GetSelectedRows.Count = 0 And GetSelectedCols.Count = 0 Or Not p_bIsActive)
            End Get
        End Property

        ''' <summary>
        ''' Validates each row whose host element id is occupied. A row whose id is not occupied
        ''' triggers gStop.
        ''' </summary>
        Public Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
            For Each row As CRow_Element In p_Rows
                If IXTETO.Element.modElement.IsEiidOccupied(row.p_eiidRowHost) Then
                    row.Test_Validate(ua)
                Else
                    gStop()
                End If

            Next
        End Sub


#End Region 'Number of Items and Simple Items
#Region "Relations"



#End Region 'Relations
#Region "Links"
        Protected Overrides Sub OnLink(ByVal e As IXTETO.general.CEventArgs_Link)


        End Sub

#End Region 'Links
#Region "Garbage Collection"

        ''' <summary>
        ''' The cycle id check makes repeated calls in the same cycle return at once, so rows and
        ''' rider grids are walked at most once per cycle.
        ''' </summary>
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs)
            If m_idLastGarbageColectionCycle <> idGarbageCollectionCycle.m_idCycle Then
                m_idLastGarbageColectionCycle = idGarbageCollectionCycle.m_idCycle
                For Each row As CRow_Element In p_Rows
                    row.MarkAsNonGarbage(idGarbageCollectionCycle)
                Next
                For Each rowContainer As CRow_Element In p_zCarrierRows
                    ' Rider grids are marked through their own MarkNonGarbage, which applies the
                    ' same once-per-cycle check.
                    rowContainer.p_egRider.MarkNonGarbage(idGarbageCollectionCycle)
                Next
            End If
        End Sub


#End Region 'Garbage Collection


        Public Overrides ReadOnly Property p_bIsFiltered() As Boolean
            Get
                ' A term filter counts as filtering even when the base grid reports none.
                Return MyBase.p_bIsFiltered OrElse m_bTermFilterAcctive
            End Get
        End Property

#Region "Paint"

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Call MyBase.OnPaint(e)

        End Sub

#End Region 'Paint
#Region "Properties"

#Region "Number of items"

        ''' <summary>
        ''' Counted afresh on each read by walking every row, so it costs one pass over the rows.
        ''' </summary>
        Friend ReadOnly Property p_iNumVisRows() As Integer
            Get
                Dim iCount As Integer = 0
                For Each rowInd As CRow In Me.p_Rows
                    If rowInd.p_bIsVisible Then
                        iCount += 1
                    End If

                Next
                Return iCount
            End Get
        End Property

#End Region 'Number of items

        ''' <summary>
        ''' Overridable factory for rows. MakeRow uses it with no host element id, so derived grids
        ''' can supply their own row type in both paths.
        ''' </summary>
        Public Overridable Function MakeElementRow(ByVal eiid As CEIID) As CRow_Element
            Dim row As New CRow_Element(Me)
            row.p_eiidRowHost = eiid
            Return row
        End Function

        Protected Overrides Function MakeRow() As CRow
            Return MakeElementRow(Nothing)

        End Function


        ''' <summary>
        ''' The DoClearHost hook runs before the rows are cleared, so overrides still see the old
        ''' rows.
        ''' </summary>
        Friend Overrides Sub ClearHost()
            DoClearHost()
            ClearRows()
        End Sub

        Public Overridable Sub DoClearHost()

        End Sub


        Public Overrides Sub ClearRows()
            ' The lookup of rows by element id is replaced before the base clears the rows, so it
            ' cannot keep entries for removed rows.
            m_zRows_ByEiid = New Hashtable()
            MyBase.ClearRows()
        End Sub


        Protected Overrides Function Event_CalculationInvallid_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
            Return m_store.EnsureRecalculation_try(ua, EUserPolicyTreatment.InLineWith)
        End Function


        ''' <summary>
        ''' The returned number must be handed back to ResumeRecalculation_try or
        ''' AbortRecalculationSuspension to end this suspension.
        ''' </summary>
        Protected Overrides Function SuspendRecalculation() As Integer
            Return m_store.SuspendGlobalRecalculation()
        End Function

        Protected Overrides Function ResumeRecalculation_try(ByVal isl As Integer) As IXTETO.general.ETryOpenResult

            ' When the suspension count returns to zero, recalculation follows the user policy, as
            ' the Allways_InLineWithUserPolicy option states.
            Return m_store.ResumeGlobalRecalculation__try(isl, EGlobalRecalculationResumeAtZeroPolicy.Allways_InLineWithUserPolicy)
        End Function

        Protected Overrides Sub AbortRecalculationSuspension(ByVal isl As Integer)
            m_store.AbortGlobalRecalculationSuspension(isl)
        End Sub

        ''' <summary>
        ''' Returns the same element type as p_etSetAsRow.
        ''' </summary>
        Friend ReadOnly Property p_etContexxt() As IXTETO.Element.CElementType
            Get
                Return m_etSetAsRowType
            End Get
        End Property


        ''' <summary>
        ''' Looks for the object definition with this id in the filter context, then the row
        ''' context, then recursively in each rider grid. It returns Nothing for a grid with no row
        ''' context, even when its filter context would match.
        ''' </summary>
        Friend Function FindObjDeffFromGrid(ByVal idObjDef As Long) As IObjDef
            If Not Me.m_ObjDef_RowContext Is Nothing Then
                If Not m_properties_ObjDef_FilterContext Is Nothing AndAlso m_properties_ObjDef_FilterContext.p_id = idObjDef Then
                    Return m_properties_ObjDef_FilterContext
                End If
                If m_ObjDef_RowContext.p_id = idObjDef Then
                    Return m_ObjDef_RowContext
                End If
                For Each riderRow As CRow_Element In p_zCarrierRows
                    Dim objDefTest As IObjDef = riderRow.p_egRider.FindObjDeffFromGrid(idObjDef)
                    If objDefTest IsNot Nothing Then Return objDefTest

                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The name match ignores case. Each column's m_tag is converted to CViewItem_Column_EV.
        ''' </summary>
        Friend Function GetColPropDef(ByVal sname As String) As IPropDef
            For Each col As CColumn In p_zColumns
                Dim colvi_ef As CViewItem_Column_EV = col.m_tag
                If colvi_ef.p_PropDef.p_sName.ToLower = sname.ToLower Then Return colvi_ef.p_PropDef
            Next
            Return Nothing
        End Function

        Friend Function GetColPropDef(ByVal idPropDef As Integer) As IPropDef
            For Each col As CColumn In p_zColumns
                Dim colvi_ef As CViewItem_Column_EV = col.m_tag
                If colvi_ef.p_idPropDef = idPropDef Then Return colvi_ef.p_PropDef
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Columns whose property data type is none are left out of the collection.
        ''' </summary>
        Friend Function GetColPropDefs() As Collection
            Dim zPds As New Collection
            For Each col As CColumn In p_zColumns
                Dim colvi_ef As CViewItem_Column_EV = col.m_tag
                If colvi_ef.p_dtPropDef <> EDataType.none Then
                    zPds.Add(colvi_ef.p_PropDef)
                End If
            Next
            Return zPds
        End Function


        ''' <summary>
        ''' Builds a list of the visible rows' host element ids, keyed by the row element type's
        ''' uid. Rows hidden by filtering are excluded.
        ''' </summary>
        Friend Function MakeFilteredList() As ZObj
            Dim zObjList As New ZObj(m_etSetAsRowType.m_uid)
            For Each row As CRow_Element In p_Rows
                If row.p_bIsVisible Then zObjList.Add(row.p_eiidRowHost)
            Next
            Return zObjList
        End Function


#End Region 'Properties
#Region "Command Managers"

        ''' <summary>
        ''' The find and element command managers are looked up by name each time the repository
        ''' changes. Both stay unchanged when there is no repository.
        ''' </summary>
        Protected Overrides Sub OnCmdManagerReposatoryChanged()
            MyBase.OnCmdManagerReposatoryChanged()
            If Not m_CmdManager_Reposatory Is Nothing Then
                m_CmdManager_Find = m_CmdManager_Reposatory.GetCmdManager("Find")
                m_CmdManager_Ellement = m_CmdManager_Reposatory.GetCmdManager("ElementManageemnt")
            End If
        End Sub

#End Region 'Command Managers
#Region "When Entering and Leaving"


#Region "Egvent Source"
        Friend Overrides Sub Event_EditStarted()
            MyBase.Event_EditStarted()

        End Sub

        Friend Overrides Sub Event_EditFinished()
            MyBase.Event_EditFinished()

        End Sub

#End Region 'Egvent Source


        ''' <summary>
        ''' The getter is worked out from entry state: entered with no rider grid holding focus. It
        ''' does not read the field the setter writes.
        ''' </summary>
        Property p_bLocalEntered() As Boolean
            Get
                If Not p_bIsEntered Then Return False
                If p_bIsSubEntered Then Return False
                Return True
            End Get
            Set(ByVal Value As Boolean)
                If Value <> m_bLocalEntered Then
                    m_bLocalEntered = Value
                    If Value Then

                    End If
                End If
            End Set
        End Property

#Region "Local activation"

        Protected Overloads Overrides Sub event_LocallyActivated()
            MyBase.event_LocallyActivated()
            ' Only the element manager is checked, because both managers are assigned together in
            ' OnCmdManagerReposatoryChanged.
            If Not m_CmdManager_Ellement Is Nothing Then
                m_CmdManager_Ellement.Enable(Me)
                m_CmdManager_Find.Enable(Me)
            End If

            SetBottomButtonDimnes(False)
            ReviewCommandEnabling()
        End Sub

        ''' <summary>
        ''' The edit manager also stops being always visible, so it can be hidden while another
        ''' control is active.
        ''' </summary>
        Protected Overrides Sub DissableCmdManagers(ByVal Qualified As EQualified)
            MyBase.DissableCmdManagers(Qualified)
            If Not m_CmdManager_Find Is Nothing Then
                m_CmdManager_Edit.p_bAllwaysVisible = False
                m_CmdManager_Edit.Dissable(Me)
                m_CmdManager_Ellement.Dissable(Me)
                m_CmdManager_Find.Dissable(Me)
            End If

        End Sub

        Protected Overrides Sub Event_LocallyDeActivated()
            MyBase.Event_LocallyDeActivated()
            SetBottomButtonDimnes(True)
        End Sub

        ''' <summary>
        ''' Local activation needs three things: focus entered here, no rider grid holding focus,
        ''' and the control sitting on a form.
        ''' </summary>
        Public Sub ReviewLocalActivationState()
            Dim bHasFore As Boolean = Not (Me.FindForm() Is Nothing)
            Me.p_bLcalActivation = p_bIsEntered And Not p_bIsSubEntered And bHasFore

        End Sub


        Protected Sub Event_AtleastOneSubEntered()
            ReviewLocalActivationState()
        End Sub

        Protected Sub Event_NoSubEntered()

            ReviewLocalActivationState()

        End Sub
#End Region 'Local activation
#Region "Sub entery"

        ''' <summary>
        ''' True while the control of any rider grid in a carrier row contains the focus.
        ''' </summary>
        Public ReadOnly Property p_bIsSubEntered() As Boolean
            Get
                For Each riderRow As CRow In p_zCarrierRows
                    If riderRow.p_rider.c_control.ContainsFocus Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Counts nested entries. Only the change from 0 to 1 triggers a review; for example, two
        ''' riders entered in turn give counts 1 and 2, and only the first review runs.
        ''' </summary>
        Protected Sub Event_SubEntered()
            m_iSubEnteryCount += 1
            If m_iSubEnteryCount = 1 Then
                Event_AtleastOneSubEntered()
            End If
        End Sub

        ''' <summary>
        ''' Only the drop back to 0 triggers a review, so leaving one of two entered riders changes
        ''' nothing.
        ''' </summary>
        Protected Sub Event_SubLeft()
            m_iSubEnteryCount -= 1
            If m_iSubEnteryCount = 0 Then
                Event_NoSubEntered()
            End If
        End Sub

#End Region 'Sub entery
#End Region 'When Entering and Leaving
#Region "Closing"

        ''' <summary>
        ''' Each rider is always asked, because its call comes before the non-short-circuit And. The
        ''' grid may close only if the base and every rider agree.
        ''' </summary>
        Public Overloads Overrides Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean
            Dim bResult As Boolean = MyBase.Event_Closing(ReasonForClosure)
            For Each RiderInd As CRow_Element In Me.p_zCarrierRows
                bResult = RiderInd.p_egRider.Event_Closing(ReasonForClosure) And bResult
            Next
            Return bResult
        End Function

#End Region 'Closing
#Region "Gui"
#Region "When Enterd"

        ''' <summary>
        ''' The container's entry count is raised before this grid reviews its own activation, so
        ''' the container deactivates itself while the sub-grid takes over.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            gAssert(Not m_CmdManager_Ellement Is Nothing, "")
            MyBase.OnEnter(e)
            If Not m_egContainer Is Nothing Then
                m_egContainer.Event_SubEntered()
            End If
            ReviewLocalActivationState()
        End Sub

        ''' <summary>
        ''' This grid reviews its own state first, and then the container's count drops, which can
        ''' reactivate the container.
        ''' </summary>
        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            Call MyBase.OnLeave(e)
            ReviewLocalActivationState()
            If Not m_egContainer Is Nothing Then
                m_egContainer.Event_SubLeft()
            End If

        End Sub


#End Region 'When Enterd
#End Region 'Gui
#Region "Entery"

        Protected Sub Event_RowElementType_MightHaveChangedDuringPropertyEdit(ByVal etContext As CElementType)
            If m_etSetAsRowType IsNot etContext Then

            End If


        End Sub

#End Region 'Entery
#Region "Property Editing"

        Public Overrides Function ImplimmentProperties_try(ByVal container As WGenericDlg_EPContainer, ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult

            Dim Result As ETryOpenResult = IXTETO.general.ETryOpenResult.Ok
            If Result = IXTETO.general.ETryOpenResult.Ok Then
                Result = MyBase.ImplimmentProperties_try(container, ua)
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Supplies the dialog hint and title directly. Every other request, SignificantChange
        ''' included, goes to the base handling.
        ''' </summary>
        Public Overrides Function DoPropertyPageWork(ByVal EPContainer As IXTETO.UI_Page.WGenericDlg_EPContainer, ByVal request As IXTETO.UI_Page.EEPStringRequests, ByRef sRet As String) As IXTETO.general.ETryOpenResult
            Dim Result As ETryOpenResult = IXTETO.general.ETryOpenResult.Ok
            Select Case request
                Case EEPStringRequests.GetPropertyDialogHint
                    sRet = "These properties affect the behaviour and the appearance of the table."
                    Return IXTETO.general.ETryOpenResult.Ok

                Case EEPStringRequests.PropertyDialogName
                    sRet = "Table Properties."
                    Return IXTETO.general.ETryOpenResult.Ok

                Case EEPStringRequests.SignificantChange

            End Select
            If Result = ETryOpenResult.Ok Then
                Result = MyBase.DoPropertyPageWork(EPContainer, request, sRet)
            End If

            Return Result

        End Function

#End Region 'Property Editing
#Region "Fendalin Data View"



        ''' <summary>
        ''' View changes are passed up the container chain, so the outermost grid learns that its
        ''' saved view changed.
        ''' </summary>
        Overrides Sub OnSavableViewChange()
            MyBase.OnSavableViewChange()
            If Not Me.m_egContainer Is Nothing Then
                m_egContainer.OnSavableViewChange()
            End If

        End Sub


#End Region 'Fendalin Data View
#Region "Fendalin Name"

        ''' <summary>
        ''' Walks m_egContainer links to the outermost grid. For grid C inside B inside A this
        ''' returns A, and a top-level grid returns Nothing.
        ''' </summary>
        Public ReadOnly Property p_egBaseContainer() As WElementGrid
            Get
                If m_egContainer Is Nothing Then Return Nothing
                If m_egContainer.p_egBaseContainer Is Nothing Then Return m_egContainer
                Return m_egContainer.p_egBaseContainer
            End Get
        End Property

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            Call MyBase.SetWinName(sWinName)
            For Each riderRow As CRow_Element In p_zCarrierRows
                ' Each rider's resizer gets a name built from its carrier row's host element id,
                ' and the summary control takes the grid name plus ".BlockSummary".
                riderRow.p_VeritcalResizer.SetWinName(MakeSubTableWinName(riderRow.p_eiidRowHost))
            Next
            If c_cbSummary IsNot Nothing Then
                c_cbSummary.SetWinName(sWinName & ".BlockSummary")
            End If
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            If c_cbSummary IsNot Nothing Then
                c_cbSummary.ClearWinName()
            End If
        End Sub

#End Region 'Fendalin Name
#Region "Sub Tables"

        ''' <summary>
        ''' Registration is passed up to the top-level grid. There the view is stored under the
        ''' element type uid, replacing any earlier view for that type.
        ''' </summary>
        Public Sub RegisterSubTableView(ByVal etRef As CElementType, ByVal v As CView_Grid_Element)
            If Not etRef Is Nothing Then
                If m_egContainer Is Nothing Then
                    If m_zSubTableViews.Contains(etRef.m_uid.ToString) Then
                        m_zSubTableViews.Remove(etRef.m_uid.ToString)
                    End If
                    m_zSubTableViews.Add(v, etRef.m_uid.ToString)
                Else
                    m_egContainer.RegisterSubTableView(etRef, v)
                End If

            End If

        End Sub

        Public Overrides Sub Event_ViewChanged()
            If Not p_egBaseContainer Is Nothing Then
                ' The current layout is stored at the root as the view for this row type, so later
                ' sub-tables of that type can reuse it.
                p_egBaseContainer.RegisterSubTableView(m_etSetAsRowType, MakeViewElementGrid)
            End If
            MyBase.Event_ViewChanged()
        End Sub

        Friend Overrides Sub Event_RiderClosureRequest(ByVal iRow As Integer)
            CloseSubTable(iRow)
        End Sub

        ''' <summary>
        ''' Removes the rider of the given row. It does nothing when no element row exists at that
        ''' index.
        ''' </summary>
        Public Sub CloseSubTable(ByVal iRow As Integer)
            Dim row As CRow_Element = Me.p_RowEllement(iRow)
            If Not row Is Nothing Then
                RemoveRider(row.p_index)
            End If
        End Sub

        Private Sub SetContainer(ByVal egContainer As WElementGrid)
            m_egContainer = egContainer
        End Sub


        ''' <summary>
        ''' Lookups always go to the root grid, where RegisterSubTableView stores the views. It
        ''' returns Nothing for an unknown type uid.
        ''' </summary>
        Private Function GetSubTableView(ByVal uidContext As Long) As CView_Grid_Element
            If Not p_egBaseContainer Is Nothing Then
                Return p_egBaseContainer.GetSubTableView(uidContext)
            End If
            If m_zSubTableViews.Contains(uidContext.ToString) Then
                Return m_zSubTableViews.Item(uidContext.ToString)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Chooses a sub-grid type for the property and opens it under the carrier row. A
        ''' calculated property with a term gets a calculation grid. A field with an apparent
        ''' reference type gets an aggregation grid if MetaRef is set, or a composition grid
        ''' otherwise. It returns Ok when no grid is made, and Invallid for an invalid host or
        ''' property.
        ''' </summary>
        Public Function OpenSub_try(ByVal rowContainer As CRow_Element, _
                                    ByVal objHost As IObj, _
                                    ByVal pdSub As IPropDef, _
                                    ByVal colParent As CColumn, _
                                    Optional ByVal SelectAfterOpening As ESelectAfterOpening = ESelectAfterOpening.No) As ETryOpenResult

            Dim trSub As ETryOpenResult = ETryOpenResult.Ok
            Dim egSub As WElementGrid_R
            ' And evaluates both sides, so pdSub.p_bIsVallid is read even for an invalid host.
            If Not objHost.p_IsFlagSet(EObjFlags.Invallid) And pdSub.p_bIsVallid Then
                If pdSub.p_Flags And EPropDefFlags.Calculation Then
                    If Not pdSub.p_term Is Nothing Then
                        Dim tr As New CTermSupplier_PropDef(objHost.p_ObjDef, pdSub)
                        Dim listdef As New CListDef_Term(tr.p_iobjContext, tr.p_term, (pdSub.p_Flags And EPropDefFlags.BackAdder) <> 0)
                        ' A calculation grid is created only when the term's list definition
                        ' resolves for the current environment.
                        If Not listdef(m_env) Is Nothing Then
                            egSub = New WElementGrid_R_Calc(m_store, tr, m_env, m_objPageContainer, EStandardCmdManagerDisplayPolicy.Allways, p_displaystyle, m_weight)
                            egSub.m_EditMode = Me.m_EditMode
                        End If

                    End If
                ElseIf IsType(pdSub, GetType(CFieldDef)) Then
                    Dim fdSub As CFieldDef = pdSub
                    If Not fdSub.p_etAparantRefType Is Nothing Then
                        If pdSub.p_Flags And EPropDefFlags.MetaRef Then
                            egSub = New WElementGrid_R_Field_Agr(m_store, fdSub, m_env, m_objPageContainer, EStandardCmdManagerDisplayPolicy.Allways, p_displaystyle, m_weight)
                        Else
                            egSub = New WElementGrid_R_Field_Comp(m_store, fdSub, m_env, m_objPageContainer, EStandardCmdManagerDisplayPolicy.Allways, p_displaystyle, m_weight)
                        End If
                        If Not egSub Is Nothing Then egSub.SetEditMode(Me.m_EditMode)
                    End If
                End If
                If Not egSub Is Nothing Then
                    ' The sub-grid's context type uid comes from the property's data type and
                    ' stays 0 when there is none.
                    Dim uidSubContextType As Long = 0
                    Dim dt As CDataType = pdSub.MakeDataType()
                    If Not dt Is Nothing Then
                        uidSubContextType = dt.p_uidElementType
                    End If
                    trSub = OpenSub_try(rowContainer, objHost, egSub, uidSubContextType, colParent, SelectAfterOpening)
                    ' A grid that fails to open is torn down and disposed, so no half-built
                    ' sub-table stays behind.
                    If trSub <> ETryOpenResult.OK Then
                        TearDownAndDispose_ControlTree(egSub)
                        egSub = Nothing
                    End If
                End If
            Else
                trSub = IXTETO.general.ETryOpenResult.Invallid
            End If
            Return trSub
        End Function

#End Region 'Sub Tables
    End Class

End Namespace
