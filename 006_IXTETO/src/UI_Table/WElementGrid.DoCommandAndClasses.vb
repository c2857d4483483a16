' Routes menu and toolbar commands, given as a group name and a command number, to handlers on the
' element grid, then refreshes command enabling. It also edits and clears sort order, builds
' in-cell edit controls, and adds new columns. Adding a column runs through three steps:
' Cmd_AddNewColumn checks permissions and works out the insert index, the private AddNewColumn_val
' shows the properties dialog, and the public AddNewColumn_val builds the column and recalculates.
' Small nested classes hold branch records, adapt a table term supplier for one row, match
' expected bound columns and pair a value with its text.
#Region "Imports"
Option Strict On

Imports Microsoft.VisualBasic.Collection
Imports System.ComponentModel

Imports System.Drawing.Printing

Imports IXTETO.general
Imports IXTETO.general.modGeneral
Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.UI_General
Imports IXTETO.UI_General.modUI_General
Imports IXTETO.UI_IntegralDd
Imports IXTETO.UI_IntegralDd.mod_IntegralDD
Imports IXTETO.Element
Imports IXTETO.Store
#End Region

Namespace UI_Table

Partial Friend Class WElementGrid
	Inherits WEGrid
  Implements general.IKeyboard

  ''' <summary>
  ''' Acts only when the grid is not disposed and has focus. Group names must match exactly,
  ''' including "ElementManageemnt", and unknown ids or numbers do nothing. Quick row insertion is
  ''' reachable both as ElementGrid 12 and ElementManageemnt 3.
  ''' </summary>
  Public Overrides Sub DoCommand_Val(ByVal sId As String, ByVal CmdId As Integer, ByVal context As Object)

    If Not m_bDisposed Then
      If FocusOn(Me) Then
        Select Case sId
          Case "Edit"
            Select Case CmdId
              Case 1 : Me.Cmd_Copy_Val()
              Case 0 : Me.Cmd_Cutt_MightWrite()
              Case 2 : Me.Cmd_Paste()
            End Select
          Case "Find"
            Select Case CmdId
              Case 0 : Me.Cmd_Find()
              Case 1 : Me.Cmd_FindNext()
            End Select
          Case "ElementGrid"
            Select Case CmdId
              Case 0 : Me.Cmd_TogleColumnFilters()
              Case 2 : Me.Cmd_ReaplyFilters_Val()
              Case 8 : Me.Cmd_SelectAllRows()
              Case 7 : Me.Cmd_DeleteSeltedColumns()
              Case 6 : Me.Cmd_MoveColumn(EMoveColumnDirection.Right)
              Case 5 : Me.Cmd_MoveColumn(EMoveColumnDirection.Left)
              Case 9 : Me.Cmd_ColumnProperties_Validator()
              Case 20 : Me.Cmd_FreezeColumn()
              Case 21 : Me.Cmd_UnFreezeColumn()
              Case 10 : Me.Cmd_MinimizeColumns()
              Case 11 : Me.Cmd_MaximizeAllColumns()
              Case 12 : Me.Cmd_InsertRowAtSelection_Validator(GenericUI.ECreationMode.Quick, Nothing, Nothing)
              Case 13 : Me.Cmd_InsertRowAtSelection_Validator(GenericUI.ECreationMode.Load, Nothing, Nothing)
              Case 3 : Me.ReaplySorts()
              Case 4 : Me.Cmd_EditSortOrder()
              Case 14 : Me.Cmd_ClearSorts()
              Case 18 : Me.Cmd_SaveAsCSV()
              Case 19 : Me.Cmd_SaveAsTSV()
            End Select
          Case "ElementManageemnt"
            Select Case CmdId
              Case 0 : Me.Cmd_DeleteSelectedElementRows_Validator()
              Case 1 : Me.Cmd_Commit()
              Case 2 : Me.Cmd_Uncommit()
              Case 3 : Me.Cmd_InsertRowAtSelection_Validator(GenericUI.ECreationMode.Quick, Nothing, Nothing)
            End Select
        End Select
      End If
    Else
      ' Reached only when the grid is disposed; no command runs in that state.
      gStop()
    End If

    ' Runs on every path, disposed or not, so enabled states reflect whatever the command just
    ' changed.
    Me.ReviewCommandEnabling()
  End Sub


  ''' <summary>
  ''' Sort levels are applied and re-sorted only when the dialog returns OK; the dialog is owned by
  ''' the hosting form.
  ''' </summary>
  Private Sub Cmd_EditSortOrder()
    Dim form As New WGeneridDlg_EditSortOrder(m_store, Me)
    form.ShowDialog(Me.FindForm)

    If form.p_Result = EGenericDlgResult.OK Then
      Me.SetSortLevels(form.p_zSortLevels)
      Me.ReaplySorts()
    End If
    ' A form shown with ShowDialog is not disposed on close, so it is released here on both the OK
    ' and cancel paths.
    form.Dispose()
  End Sub

  Private Sub Cmd_ClearSorts()
    Me.ClearSorts_val()

    ' Clearing sorts alone does not announce the change, so the view-changed event is raised
    ' afterwards.
    Me.Event_ViewChanged()
  End Sub

  '---------------------------------------------------------------------------------------
  ' Procedure : GetEditControl
  '---------------------------------------------------------------------------------------
  Protected Overrides Function GetEditControl_Val(ByVal iRow As Integer, ByVal sCol As String) As IEditable
    ' this is needed mostly by modgridd datanavitation
    Dim bSucess As Boolean
    ' The column is looked up by name through the CDataGrid view of this grid; an unknown name
    ' gives Nothing and no control.
    Dim col As CColumn = DirectCast(Me, CDataGrid).p_Col(sCol)
    Dim btc, ctcTreturn As IBindableEditControl

    Dim zreRow As CRow_Element = Me.p_RowEllement(iRow)

    bSucess = False

    If Not col Is Nothing And Not zreRow Is Nothing Then
      Dim eiid As CEIID = zreRow.p_eiidRowHost

      ' Only rows whose host eiid is occupied get an edit control; empty rows fall through and
      ' return Nothing.
      If IsEiidOccupied(eiid) Then
        Dim ev As CViewItem_Column_EV = CType(col.m_tag, CViewItem_Column_EV)
        ' CType throws if the column tag is not a CViewItem_Column_EV.
        btc = ev.MakeBindableEditControl(m_env, Me.m_etSetAsRowType, BorderStyle.None)

        If Not btc Is Nothing Then
          Dim fld As CField = ev.GetHostFieldFromHostEiid(eiid)
          ' The row eiid is mapped to both the host field and the target eiid, so the control
          ' binds to what the column shows rather than to the row itself.
          Dim eiidTarget As CEIID = ev.GetTargetEiidFromRowEiid(eiid)
          bSucess = SetEditControlHost_Val(btc, fld, eiidTarget)

        Else
          bSucess = False

        End If
      End If
    End If

    ' A control that was built but failed to bind is not returned; the caller sees Nothing in
    ' every failure case.
    If bSucess Then
      ctcTreturn = btc
    End If

    Return ctcTreturn
  End Function


  '---------------------------------------------------------------------------------------
  ' Procedure : RowCreationMode
  ' Purpose   : adding a row by clicking the add row button
  '---------------------------------------------------------------------------------------
  '
  Public Overridable ReadOnly Property p_BtnRowCreationMode() As GenericUI.ECreationMode
    Get
      ' Always Quick here; the property is overridable so a derived grid can use another creation
      ' mode for the add-row button.
      Return GenericUI.ECreationMode.Quick
    End Get
  End Property

  Protected Overrides Sub Event_AddRowClicked()

    ' Records the add-row feedback flag before inserting, so it is set even if the insert is
    ' rejected.
    Call SetFeedBackFlag(FBrabeVikFeatureFlags.AddRow)
    Me.Cmd_InsertRowAtSelection_Validator(Me.p_BtnRowCreationMode, Nothing, Nothing)

  End Sub

  '00000000000000000000000000000000000000000000000000000000000000000000000
  ' regularly Adding a new col without any column properties involved 
  ' must be done through Drag And drop   Jan 27, 2008
  '
  Friend Function AddNewColumn_val(ByVal vip As CViewItemProperties, ByVal index As Integer, Optional ByVal idViewItem As Integer = 0) As general.EOpenResult
    Dim res As EOpenResult = EOpenResult.OK

    ' Only the two calc property types add a grid column. FieldDef only adds to the data
    ' dictionary, and any other type returns OK without changing anything.
    Select Case vip.p_PropertyType
      Case EPropertyType.view_Calc_value, EPropertyType.view_Calc_table
        Dim zterm As CTerm = vip.p_FieldDefProps.p_term
        ' A calc property without a term adds nothing and still returns OK.
        If Not zterm Is Nothing Then
          ' The value returned here must be passed back to ResumeDisplayUpdates so nested
          ' suspensions resume correctly.
          Dim nowUpdating As Integer = Me.SuspendDisplayUpdates
              ' Passing 0 asks for a fresh id, so callers that are restoring a known column can
              ' keep its id.
              If idViewItem = 0 Then idViewItem = Me.GetNextPropertyDefId()
              Dim zcvc As CViewItem_Column_EV = New CViewItem_Column_EV_term(Me.m_store, 0, Me.m_etSetAsRowType, _
                                                                             idViewItem, vip.p_sMarker, vip.p_sHint, _
                                                                             vip.p_FieldDefProps.p_term, vip.p_sTypedFormat)
          zcvc.SetEnvAndObjContext(Me.m_env, Me.m_ObjDef_RowContext)
              zcvc.SetElementGridParent(Me)
          ' Selections are cleared first so that the new column, if valid, becomes the only
          ' selected column.
          Me.ClearSelections()
              Dim zcolumn As CColumn_Element = Me.AddColWithoutUpdate(zcvc, index)
          If zcolumn.p_bIsVallid() Then
            Me.SetSelectedCol(zcolumn.p_sidPermanent)
          End If

          Me.m_store.p_db.AdvanceIdCycle()

          ' The recalculation result becomes the return value, so a column can be added even when
          ' recalculation reports failure.
          res = Me.m_store.RecalculateAccordingToUserPolicy_val(True)

          Me.ResumeDisplayUpdates(nowUpdating, EResumeAtZeroPolicy.IfMissed)
        End If

      Case EPropertyType.FieldDef
          Dim bIsUserAware As EErrorDisplayedToUser = EErrorDisplayedToUser.No
          res = vip.AddFieldDefToDataDictionary_Val(bIsUserAware)

    End Select

    Return res
  End Function

  Private Function AddNewColumn_val(ByVal index As Integer) As EOpenResult
    Dim res As EOpenResult = EOpenResult.OK

    ' A failed system update request is returned at once, before any dialog is shown.
    res = Me.m_store.RequestSystemUpdate_val()

    If res = EOpenResult.OK Then

      If Me.p_bIsVallid() Then

        ' The markers already used by this grid go to the properties object along with the row
        ' type.
        Dim listOfMarkersUsed As Collection = Me.MakeListOfUsedMarkers("")
        Dim vip As CViewItemProperties
        ' Storage-weight grids edit storage properties; all others edit view properties, which
        ' also need the environment and the row object context.
        If Me.m_weight = EWeight.Storage Then
          vip = New CViewItemProperties_Storage(Me.m_store, Me.m_etSetAsRowType, listOfMarkersUsed, _
                                                EVisibleAs.Column, Nothing)
        Else
          vip = New CViewItemProperties_View(Me.m_store, Me.m_env, Me.m_etSetAsRowType, _
                                             Me.m_ObjDef_RowContext, listOfMarkersUsed, _
                                             EVisibleAs.Column, Nothing)
        End If

        Dim wd As New WGenericDlg_EPContainer_ViewItem(Me.m_store, Me.m_env, vip, _
                                                       "NewDataField", _
                                                       WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Create)

        wd.ShowDialog(Me.FindForm)

        ' The same vip object the dialog edited is passed on, so the user's choices reach the
        ' column builder; on cancel nothing is added.
        If wd.p_Result = EGenericDlgResult.OK Then
          Call Me.OnSavableViewChange()
          Call Me.AddNewColumn_val(vip, index, 0)
        End If
        wd.Dispose()

      Else
        Call MyMsgBox("The data base may have been altered on another machine!", MsgBoxStyle.OkOnly, _
                      "Can not edit new column.", Nothing)
        res = EOpenResult.GeneralFailure
      End If
    End If

    Return res
  End Function


  Public Sub Cmd_AddNewColumn()
    If Me.m_store.AffirmWritePermissions(UI_User.EUserPermissions.none, CStore.EReviewWithUser.Yes) Then
      If Not Me.m_etSetAsRowType Is Nothing Then
        Dim zvalidate As Boolean = True

        ' Stays -2 unless exactly one column is selected. Example: a single selected column with
        ' m_ind 3 gives index 4, just after it.
        Dim lastSelectedIndex As Integer = -2
        Dim zcolumns As Collection = Me.GetSelectedCols()
        If zcolumns.Count = 1 Then
          ' VB Collection indexes start at 1, so this is the only selected column.
          lastSelectedIndex = (DirectCast(zcolumns(1), CColumn).m_ind + 1)
        End If

        Me.AddNewColumn_val(lastSelectedIndex)
      Else
        Call MyMsgBox("This table has no valid row type.", MsgBoxStyle.OkOnly, _
                      "Unable to Add a Column to this Table", Nothing)
      End If
    End If
  End Sub

  Public Sub AddColumn_ActionHandler(ByVal context As Object)
  End Sub



  '00000000000000000000000000000000000000000000000000000000000000000000000
  '  Structures and Classes 
  '
  '----------------
  Public Class CBranchRec

    ''' <summary>
    ''' The constructor overwrites every field default, including replacing the initial collection
    ''' with the one passed in, which may be Nothing.
    ''' </summary>
    Public Sub New(ByVal eiidRow As CEIID, ByVal pidCol As Integer, ByVal iRiderHeight As Integer, ByVal zSubBranchRecs As Collection)
      Me.m_eiidRow = eiidRow
      Me.m_pidCol = pidCol
      Me.m_zSubBranchRecs = zSubBranchRecs
      Me.m_iRiderHeight = iRiderHeight
    End Sub
    Public m_eiidRow As CEIID = Nothing
    Public m_pidCol As Integer = 0
    Public m_iRiderHeight As Integer = 100
    Public m_zSubBranchRecs As New Collection

  End Class

  ''' <summary>
  ''' Presents a table term supplier, bound to one element row, as an ITermSuplier.
  ''' </summary>
  Public Class CTermSupplier_Tts
    Implements ITermSuplier

    Public Sub New(ByVal re As CRow_Element, ByVal tts As ITableTermSupplier)
      Me.m_tts = tts
      Me.m_re = re
    End Sub

    Public ReadOnly Property p_bIsVallid() As Boolean Implements ITermSuplier.p_bIsVallid
      Get
        ' these cases are in fact an error. The table context type, and the actual row can not/ should not differ
        Dim objdef As IObjDef = Me.p_iobjContext
        ' Valid when there is no context object, or when its flags lack IsInvallid.
        Return objdef Is Nothing OrElse (objdef.p_Flags And EObjDefFlags.IsInvallid) = 0
      End Get
    End Property

    Public Property p_bBackAdder() As Boolean Implements ITermSuplier.p_bBackAdder
      Get
        ' The value always comes from the table supplier; the setter stores nothing.
        Return Me.m_tts.p_bAddBack
      End Get
      Set(ByVal value As Boolean)

      End Set
    End Property

    Public ReadOnly Property p_iobjContext() As IObjDef Implements ITermSuplier.p_iobjContext
      Get
        ' The host object is looked up again on each read, so the result follows the supplier's
        ' current state for this row.
        Dim iObj As IObj = Me.m_tts.GetHostObject(m_re)

        If Not iObj Is Nothing Then
          Return iObj.p_ObjDef
        End If
        Return Nothing
      End Get
    End Property

    Public ReadOnly Property p_term() As CTerm Implements ITermSuplier.p_term
      Get
        If Not Me.m_tts Is Nothing Then
          Return Me.m_tts.p_termTable
        End If
        Return Nothing
      End Get
    End Property

    Private m_tts As ITableTermSupplier
    Private m_re As CRow_Element
  End Class




  ''' <summary>
  ''' Describes a column expected at a given index and width, matched to a property definition
  ''' either by name or by field id.
  ''' </summary>
  Public Class CBoundExpectaion

    Public Sub New(ByVal sName As String, ByVal indexAt As Integer, ByVal iWidth As Integer, Optional ByVal bMinimized As Boolean = True)
      m_sName = sName
      m_indexAt = indexAt
      m_iWidth = iWidth
      m_bMinimized = bMinimized
    End Sub
    ''' <summary>
    ''' Sets the name to Nothing so IsExpected matches on id instead of name.
    ''' </summary>
    Sub New(ByVal fid As Integer, ByVal indexAt As Integer, ByVal iWidth As Integer, Optional ByVal bMinimized As Boolean = True)
      m_sName = Nothing
      m_fid = fid
      m_indexAt = indexAt
      m_iWidth = iWidth
      m_bMinimized = bMinimized
    End Sub


    ''' <summary>
    ''' A non-Nothing name wins. For example, a name of "Price" matches a definition named "PRICE",
    ''' whatever its id.
    ''' </summary>
    Public Function IsExpected(ByVal pd As IPropDef) As Boolean
      If Not Me.m_sName Is Nothing Then
        ' Comparison ignores case, and the double negation makes this a plain case-insensitive
        ' equality.
        Return Not (String.Compare(pd.p_sName, m_sName, True) <> 0)
      Else
        ' With the name-based constructor given Nothing, m_fid stays 0, so only a definition with
        ' id 0 matches.
        Return pd.p_id = Me.m_fid
      End If
    End Function


    Public m_sName As String = ""
    Public m_fid As Integer = 0
    Public m_indexAt As Integer = 0
    Public m_iWidth As Integer = 0
    Public m_bMinimized As Boolean = False

  End Class

  '------------------
  Public Class CUnique

    ''' <summary>
    ''' Pairs a value with the text shown for it; neither is checked or copied.
    ''' </summary>
    Sub New(ByVal value As Object, ByVal sText As String)
      m_value = value
      m_sText = sText

    End Sub

    Public m_value As Object
    Public m_sText As String

  End Class

End Class

End Namespace
