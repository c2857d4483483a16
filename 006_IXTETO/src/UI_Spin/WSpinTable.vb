Imports IXTETO.general
Imports IXTETO.Datagrid
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.UI_General
Imports IXTETO.UI_User 
Imports IXTETO.UI_Clause 
Imports IXTETO.UI_Help
Imports IXTETO.UI_Page
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Exp_PEJ 
Imports System.ComponentModel




Namespace UI_Spin
Friend Class WSpinTable
    Inherits WDataGrid

#Region "The Host"
    Friend Overrides Sub ClearHost()
        ClearValuesToZero()
    End Sub
#End Region

#Region "Command Management"
    Private m_ViewEditMode As EViewEditMode = EViewEditMode.No


    ''' <summary>
    ''' The buttons are updated first and the layout after, because the bottom margin depends on the
    ''' edit mode.
    ''' </summary>
    Public Sub SetViewEditMode(ByVal vem As EViewEditMode)
        m_ViewEditMode = vem

        ReviewButtonEnabling()

        RefactorDisplay()
    End Sub


    'The concept is to override the wgrid add col, and add row button systems to disable it if the view is in read only mode.

    'This procidure is called periodicly to review and set the correct status of th add col, and add row buttons.  Because 
    'SavableViewChangeAlerts are not feed back to the view, it needs to both look active by a third action, like moveing the curent cell,
    'so it is not possible to set the status automaticly (by activation, etc.) Becuse it is all one window, you do not see the scroll buttons
    'or the jusitfy windows being updated.
    Public Sub ReviewButtonEnabling()
        'Controls when the addcol and add row buttons should be visible or not. 

        Dim bVisible As Boolean = (m_ViewEditMode = EViewEditMode.Yes)
        c_btnAddCol.Visible = bVisible
        c_btnAddRow.Visible = bVisible
    End Sub

    Protected Overrides Sub DoPreRefactoring(ByRef iRight As Integer)
        MyBase.DoPreRefactoring(iRight)
        Dim iNewHeight As Integer = 0

        ' Space under the grid is reserved for the add buttons only on screen and in edit mode.
        ' With a 23-pixel button the margin is 31. In read-only mode or in other display styles it
        ' is 0.
        If p_DisplayStyle = EDisplayStyle.Screen AndAlso m_ViewEditMode = EViewEditMode.Yes AndAlso Not c_btnAddCol Is Nothing Then
            iNewHeight = c_btnAddCol.Height + 8
        End If

        ' The margin is written only when it differs from the current value.
        If p_iBottomMargin <> iNewHeight Then
            p_iBottomMargin = iNewHeight
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Rows are user-ordered conditions that are reordered with the move commands, so header
    ''' sorting is turned off.
    ''' </summary>
    Public Overrides ReadOnly Property p_bIsSortable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub Cmd_MoveRowCondition(ByVal MoveRowDirection As CDataGrid.EMoveRowDirection)
        ' A move only changes order, so recalculation follows the user's policy. Adding or editing
        ' a condition forces a recalculation instead.
        If Cmd_MoveRow_Validator(MoveRowDirection) = EOpenResult.OK Then
            m_store.OnUpdate_Val(ERecalculateInstruction.AsPerUserPolicy, Nothing)
            OnSavableViewChange()
        End If
    End Sub

    Friend Overrides Function TryMoveRow(ByVal indexFrom As Integer, ByVal indexTo As Integer) As ETryOpenResult
        If IsValidRowIndex(indexFrom) And IsValidRowIndex(indexTo) Then
            Dim row As CRow_Condition = p_Row_Condition(indexFrom)
            If Not row Is Nothing Then
                Dim sName As String
                Dim term As CTerm
                Dim sHint As String

                sName = row.p_sName

                sHint = row.m_sHint
                term = row.p_termCondition

                ' A move is done by deleting the row and adding it again. indexTo therefore
                ' applies to the rows as they stand after the delete. Name, condition and hint are
                ' carried over to the new row; anything else on the row is not.
                DeleteRow(row.p_index)
                Dim rowNew As CRow_Condition = AddRowCondition(sName, term, indexTo)
                If Not rowNew Is Nothing Then
                    rowNew.m_sHint = sHint
                    Return ETryOpenResult.OK
                End If
            End If
        End If

        Return ETryOpenResult.GeneralFailure
        End Function

#Region "Garbage Collection"
    'This allows a data grid to implement the IObj garbage collection system, which allows the object heiarchy to inform objects that they are
    'in use by the context, and should not be thrown away.

    'This function is called when a garbage collection cycle is beginning.  The function is responsable for marking itself, and calling the 
    'garbage collection mark function on other objects if apropriate.

    'The garbage collection system works by the object marking itself (setting the m_idLastGarbageCollectionCycle member to the current cycle),
    'and calling the garbage collect function on all objects which should be kept.  The host object (i.e. the one that calls this function) should
    'mark itself, but generaly not need to call the garbage collection cycle function on other objects.
    Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
        MyBase.MarkNonGarbage(idGarbageCollectionCycle)

        'Mark all List objects from the list expression, because these have been created by the view.
        If m_idLastGarbageColectionCycle <> idGarbageCollectionCycle.m_idCycle Then
            m_idLastGarbageColectionCycle = idGarbageCollectionCycle.m_idCycle

            Dim obj As IObj
            For Each obj In m_zObjs
                obj.MarkAsNonGarbage(idGarbageCollectionCycle)
            Next
        End If
    End Sub

    'The system uses this idCycle number to test if the host and all list objects are allready marked.  If it is already marked, then no 
    'further marking is requrired.
    Private m_idLastGarbageColectionCycle As Integer = 0
#End Region

    Private m_objCalcContext As IObj

    ''' <summary>
    ''' The context object is the one the list term is resolved against in EnsureValues_try.
    ''' </summary>
    Public Sub SetCalcContextObject(ByVal objCalcContext As IObj)
        'This function is used to resolve the context/leading objects from m_terListTarget into objects when a valEnv is known.
        'It used to resolve m_aobjContext objects, but now it is not used to resolve anything.
        m_objCalcContext = objCalcContext
    End Sub

    'The page host.  This is the object from which the view is working in context with.  All calculations etc are based on this object.
    'this is controled by the page host class (CPPEdit) which constructs and manages the view.
    Private m_objHost As IObj
    'The object definition (ie object type) of the page host.  This is often used to generate or load object from, and it is an easy way 
    'to find the object type.
    Private m_odHost As IObjDef


    Private m_cmEdit As CCmdManager
    Private m_cmSpinTable As CCmdManager


    ''' <summary>
    ''' The managers are looked up by name each time the repository changes. If no repository is
    ''' set, the managers keep their previous values.
    ''' </summary>
    Protected Overrides Sub OnCmdManagerReposatoryChanged()
        MyBase.OnCmdManagerReposatoryChanged()

        If Not m_CmdManager_Reposatory Is Nothing Then
            m_cmEdit = m_CmdManager_Reposatory.GetCmdManager("Edit")
            m_cmSpinTable = m_CmdManager_Reposatory.GetCmdManager("SpinTable")

        End If
    End Sub

    Protected Overrides Sub event_LocallyActivated()
        MyBase.event_LocallyActivated()

        ' The add buttons are shown undimmed only while this view is locally active, and they dim
        ' again on deactivation.
        SetColButtonDimnes(False)
        SetRowButtonDimnes(False)

        ' Command managers are enabled for this view only while it is active, so menu commands are
        ' routed here.
        If Not m_cmSpinTable Is Nothing Then
            m_cmSpinTable.Enable(Me)
            m_cmEdit.Enable(Me)

        End If

    End Sub

    Protected Overrides Sub Event_LocallyDeActivated()
        MyBase.Event_LocallyDeActivated()

        SetColButtonDimnes(True)

        SetRowButtonDimnes(True)

        If Not m_cmSpinTable Is Nothing Then
            m_cmSpinTable.Dissable(Me)
            m_cmEdit.Dissable(Me)

        End If

    End Sub


    Private Sub Cmd_Copy()
        'Copies the selected item (r) in the current selected row/col (r) address to the system clipboard.

        Dim r As Collection = GetSelectedRows()
        Dim c As Collection = GetSelectedCols()

        'Make sure that a selection has been made
        If p_bIsBlockSelected Then
            WriteRectToClipboard(p_rectSelectedBlock)
        End If

        ReviewCmdEnabling()
    End Sub

    Public Overrides Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object)
        ' Paste and Cut are accepted here but do nothing, matching their permanently disabled
        ' state.
        Select Case sID
            Case "Edit"
                Select Case CmdId
                    Case ECmdEditId.Copy
                        Cmd_Copy()
                    Case ECmdEditId.Paste
                    Case ECmdEditId.Cut
                End Select

            Case "SpinTable"
                Select Case CmdId
                    Case ECmdWSpinTableId.DeleteColCondition
                        Cmd_DeleteColCondition()
                    Case ECmdWSpinTableId.MoveColumnLeft
                        Cmd_MoveColumn(EMoveColumnDirection.Left)
                    Case ECmdWSpinTableId.ColConditionProperties
                        Cmd_ColConditionProperties()
                    Case ECmdWSpinTableId.MoveColumnRight
                        Cmd_MoveColumn(EMoveColumnDirection.Right)

                    Case ECmdWSpinTableId.DeleteRowCondition
                        Cmd_DeleteRowCondition()
                    Case ECmdWSpinTableId.MoveRowDown
                        Cmd_MoveRowCondition(CDataGrid.EMoveRowDirection.Down)
                    Case ECmdWSpinTableId.RowConditionProperties
                        Cmd_RowConditionProperties()
                    Case ECmdWSpinTableId.MoveRowUp
                        Cmd_MoveRowCondition(CDataGrid.EMoveRowDirection.Up)
                End Select
        End Select

        ' The base class is called for every command, including the ones handled above.
        MyBase.DoCommand_Val(sID, CmdId, context)
    End Sub

    Sub ReviewCmdEnabling()
        ' The enable states are only recomputed while the view holds focus. OnEnter calls this
        ' again so the states are current on entry.
        If Not p_bIsEntered Then
            Return
        End If

        Dim c As Collection = GetSelectedCols()
        Dim r As Collection = GetSelectedRows()

        Dim cnc As Integer = c.Count
        Dim cnr As Integer = r.Count

        If Not m_cmEdit Is Nothing Then
            ' Paste and Cut are always off in this view. Copy is available only while a block is
            ' selected.
            m_cmEdit.SetCmdEnableState(ECmdEditId.Paste, False) 'Paste needs to be done when never there is a selected block.
            m_cmEdit.SetCmdEnableState(ECmdEditId.Cut, False) 'There is no such cmd for this view.  A CUT operation is replaced with a DeleteCol or Row.
            m_cmEdit.SetCmdEnableState(ECmdEditId.Copy, p_bIsBlockSelected)
        End If

        If Not m_cmSpinTable Is Nothing Then
            ' Delete works on any number of selected columns. Move and properties need exactly
            ' one, because they act on a single condition.
            If cnc > 0 Then
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.DeleteColCondition, (cnc > 0))
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.MoveColumnLeft, (cnc = 1))
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.MoveColumnRight, (cnc = 1))
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.ColConditionProperties, (cnc = 1))
            Else
                ' With no column selected, the column commands are hidden from the menu rather
                ' than just disabled.
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.DeleteColCondition, False)
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.MoveColumnLeft, False)
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.MoveColumnRight, False)
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.ColConditionProperties, False)
            End If

            If cnr > 0 Then
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.DeleteRowCondition, (cnr > 0))
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.MoveRowDown, (cnr = 1))
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.RowConditionProperties, (cnr = 1))
                m_cmSpinTable.SetCmdEnableState(ECmdWSpinTableId.MoveRowUp, (cnr = 1))
            Else
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.DeleteRowCondition, False)
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.MoveRowDown, False)
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.MoveRowUp, False)
                m_cmSpinTable.SetCmdMenuItemVisibility(ECmdWSpinTableId.RowConditionProperties, False)
            End If
        End If
    End Sub


    Public Overrides Sub OnSelectionChanged(ByVal e As CEventArgs_Selectable)
        MyBase.OnSelectionChanged(e)

        ReviewCmdEnabling()
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)
        p_bLcalActivation = True

        ReviewCmdEnabling()


    End Sub

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        p_bLcalActivation = False
    End Sub

#Region "List Expression"
    Private m_termList As CTerm  'Expression which returns the list of objects we are displaying in the table.

    'This returns the objdef of the object or appropriate list object which is the target of the record set.
    ReadOnly Property p_odHost() As IObjDef
        Get
            Return m_odHost
        End Get
    End Property

    'This returns the objdef of the object or appropriate list object which is the target of the record set.
    ReadOnly Property p_odTarget() As IObjDef
        Get
            ' The target is Nothing when the host or list is missing, when typing the list reports
            ' an error, or when the list is not an object collection. The add and edit commands
            ' all refuse to work in that case.
            If Not (m_odHost Is Nothing) And Not (m_termList Is Nothing) Then
                Dim dt As CDataType
                Dim sError As String = ""
                dt = m_termList.GetReturnType(New CDataType(EDataType.Obj, m_odHost.p_id), sError)
                If sError = "" And Not dt Is Nothing Then
                    If dt.m_dt = EDataType.ObjCollection Then
                        Return m_env.GetObjDef(dt.p_uidElementType, EGhost.No)
                    End If
                End If
            End If

            Return Nothing
        End Get
    End Property

    'This is the uid which defines the object type of the object which is the target of the record set.
    ReadOnly Property p_uidTarget() As Long
        Get
            ' 0 means there is no resolvable object-collection target. The p_termList setter
            ' compares this value before and after a change.
            Dim uidTarget As Long = 0
            If Not m_termList Is Nothing And Not p_odHost Is Nothing Then
                Dim dt As CDataType
                Dim sError As String = ""
                dt = m_termList.GetReturnType(New CDataType(EDataType.Obj, p_odHost.p_id), sError)
                If Not dt Is Nothing And sError = "" Then
                    If dt.m_dt = EDataType.ObjCollection Then
                        uidTarget = dt.p_uidElementType
                    End If
                End If
            End If

            Return uidTarget

        End Get
    End Property

    'Sets or gets the list term of the data grid.
    Public Property p_termList() As CTerm
        Get
            Return m_termList
        End Get
        Set(ByVal NewValue As CTerm)
            'When the list changes, automaticly clear any object doing validation here.
            Dim uidTargetOld As Long = p_uidTarget
            m_termList = NewValue
            If uidTargetOld <> p_uidTarget Then
                'If the target type changes, then the old conditions should be deleted.
                ResetConditions()
            End If
        End Set
    End Property
#End Region

    ReadOnly Property p_uidHost() As Long
        Get
            If Not m_odHost Is Nothing Then
                Return m_odHost.p_id
            End If
            Return 0
        End Get
    End Property

    'Vars for spin table rendering.
    Private m_zObjs As ZObj  'List of objects allowed are shown in this table.

    Protected Overrides Function MakeRow() As CRow
        Return New CRow_Condition()
    End Function

    Default ReadOnly Property p_Column_Condition(ByVal iCol As Integer) As CColumn_Condition
        Get
            Return CType(Me.p_Col(iCol), CColumn_Condition)
        End Get
    End Property

    ReadOnly Property p_Row_Condition(ByVal iRow As Integer) As CRow_Condition
        Get
            Return CType(Me.p_Row(iRow), CRow_Condition)
        End Get
    End Property

    Protected Overrides Sub OnLink(ByVal e As CEventArgs_Link)
        gStop()
    End Sub
    Public Overrides Sub Test_Validate(ByVal ua As CUpdateArgs)

    End Sub

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)

        'The Columns
        c_btnAddCol.SetWinName(sWinName & ".AddCol")

        'The Rows
        c_btnAddRow.SetWinName(sWinName & ".AddRow")

    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        'The Columns
        c_btnAddCol.ClearWinName()
        'The Rows
        c_btnAddRow.ClearWinName()

    End Sub

#Region "Construction"
    Private m_store As CStore
    Private m_env As IEnv

    'Constructor for this table.
    'store = Acess to the data base
    'env = The environment in which this table will be used.
    Sub New(ByVal store As CStore, _
            ByVal env As IEnv, _
            ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, _
            ByVal DisplayStyle As EDisplayStyle)
        MyBase.New(store.m_dbs, StandardCmdManagerDisplayPolicy, 0, DisplayStyle)
        m_store = store
        m_env = env
        p_ContextMenuStrip = modContextMenus.g_contextmenustripSpinTable

        ' All bottom-left buttons share the same vertical offset and a spacing of 4.
        Dim y As Integer = 6
        'Set lower left buttons.
        c_btnAddCol = New CTriButton("Add Column", Font, modUI_General.g_colorGridViewButtons, 100, "Add Column Condition.", 4)
        c_btnAddCol.ForeColor = Color.White
        AddBottomLeftButton(c_btnAddCol, y, 4)
        c_btnAddCol.p_bDim = False

        c_btnAddRow = New CTriButton("Add Row", Font, modUI_General.g_colorGridViewButtons, 100, "Add Row Condition.", 4)
        c_btnAddRow.ForeColor = Color.White
        c_btnAddRow.p_bDim = False
        AddBottomLeftButton(c_btnAddRow, y, 4)

        c_HelpBtn = New CHelpBtn(m_store, k_linkdescSpinTableButtons)
        AddBottomLeftButton(c_HelpBtn, y, 4)

    End Sub

    Private WithEvents c_btnAddCol As CTriButton
    Private WithEvents c_btnAddRow As CTriButton
    Private WithEvents c_HelpBtn As CHelpBtn
#End Region

#Region "PageEl Object"
    Function AddRowCondition(ByVal sName As String, ByVal term As CTerm, ByVal index As Integer) As CRow_Condition
        Dim iRow As Integer
        Dim row As CRow_Condition
        iRow = AddRow(index, Nothing)
        ' The row is read back by the index AddRow returns, so the name and term land on the row
        ' that was actually inserted.
        row = p_Row_Condition(iRow)
        If Not row Is Nothing Then
            Me.p_sRowName(iRow) = sName
            row.p_termCondition = term
            row.m_sConditionName = sName
        End If
        Return row
    End Function

    Function AddColCondition(ByVal sName As String, ByVal term As CTerm, ByVal index As Integer) As CColumn_Condition
        'Allocates the column
        Dim col As New CColumn_Condition(sName, term, New CColDesc(EEditOptions.OnlyRead, New CFormatter_str(ETextControlSize.SingleLine, "", 64)), GetNextPermanentColumnId())

        'Sets the column width.  This is the apparant width.
        col.p_iWidth(CColumn.EWidthType.Aparrant) = 100

        'AddCol is a wgrid method which adds the new column col to the grid.
        AddColumn_Ignores(col, index)

        Return col

    End Function

#End Region

#Region "Add Col/Row Functions"


    Private Sub Cmd_AddRowCondition()

        ' Adding a condition needs write permission. The user is asked, and the command stops if
        ' permission is not granted.
        If m_store.AffirmWritePermissions(EUserPermissions.none, CStore.EReviewWithUser.Yes) = False Then
            Return
        End If

        If Not p_odTarget Is Nothing Then
            Dim likelyhood As New WGenericDlg_EPContainer_New_NHC_SpinCondition(m_store, m_env, p_odTarget)
            If likelyhood.GetResult(Me.FindForm) = EGenericDlgResult.OK Then
                ' The view is marked changed and the store is asked to recalculate with the user
                ' policy overridden, so the new row's counts appear at once.
                OnSavableViewChange()
                AddRowCondition(likelyhood.p_NHC.m_sName, likelyhood.p_NHC.m_termContext, -1)
                m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
            End If
        Else
            modUI_General.MyMsgBox("A row condition can not be added because the spin table does not contain a valid list expression.", _
                            MsgBoxStyle.OkOnly, "Unable to add a row condition", Nothing)
        End If

    End Sub

#Region "Condition"
    Private Sub RowConditionProperties(ByVal rc As CRow_Condition)
        If rc Is Nothing Then
            Return
        End If
        If Not p_odTarget Is Nothing Then
            Dim likelyhood As New WGenericDlg_EPContainer_Properties_NHC_SpinCondition(m_store, m_env, p_odTarget, rc.p_sName, rc.m_sHint, rc.p_termCondition)
            If likelyhood.GetResult(Me.FindForm) = EGenericDlgResult.OK Then
                'Deepchange.
                rc.p_sName = likelyhood.p_NHC.m_sName
                rc.p_termCondition = likelyhood.p_NHC.m_termContext
                rc.m_sHint = likelyhood.p_NHC.m_sHint

                m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
                OnSavableViewChange()
            End If
        Else
            modUI_General.MyMsgBox("Can not edit row condition because the Spin Table does not contain a valid list expression", _
                            MsgBoxStyle.OkOnly, "Unable to edit row.", Nothing)
        End If
    End Sub

    Private Sub Cmd_RowConditionProperties()
        RowConditionProperties(p_SelectedConditionRow)
    End Sub

    Private Sub Cmd_DeleteRowCondition()
        ' Deleting conditions needs no recalculation here. The view is only marked as changed.
        DeleteSelectedRows()
        OnSavableViewChange()
    End Sub
#End Region

#Region "Condition"
    Private Sub Cmd_AddColCondition()

        If m_store.AffirmWritePermissions(EUserPermissions.none, CStore.EReviewWithUser.Yes) = False Then
            Return
        End If

        If Not p_odTarget Is Nothing Then
            Dim likelyhood As New WGenericDlg_EPContainer_New_NHC_SpinCondition(m_store, m_env, p_odTarget)
            If likelyhood.GetResult(Me.FindForm) = EGenericDlgResult.OK Then
                AddColCondition(likelyhood.p_NHC.m_sName, likelyhood.p_NHC.m_termContext, -1)
                OnSavableViewChange() 'For Cmd_AddColCondition
                m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
            End If
        Else
            modUI_General.MyMsgBox("A column condition can not be added because the spin table does not contain a valid list expression.", _
                            MsgBoxStyle.OkOnly, "Unable to add a column condition", Nothing)
        End If
    End Sub
#End Region

    ReadOnly Property p_SelectedConditionColumn() As CColumn_Condition
        Get
            Return CType(p_SelectedCol, CColumn_Condition)
        End Get
    End Property

    ReadOnly Property p_SelectedConditionRow() As CRow_Condition
        Get
            Return CType(p_SelectedRow, CRow_Condition)
        End Get
    End Property

    Private Sub ColConditionProperties_val(ByVal cc As CColumn_Condition)

        If cc Is Nothing Then
            Return
        End If

        If Not p_odTarget Is Nothing Then
            Dim likelyhood As New WGenericDlg_EPContainer_Properties_NHC_SpinCondition(m_store, m_env, p_odTarget, cc.m_sLabel, cc.m_sHint, cc.p_termCondition)
            If likelyhood.GetResult(Me.FindForm) = EGenericDlgResult.OK Then
                'Deepchange
                SetColumnLabel_Ignores(cc.m_ind, likelyhood.p_NHC.m_sName)
                SetColumnMarker(cc.m_ind, likelyhood.p_NHC.m_sName)
                cc.p_termCondition = likelyhood.p_NHC.m_termContext
                cc.m_sHint = likelyhood.p_NHC.m_sHint

                m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
                OnSavableViewChange()
            End If
        Else
            modUI_General.MyMsgBox("Can not edit column condition because the Spin Table does not contain a valid list expression", _
                            MsgBoxStyle.OkOnly, "Unable to edit column.", Nothing)
        End If
    End Sub

    Private Sub Cmd_ColConditionProperties()
        ColConditionProperties_val(p_SelectedConditionColumn)
    End Sub

#Region "Rquest Properties Edit"
    Public Event Event_RequestPropertiesEdit As EventType_NoArgs
    Public Overridable Sub OnRequestPropertiesEdit()
        RaiseEvent Event_RequestPropertiesEdit(Me, New EventArgs)
    End Sub
#End Region

    Private Sub Cmd_DeleteColCondition()
        DeleteSelectedColumns()
        OnSavableViewChange()
    End Sub

    ''' <summary>
    ''' Editing the table's own properties is left to whoever handles Event_RequestPropertiesEdit.
    ''' The view is marked changed whatever that handler does.
    ''' </summary>
    Private Sub Cmd_EditSpinTableProperties()
        OnRequestPropertiesEdit()
        OnSavableViewChange()
    End Sub

    ''' <summary>
    ''' Dropping the cached list means the next tabulation counts nothing until the list term
    ''' resolves again.
    ''' </summary>
    Public Sub ClearList()
        m_zObjs = Nothing
        Invalidate()
    End Sub

    Public Sub ClearConditions()
        ' Display updates are suspended so that clearing columns and rows draws once, on resume.
        Dim idRefreshOn_EndDataUpdates As Integer = SuspendDisplayUpdates()
        ClearColumns()
        ClearRows()
        Invalidate()

        ResumeDisplayUpdates(idRefreshOn_EndDataUpdates, EResumeAtZeroPolicy.IfMissed)


    End Sub
    Public Sub ResetConditions()
        ClearConditions()
        ' The default conditions are one "All" row and one "All" column, each a literal true. The
        ' single cell then counts every listed object, so 25 objects show 25.
        AddColCondition("All", New CTermLiteral(m_env, True), -1)
        AddRowCondition("All", New CTermLiteral(m_env, True), -1)
    End Sub

    Function EnsureValues_try(ByVal ua As CUpdateArgs) As ETryOpenResult
        Dim sError As String = ""
        Dim result As ETryOpenResult

        ' VB array bounds are upper indexes, so with 3 columns and 2 rows this allocates 4 x 3
        ' cells, one spare in each direction. The array is indexed (column, row) in the same order
        ' as p_zColumns and p_Rows.
        Dim objResults(p_iNumColumns(CDataGrid.EIncludeMinimzed.Yes), p_Rows.Count) As Integer
        Dim rendermode As ERenderDataUpdatePolicy = ERenderDataUpdatePolicy.IfValueDifferent
        ' On the initial update every cell is rendered. After that, only cells whose count changed
        ' are redrawn.
        If ua.p_bInitial Then
            rendermode = ERenderDataUpdatePolicy.Allways
        End If

        'Clear all values
        Dim iXRow As Integer = 0
        Dim iXCol As Integer
        Dim cr As CRow_Condition
        Dim cc As CColumn_Condition

        For Each cr In p_Rows
            iXCol = 0
            For Each cc In p_zColumns
                objResults(iXCol, iXRow) = 0
                iXCol += 1
            Next
            iXRow += 1
        Next

        'Try getting the list of objects.  Because it is posible to have a list which is derived inside an obj which is itteratable
        'and this view is outside the itteration the list returns all the objeects which would result in all itterations of the 
        'list, there is in fact no guarentee to have it defined.
        Dim valMain As Object
        Dim valCondition As Object
        If Not m_objHost Is Nothing And Not m_termList Is Nothing And Not p_odTarget Is Nothing Then

            ' The list is taken only when it resolves to exactly a ZObj; a GeneralFailure on the
            ' list counts as OK. In either case m_zObjs keeps whatever it held before, which is
            ' Nothing right after SetView or ClearList.
            result = m_termList.Resolve_try(m_objCalcContext, New CResAssist(m_objCalcContext), ua, sError, valMain)
            If result = ETryOpenResult.OK And sError = "" And Not valMain Is Nothing Then
                If valMain.GetType Is GetType(ZObj) Then
                    m_zObjs = valMain
                End If
            ElseIf result = ETryOpenResult.GeneralFailure Then
                result = ETryOpenResult.OK
            End If

            If result = ETryOpenResult.OK And Not m_zObjs Is Nothing Then

                'This is a list expression.  Tabulate the objs in the zobj
                Dim objSample As IObj
                For Each objSample In m_zObjs

                    'Evaluate each condition against it
                    iXRow = 0
                    ' A cell counts the objects that pass both its row and its column condition.
                    ' For example, with 10 listed objects, a row condition true for 6 of them, and
                    ' a column condition true for 4 of those 6, the cell shows 4.
                    For Each cr In p_Rows

                        If Not cr.p_termCondition Is Nothing Then
                            result = cr.p_termCondition.Resolve_try(objSample, New CResAssist(objSample), ua, sError, valCondition)
                            ' A row condition that fails with GeneralFailure, or yields no value,
                            ' is taken as false, so that row counts nothing for this object and
                            ' tabulation goes on.
                            If result = ETryOpenResult.GeneralFailure Or result = ETryOpenResult.OK Then
                                If valCondition Is Nothing Then
                                    valCondition = False
                                End If
                                result = ETryOpenResult.OK
                                If valCondition Then

                                    'Row passed condition, so evaluate each col.
                                    iXCol = 0
                                    For Each cc In p_zColumns

                                        ' valCondition is reused here. The row's truth value was
                                        ' already tested above, so overwriting it per column does
                                        ' not affect the row.
                                        result = cc.p_termCondition.Resolve_try(objSample, New CResAssist(objSample), ua, sError, valCondition)
                                        ' Only results other than OK and GeneralFailure stop
                                        ' tabulation. That exit is passed up through the row and
                                        ' object loops, and no values reach the display.
                                        If result = ETryOpenResult.GeneralFailure Or (result = ETryOpenResult.OK And valCondition Is Nothing) Then
                                            'If it fails, just ignore it (assume it is false)
                                            'Or, if result is true but no value is returned.  This is wierd, but don't show an error.  just act as false
                                            valCondition = False
                                            result = ETryOpenResult.OK
                                        ElseIf result <> ETryOpenResult.OK Then
                                            Exit For
                                        End If

                                        'Fully passed condition.  Add 1 to the target
                                        If valCondition Then
                                            objResults(iXCol, iXRow) += 1
                                        End If

                                        iXCol += 1
                                    Next
                                End If
                            End If

                        End If
                        If result <> ETryOpenResult.OK Then
                            Exit For
                        End If
                        iXRow += 1
                    Next

                    If result <> ETryOpenResult.OK Then
                        Exit For
                    End If

                Next
            End If
        End If

        'Move data into display
        If result = ETryOpenResult.OK Then
            SetValues(objResults, rendermode)
            iXRow = 0
            Dim item As CItem
            For Each cr In p_Rows
                iXCol = 0
                For Each cc In p_zColumns
                    item = p_Item(iXCol, iXRow)
                    item.SetValue_try(objResults(iXCol, iXRow), rendermode)
                    iXCol += 1

                Next
                iXRow += 1
            Next
        End If

        Return result

    End Function

    Sub ClearResultsArrayToZero(ByVal aResults As Integer(,))
        Dim iXRow As Integer = 0
        Dim iXCol As Integer
        Dim cr As CRow_Condition
        Dim cc As CColumn_Condition

        ' The array is expected to be sized from the same columns and rows, as ClearValuesToZero
        ' does.
        If p_Rows Is Nothing Then
            Return
        End If

        For Each cr In p_Rows
            iXCol = 0
            For Each cc In p_zColumns
                aResults(iXCol, iXRow) = 0
                iXCol += 1
            Next
            iXRow += 1
        Next
    End Sub

    Sub SetValues(ByVal aResults As Integer(,), ByVal RenderDataUpdatePolicy As ERenderDataUpdatePolicy)
        Dim iXRow As Integer = 0
        Dim iXCol As Integer

        Dim cr As CRow_Condition
        Dim cc As CColumn_Condition
        Dim item As CItem

        For Each cr In p_Rows
            iXCol = 0

            ' Cells are addressed by position, so aResults must have at least as many columns and
            ' rows as the grid.
            For Each cc In p_zColumns
                item = p_Item(iXCol, iXRow)
                item.SetValue_try(aResults(iXCol, iXRow), RenderDataUpdatePolicy)
                iXCol += 1
            Next
            iXRow += 1
        Next
    End Sub

    ''' <summary>
    ''' Conditions stay in place; only their counts are set to 0. ClearHost uses this when the host
    ''' goes away.
    ''' </summary>
    Sub ClearValuesToZero()
        Dim aResults(p_iNumColumns(CDataGrid.EIncludeMinimzed.Yes), p_Rows.Count) As Integer
        ClearResultsArrayToZero(aResults)
        SetValues(aResults, ERenderDataUpdatePolicy.IfValueDifferent)
    End Sub

#End Region

    ''' <summary>
    ''' Double-clicking a header opens that condition's properties. The base handler runs afterwards
    ''' for every panel.
    ''' </summary>
    Protected Overrides Sub Event_DoubleClick(ByVal GridPanel As CDataGrid.EGridPanel, ByVal e As CEventArgs_Item)
        Select Case GridPanel

            Case CDataGrid.EGridPanel.ColHeader
                'Handles the action for a column header.
                If IsValidColIndex(e.m_iCol) Then
                    ' The default property indexes columns, so Me(i) is the column condition at i.
                    Dim cc As CColumn_Condition = Me(e.m_iCol)
                    ColConditionProperties_val(cc)
                End If

            Case CDataGrid.EGridPanel.RowHeader
                'Handles the action for a row header.
                If IsValidRowIndex(e.m_iRow) Then
                    Dim cr As CRow_Condition = Me.p_Row_Condition(e.m_iRow)
                    RowConditionProperties(cr)
                End If

        End Select

        MyBase.Event_DoubleClick(GridPanel, e)
    End Sub

    Sub SetView(ByVal vs As CViewItem_Clause_SpinTable)
        Dim idRefreshOn_EndDataUpdates As Integer = SuspendDisplayUpdates()
        ' Conditions and the cached list are cleared before the new view is loaded, so nothing
        ' from a previous view survives. Display updates stay suspended until every condition is
        ' added.
        ClearConditions()
        ClearList()

        m_odHost = vs.m_odContext
        m_termList = vs.m_termList
        ' Without a list term, no conditions are loaded and the table stays empty.
        If Not m_termList Is Nothing Then
            Dim colcond As CColumn_Condition
            Dim vs1 As CViewItem_Cond
            Dim vs2 As CViewItem_Cond

            For Each vs1 In vs.m_zColConditions
                colcond = AddColCondition(vs1.m_sName, vs1.m_termCondition, -1)
                If Not colcond Is Nothing Then
                    ' Saved widths are applied after each column is added, because AddColCondition
                    ' always starts a column at 100.
                    Me.SetColumnWidth(colcond.m_ind, vs1.m_iWidth, CDataGrid.EGrid.Grid)
                End If
            Next

            For Each vs2 In vs.m_zRowConditions
                AddRowCondition(vs2.m_sName, vs2.m_termCondition, -1)
            Next
            p_iRowHeaderWidth = vs.m_iRowHeaderWidth
        End If

        ResumeDisplayUpdates(idRefreshOn_EndDataUpdates, EResumeAtZeroPolicy.IfMissed)


    End Sub

    ''' <summary>
    ''' The host's object definition is taken from the host itself, so ppe must not be Nothing.
    ''' </summary>
    Sub SetPageHost(ByVal ppe As IObj)
        m_objHost = ppe
        m_odHost = ppe.p_ObjDef
    End Sub

    ''' <summary>
    ''' Updates are suspended while counting, so the grid redraws once when they resume rather than
    ''' once per cell.
    ''' </summary>
    Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult
        'This is called the first time that the display page occurs, and any object in the configuration has changed.

        Dim result As ETryOpenResult = ETryOpenResult.OK
        'Turn off display updates, so that the display updating is less excessive.
        Dim idRefreshOn_EndDataUpdates As Integer = SuspendDisplayUpdates()

        If result = ETryOpenResult.OK Then
            result = EnsureValues_try(ua)
        End If

        'Fire off a refresh event on turning the display updates back on.
        ResumeDisplayUpdates(idRefreshOn_EndDataUpdates, EResumeAtZeroPolicy.IfMissed)

        Return result

    End Function

    ''' <summary>
    ''' The command runs only if focus can be moved to this view, so command enabling then reflects
    ''' this view.
    ''' </summary>
    Private Sub c_btnAddCol_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAddCol.Click
        If modGeneral.FocusOn(Me) Then
            Cmd_AddColCondition()

        End If
    End Sub

    Private Sub c_btnAddRow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAddRow.Click
        If modGeneral.FocusOn(Me) Then
            Cmd_AddRowCondition()
        End If
    End Sub


End Class
End Namespace
