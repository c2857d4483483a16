' Supplies an abstract data grid base that adds shared behaviour on top of the underlying grid:
' the add-row and add-column buttons, drop-down lists for entering references, copying and
' summarising a selected block of cells, and wiring of the "Edit" command manager.
' Command-enabling reviews go through a suspender, so callers can batch changes and have one
' review run when the last suspension is resumed. Button text changes resize the button and then
' re-lay out the bottom-left buttons, which the base grid's pre-layout pass also positions.
' Derived grids respond through the empty overridable Event_ hooks. A small combo box subclass
' restricts its format to boolean and lists the true and false texts.
Namespace UI_General
  ''' <summary><para>This base class does the common data grid work for a few classes.</para>
  ''' <para>It also deals with the edit cmd manager for the grid, which it gets from the
  ''' cmd manager reposatory, enabling and dissabling it as the grid is activated and edited.</para></summary>
  Friend MustInherit Class WDataGrid : Inherits Datagrid.CDataGrid
    Implements UI_Page.IEditableProperties
    ''' <summary>
    ''' Position record returned by AddBottomLeftButton for the add-row button; its X offset is
    ''' rewritten on each layout pass, and it is cleared together with the button.
    ''' </summary>
    Private m_postionableNewRow As UI_Page.CPositionable
    ''' <summary>
    ''' Position record for the add-column button, handled the same way as the add-row one.
    ''' </summary>
    Private m_postionableNewColumn As UI_Page.CPositionable
    ''' <summary>
    ''' Property dialog container, stored when DoPropertyPageWork receives the SetParrent request.
    ''' </summary>
    Protected m_EPContainer As UI_Page.WGenericDlg_EPContainer

    ''' <summary>
    ''' The base grid has no element type for its rows, so this returns Nothing; derived grids
    ''' override it.
    ''' </summary>
    Public Overridable ReadOnly Property p_etSetAsRow() As Element.CElementType
      Get
        Return Nothing
      End Get
    End Property
#Region " Cmds "
#Region " User Visible Cmds "
#Region "add/remove column/line"

    Friend Event Event_RequestCmdReview As EventType_RequestCmdReview

    '   ######   #######  ##       ##     ## ##     ## ##    ##       ###    ########  ########      #### ######## ######## ##     ## 
    '  ##    ## ##     ## ##       ##     ## ###   ### ###   ##      ## ##   ##     ## ##     ##      ##  ##       ##       ###   ### 
    '  ##       ##     ## ##       ##     ## #### #### ####  ##     ##   ##  ##     ## ##     ##      ##  ##       ##       #### #### 
    '  ##       ##     ## ##       ##     ## ## ### ## ## ## ##    ##     ## ##     ## ##     ##      ##  ######   ######   ## ### ## 
    '  ##       ##     ## ##       ##     ## ##     ## ##  ####    ######### ##     ## ##     ##      ##  ##       ##       ##     ## 
    '  ##    ## ##     ## ##       ##     ## ##     ## ##   ###    ##     ## ##     ## ##     ##      ##  ##       ##       ##     ## 
    '   ######   #######  ########  #######  ##     ## ##    ## ### ##     ## ########  ########      ### ##       ######## ##     ## 

    Protected WithEvents c_btnAddNewRow As UI_Page.CTriButton
    Protected WithEvents c_btnAddNewColumn As UI_Page.CTriButton
    '   #### ######## ######## ##     ##       #### ##     ## ######## ##     ## 
    '    ##     ##    ##       ###   ###        ##  ###   ### ##        ###   ###
    '    ##     ##    ##       #### ####        ##  #### #### ##        #### ####
    '    ##     ##    ######   ## ### ##        ##  ## ### ## ######    ## ### ##
    '    ##     ##    ##       ##     ##        ##  ##     ## ##        ##     ##
    '    ##     ##    ##       ##     ##        ##  ##     ## ##        ##     ##
    '   ####    ##    ######## ##     ##       #### ##     ## ######## ##     ##

    Protected WithEvents m_EiidRowListDropDown As New CEiidListDropDown
    Protected WithEvents m_EiidColListDropDown As New CEiidListDropDown

    '   #### ########     ##     ## #######  ########  ######## 
    '   ##  ##           ###   ### ##     ## ##     ## ##       
    '   ##  ##           #### #### ##     ## ##     ## ##       
    '   ##  ######       ## ### ## ##     ## ########  ######   
    '   ##  ##           ##     ## ##     ## ##   ##   ##       
    '   ##  ##           ##     ## ##     ## ##    ##  ##       
    '   #### ##           ##     ##  #######  ##     ## ######## 

    Private WithEvents m_suspenderCmdReview As New IXTETO.general.CSuspender
    ''' <summary>
    ''' Brings the rendered value of every row up to date before callers read display strings.
    ''' </summary>
    Public Sub EnsureRenderAllItemsValuesUptoDate()
      Dim row As IXTETO.Datagrid.CRow
      For Each row In p_zRows
        row.EnsureRenderAllValuesUptoDate()
      Next
    End Sub
    ''' <summary>
    ''' Returns a nesting token that must be passed back to ResumeCmdReview; reviews requested while
    ''' suspended are recorded as missed rather than run.
    ''' </summary>
    Public Overrides Function SuspendCmdReview() As Integer
      Return m_suspenderCmdReview.Suspend
    End Function
    ''' <summary>
    ''' Only sets the flag; derived grids override this to release their content.
    ''' </summary>
    Public Overridable Sub Depopulate()
      m_bDepopulated = True
    End Sub
    ''' <summary>
    ''' The IfMissed policy means that once the suspension count returns to zero, a review runs only
    ''' if one was missed meanwhile.
    ''' </summary>
    Public Overrides Sub ResumeCmdReview(ByVal isl As Integer)
      m_suspenderCmdReview.Resumme(isl, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
    End Sub
    Public ReadOnly Property p_bCmdReviewSupended() As Boolean
      Get
        Return m_suspenderCmdReview.p_bSuspended
      End Get
    End Property
    ''' <summary>
    ''' Lets callers force or cancel the pending review that resuming would trigger.
    ''' </summary>
    Public Property p_bCmdReviewMissed() As Boolean
      Get
        Return m_suspenderCmdReview.p_bMissed
      End Get
      Set(ByVal Value As Boolean)
        m_suspenderCmdReview.p_bMissed = Value
      End Set
    End Property
    ''' <summary>
    ''' Routes the suspender's deferred action to the overridable review hook.
    ''' </summary>
    Private Sub m_suspenderCmdReview_Event_DoSuspendedAction(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_suspenderCmdReview.Event_DoSuspendedAction
      Event_CmdEnablingReview_Requested()
    End Sub
    ''' <summary>
    ''' Empty hook; derived grids update their command enabling here.
    ''' </summary>
    Public Overridable Sub Event_CmdEnablingReview_Requested()

    End Sub

#End Region
#End Region

#Region " Auto poulate list of refs "

    ''' <summary>
    ''' Fills a reference field's list through its term helper in a single store transaction. It
    ''' returns True only when the commit reports OK. A field with no term helper does nothing and
    ''' returns False. A user cancel fails silently, and any other failure shows a message box.
    ''' </summary>
    Public Function AutoPopulateRefList(ByVal fHost As Element.CField) As Boolean
      Dim sError As String
      Dim bRet As Boolean = False
      Dim pd As Element.CFieldDef = fHost.p_FieldDef
      If pd.p_termHelper IsNot Nothing Then
        Dim trans As IXTETO.Store.CTransaction = m_store.Transaction_Open()
        Dim pl As New IXTETO.Store.CActionElement_PopulateRefList(trans, _
                      fHost.p_eiidParent, pd, pd.p_termHelper)
        trans.AddAction(pl)
        sError = ""
        ' The commit is quiet and abandons the transaction on failure, so a failed population
        ' leaves the store unchanged.
        Dim res As Store.CResult = m_store.Transaction_Commit_Att_Vali(trans, Element.EVolume.Quiet, sError, _
                                                                       Store.CStore.ECommitFailureResponse.AbandonTransaction)
        If res.p_NRC = Store.eNRC.OK Then
          bRet = True
        Else
          If res.p_NRC <> Store.eNRC.CancelledByUser Then
            ' The message shown comes from the commit's own error text first, then the result's
            ' message, and falls back to a fixed text when both are empty.
            If sError = "" Then
              If res.p_sMessage <> "" Then
                sError = res.p_sMessage
              Else
                sError = "Could not repopulate the list."
              End If
            End If
            MyMsgBox(sError, MsgBoxStyle.OkOnly, _
              "There was a problem populating the list.")
          End If
        End If
      End If
      Return bRet
    End Function

#End Region
#Region " Box to enter lists "
    ''' <summary>
    ''' Passes a click in the row drop-down list on to the overridable row hook.
    ''' </summary>
    Private Sub m_EiidListDropDown_Event_ItemClicked(ByVal sender As Object, _
        ByVal e As General.CEventArgs_SelectedItem) Handles m_EiidRowListDropDown.Event_ItemClicked
      Event_RowListRefMenu_Clicked(sender, e)
    End Sub
    Public Overridable Sub Event_RowListRefMenu_Clicked(ByVal sender As Object, ByVal e As General.CEventArgs_SelectedItem)

    End Sub
    Private Sub m_EiidColListDropDown_Event_ItemClicked(ByVal sender As Object, _
        ByVal e As General.CEventArgs_SelectedItem) Handles m_EiidColListDropDown.Event_ItemClicked
      Event_ColListRefMenu_Clicked(sender, e)
    End Sub
    Public Overridable Sub Event_ColListRefMenu_Clicked(ByVal sender As Object, ByVal e As General.CEventArgs_SelectedItem)

    End Sub
    ''' <summary>
    ''' Besides giving the row drop-down the field's format, this also sets the grid's own typed
    ''' format. A Nothing definition gives the drop-down an empty format and leaves the grid's
    ''' format unchanged.
    ''' </summary>
    Protected Sub SetTypedFormatFromBoundFieldDef_Row(ByVal pd As calc.IPropDef)
      Dim sFormat As String = ""
      If pd IsNot Nothing Then
        sFormat = pd.p_sTypedFormat
        p_sTypedFormat = sFormat
      End If
      m_EiidRowListDropDown.SetTypedFormatString(m_store, m_env, sFormat)
    End Sub
    ''' <summary>
    ''' Unlike the row version, this one leaves the grid's own typed format alone.
    ''' </summary>
    Protected Sub SetTypedFormatFromBoundFieldDef_Col(ByVal pd As calc.IPropDef)
      Dim sFormat As String = ""
      If pd IsNot Nothing Then
        sFormat = pd.p_sTypedFormat
      End If
      m_EiidColListDropDown.SetTypedFormatString(m_store, m_env, sFormat)
    End Sub
#End Region
#Region " Add/Remove column Menu Cmds "
    ''' <summary>
    ''' Acts only if the grid takes focus; it records the AddAnyCol feedback flag and then calls the
    ''' derived grid's hook.
    ''' </summary>
    Private Sub c_btnNewColumn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAddNewColumn.Click
      If General.modGeneral.FocusOn(Me) Then
        IXTETO.General.modGeneral.SetFeedBackFlag(General.FBrabeVikFeatureFlags.AddAnyCol)
        Event_AddColClicked()
      End If
    End Sub
    Public Overridable Sub Event_AddColClicked()

    End Sub
    ''' <summary>
    ''' After the base sets the grid's name, each add button gets a name derived from it.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
      MyBase.SetWinName(sWinName)
      EnsureBtnAddNewRowWinName()
      EnsureBtnAddNewColWinName()
    End Sub
    ''' <summary>
    ''' Clears names on the grid and on each child control that exists, so no derived names remain.
    ''' </summary>
    Public Overrides Sub ClearWinName()
      MyBase.ClearWinName()
      If m_EiidRowListDropDown IsNot Nothing Then
        m_EiidRowListDropDown.ClearWinName()
      End If
      If m_EiidColListDropDown IsNot Nothing Then
        m_EiidColListDropDown.ClearWinName()
      End If
      If c_btnAddNewRow IsNot Nothing Then
        c_btnAddNewRow.ClearWinName()
      End If
      If c_btnAddNewColumn IsNot Nothing Then
        c_btnAddNewColumn.ClearWinName()
      End If
    End Sub
    ''' <summary>
    ''' The row button is named "&lt;grid name&gt;.AddRow", and only when the grid has a name and
    ''' the button has none yet.
    ''' </summary>
    Public Sub EnsureBtnAddNewRowWinName()
      If Not c_btnAddNewRow Is Nothing And Not p_sWinName Is Nothing Then
        If c_btnAddNewRow.p_sWinName Is Nothing Then
          c_btnAddNewRow.SetWinName(p_sWinName + ".AddRow")
        End If
      End If
    End Sub
    ''' <summary>
    ''' The column button's name uses its current text, e.g. "Table1.Add Column" with the text it is
    ''' created with.
    ''' </summary>
    Public Sub EnsureBtnAddNewColWinName()
      If Not (c_btnAddNewColumn Is Nothing) And Not p_sWinName Is Nothing Then
        If c_btnAddNewColumn.p_sWinName Is Nothing Then
          c_btnAddNewColumn.SetWinName(p_sWinName + "." + c_btnAddNewColumn.Text)
        End If
      End If
    End Sub
    ''' <summary>
    ''' Last text applied to the add-row button, cached so unchanged text skips measuring and
    ''' layout.
    ''' </summary>
    Dim m_sAddNewBtnText As String = ""
    ''' <summary>
    ''' When the text changes, the button width becomes the measured text width plus the button's
    ''' overhead. The bottom buttons are then laid out again. Width and layout only update when a
    ''' Graphics object is obtained.
    ''' </summary>
    Public Sub EnsureNewRowBtnText(ByVal sAddNewBtnText As String)
      If m_sAddNewBtnText <> sAddNewBtnText Then
        m_sAddNewBtnText = sAddNewBtnText
        If c_btnAddNewRow IsNot Nothing Then
          c_btnAddNewRow.Text = m_sAddNewBtnText
          Dim gr As Graphics = c_btnAddNewRow.CreateGraphics
          If gr IsNot Nothing Then
            c_btnAddNewRow.Width = CInt(gr.MeasureString(m_sAddNewBtnText, c_btnAddNewRow.Font, 10000).Width) + c_btnAddNewRow.p_iWidthOverhead
            gr.Dispose()
            EnsureButtonPositions()
          End If
        End If
      End If
    End Sub
    Dim m_sNewColBtnText As String = ""
    ''' <summary>
    ''' Chooses the caption for an add button. A field with a term helper gives "Populate
    ''' &lt;marker&gt;". A field with an apparent reference type gives "Add &lt;type name&gt;".
    ''' Otherwise, or with no field, it gives "Add Row" or "Add Column" from the axis argument.
    ''' </summary>
    Public Function GetButtonName(ByVal pd As Element.CFieldDef, ByVal sAxis As String) As String
      If Not pd Is Nothing Then
        If Not pd.p_termHelper Is Nothing Then
          Return "Populate " + pd.p_sMarker
        End If
        Dim et As Element.CElementType = pd.p_etAparantRefType
        If Not et Is Nothing Then
          Return "Add " + et.p_sName
        End If
      End If
      Return "Add " + sAxis
    End Function


    Public Sub EnsureNewColBtnText(ByVal pd As Element.CFieldDef)
      EnsureNewColBtnText(GetButtonName(pd, "Column"))
    End Sub
    Public Sub EnsureNewRowBtnText(ByVal pd As Element.CFieldDef)
      EnsureNewRowBtnText(GetButtonName(pd, "Row"))
    End Sub
    ''' <summary>
    ''' Same caching, resizing and re-layout as the row-button version, but for the column button.
    ''' </summary>
    Public Sub EnsureNewColBtnText(ByVal sNewColText As String)
      If m_sNewColBtnText <> sNewColText Then
        m_sNewColBtnText = sNewColText
        If Not c_btnAddNewColumn Is Nothing Then
          c_btnAddNewColumn.Text = m_sNewColBtnText
          Dim gr As Graphics = c_btnAddNewColumn.CreateGraphics
          If Not gr Is Nothing Then
            c_btnAddNewColumn.Width = CInt(gr.MeasureString(m_sNewColBtnText, c_btnAddNewColumn.Font, 10000).Width) + c_btnAddNewColumn.p_iWidthOverhead
            gr.Dispose()
            EnsureButtonPositions()
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Lays out the buttons from a left margin of 4 and moves the positionables only when the total
    ''' right edge differs from the last one. Example: a row button 80 wide and a column button 100
    ''' wide give 4 → 88 → 192. The stored value starts at 0, so the first call always positions.
    ''' </summary>
    Public Sub EnsureButtonPositions()
      Dim iRight As Integer = 4
      ReviewButtonPositioning(iRight)
      If m_iMostRecentButtonRight <> iRight Then
        PostionPositionables()
        m_iMostRecentButtonRight = iRight
      End If
    End Sub
    ''' <summary>
    ''' Base grids cannot add rows; derived grids override this to show and place the add-row
    ''' button.
    ''' </summary>
    Public Overridable ReadOnly Property p_bCanAddRows() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overridable ReadOnly Property p_bCanAddColumn() As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' The base lays out its own items first, and the add buttons are then placed after wherever
    ''' that left iRight.
    ''' </summary>
    Protected Overrides Sub DoPreRefactoring(ByRef iRight As Integer)
      MyBase.DoPreRefactoring(iRight)
      ReviewNewButtonPositioning(iRight)
    End Sub
    ''' <summary>
    ''' Each present button is placed at iRight, which then advances by the button width plus a
    ''' 4-pixel gap. The row button is skipped unless rows can be added. The column button is placed
    ''' whenever its position record exists.
    ''' </summary>
    Private Sub ReviewNewButtonPositioning(Optional ByRef iRight As Integer = 4)
      If Not m_postionableNewRow Is Nothing AndAlso p_bCanAddRows Then
        m_postionableNewRow.m_ptOffset.X = iRight
        iRight = iRight + (c_btnAddNewRow.Width + 4)
      End If
      If Not m_postionableNewColumn Is Nothing Then
        m_postionableNewColumn.m_ptOffset.X = iRight
        iRight = iRight + (c_btnAddNewColumn.Width + 4)
      End If
    End Sub
    ''' <summary>
    ''' Overridable so derived grids can place extra buttons in the same left-to-right run.
    ''' </summary>
    Public Overridable Sub ReviewButtonPositioning(Optional ByRef iRight As Integer = 4)
      ReviewNewButtonPositioning(iRight)
    End Sub
    ''' <summary>
    ''' Dropping the position record as well means later layout passes skip the removed button.
    ''' </summary>
    Public Sub ClearNewRowButton()
      If Not c_btnAddNewRow Is Nothing Then
        c_btnAddNewRow.ClearWinName()
        c_btnAddNewRow = Nothing
        m_postionableNewRow = Nothing
      End If
    End Sub
    Public Sub ClearNewColButton()
      If Not c_btnAddNewColumn Is Nothing Then
        c_btnAddNewColumn.ClearWinName()
        c_btnAddNewColumn = Nothing
        m_postionableNewColumn = Nothing
      End If
    End Sub
    ''' <summary>
    ''' Creates the add-row button only once, with empty text; EnsureNewRowBtnText later provides
    ''' the caption and width.
    ''' </summary>
    Public Sub AddNewRowButton(ByRef iRight As Integer, ByVal colorFace As Color, ByVal colorText As Color)
      If c_btnAddNewRow Is Nothing Then
        c_btnAddNewRow = New UI_Page.CTriButton("", modUI_General.g_fontButtons, colorFace, 2, _
          "Creates a new row and adds it to this table.", modUI_General.g_ivgButtons)
        c_btnAddNewRow.ForeColor = colorText
        m_postionableNewRow = AddBottomLeftButton(c_btnAddNewRow, iRight, 4)

        c_btnAddNewRow.p_bDim = False
        c_btnAddNewRow.p_bTakesFocus = True
        EnsureBtnAddNewRowWinName()
      End If
    End Sub
    ''' <summary>
    ''' Creates the add-column button only once, starting with the text "Add Column"; its name is
    ''' derived from that text.
    ''' </summary>
    Public Sub AddNewColumnButton(ByRef iright As Integer, ByVal colorFace As Color, ByVal colorText As Color)
      If c_btnAddNewColumn Is Nothing Then
        c_btnAddNewColumn = New UI_Page.CTriButton("Add Column", modUI_General.g_fontButtons, colorFace, 100, _
          "Adds a column to this table.", modUI_General.g_ivgButtons)
        c_btnAddNewColumn.ForeColor = colorText
        c_btnAddNewColumn.p_bTakesFocus = True
        m_postionableNewColumn = AddBottomLeftButton(c_btnAddNewColumn, iright, 4)
        c_btnAddNewColumn.p_bDim = False
        EnsureBtnAddNewColWinName()
      End If
    End Sub
    ''' <summary>
    ''' Like the column button, this acts only when the grid takes focus.
    ''' </summary>
    Private Sub c_btnAddNewRow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAddNewRow.Click
      If General.modGeneral.FocusOn(Me) Then
        Event_AddRowClicked()
      End If
    End Sub
    Protected Overridable Sub Event_AddRowClicked()
    End Sub

#End Region
#End Region
#Region " Misc Public "
#Region " IEditableControl IMPLIMMENTATION "
    Protected ReadOnly Property p_db() As Element.CDataBase
      Get
        Return m_store.m_dbs
      End Get
    End Property


    ''' <summary>
    ''' Binds an edit control to a field with write flags for values, strings and references. If the
    ''' first try finds no readable session, it opens one, retries only if the grid is still valid,
    ''' and then ends the session. A failed start or end of the session makes the result
    ''' GeneralFailure, even if the retry worked. Returns True only for OK.
    ''' </summary>
    Public Function SetEditControlHost_Val(ByVal mcEdit As IBindableEditControl, ByVal fieldHost As IXTETO.Element.CField, ByVal eiidTarget As IXTETO.Element.CEIID) As Boolean
      '  try to set the contol's host to the entity in the edit field row of this grid.
      With Me
        Dim res As IXTETO.General.ETryOpenResult = mcEdit.SetHost_try(fieldHost, New IXTETO.calc.CUpdateArgs(.m_store.p_db.GetUpdateCycleId(IXTETO.General.EWithRecalculation.Yes), _
                    calc.EUpdateFlags.ValueWrite Or calc.EUpdateFlags.StringWrite Or calc.EUpdateFlags.ReferenceWrite, Nothing), eiidTarget)
        If res = IXTETO.General.ETryOpenResult.NoReadableSession Then
          Dim iSession As Integer = .m_store.m_dbs.StartReadSession_att()
          If iSession >= 0 Then
            If .p_bIsVallid Then
              res = mcEdit.SetHost_try(fieldHost, New IXTETO.calc.CUpdateArgs(.m_store.p_db.GetUpdateCycleId(IXTETO.General.EWithRecalculation.Yes), _
                          calc.EUpdateFlags.ValueWrite Or calc.EUpdateFlags.StringWrite Or calc.EUpdateFlags.ReferenceWrite, Nothing), eiidTarget)
            Else
              res = General.ETryOpenResult.GeneralFailure
            End If
            If Not .m_store.m_dbs.EndReadSession_att(iSession) Then
              res = General.ETryOpenResult.GeneralFailure
            End If
          Else
            res = General.ETryOpenResult.GeneralFailure
          End If
        End If
        Return res = IXTETO.General.ETryOpenResult.OK
      End With
    End Function

#End Region
    ''' <summary>
    ''' Puts the cells both as a value array and as tab-separated text on the clipboard.
    ''' </summary>
    Protected Sub WriteRectToClipboard(ByVal rect As System.Drawing.Rectangle)
      Dim dobj As New DataObject
      PutRectIntoDataObject(rect, dobj)
      Clipboard.SetDataObject(dobj)
    End Sub

    ''' <summary>
    ''' Returns 0 when the rectangle holds no visible rows.
    ''' </summary>
    Public Function SummarizeSelectedBlock(ByVal rSummarize As Rectangle, ByVal Summary As ESummary) As Double
      Dim odValues(,) As Element.CValueString, sparator As String
      If MakeRectIntoValueArrayAndStringArray(rSummarize, odValues, sparator, ControlChars.Tab) Then
        Return SummarizeValueArray(odValues, Summary)
      End If
      Return 0
    End Function
    ''' <summary>
    ''' Returns 0 when no pseudo-block is selected.
    ''' </summary>
    Public Function SummarizeSelectedBlock(ByVal Summary As ESummary) As Double
      If p_bIsPseudoBlockSelected Then
        Return SummarizeSelectedBlock(GetPseudoSelectedBlock(), Summary)
      End If
      Return 0
    End Function
    ''' <summary>
    ''' Cells that are empty or not Double, Single, Integer or Long count as 0. They therefore take
    ''' part in the total, the count, the highest and lowest values, and the median.
    ''' </summary>
    Public Function SummarizeValueArray(ByVal aValues As Element.CValueString(,), ByVal Summary As ESummary) As Double
      Dim adUsed(aValues.Length - 1) As Double, val As Double
      Dim dblTotal As Double = 0
      Dim dblHighest As Double = Double.MinValue
      Dim dblLowest As Double = Double.MaxValue
      Dim iWriteAt As Integer = 0
      Dim isValu As Integer
      Dim type As System.Type
      Dim val_type As System.Type = GetType(Double)
      Dim int_type As System.Type = GetType(Integer)
      Dim flt_type As System.Type = GetType(Single)
      Dim Lng_type As System.Type = GetType(Long)
      For iLine As Integer = 0 To aValues.GetLength(0) - 1
        For isValu = 0 To aValues.GetLength(1) - 1
          val = 0
          If Not aValues(iLine, isValu).m_value Is Nothing Then
            type = aValues(iLine, isValu).m_value.GetType
            If type Is val_type Or type Is flt_type Or type Is int_type Or type Is Lng_type Then
              val = CDbl(aValues(iLine, isValu).m_value)
            End If
          End If
          dblTotal += val
          If dblHighest < val Then dblHighest = val
          If dblLowest > val Then dblLowest = val
          adUsed(iWriteAt) = val
          iWriteAt += 1
        Next
      Next
      Select Case Summary
        Case ESummary.Total : Return dblTotal
        Case ESummary.Highest : Return dblHighest
        Case ESummary.Lowest : Return dblLowest
        ' The mean divides by every cell, e.g. cells 2, "x", 4 give 6 / 3 = 2.
        Case ESummary.Mean : Return dblTotal / adUsed.Length
        Case ESummary.Median
          Array.Sort(adUsed)
          Dim cnt As Integer = adUsed.Length
          Dim median As Integer = 0
          ' (-1)^n is positive for even counts, which average the two middle sorted values, e.g.
          ' 1, 3, 5, 7 gives (3 + 5) / 2 = 4. Odd counts take index round(n/2) - 1, e.g. n = 5
          ' gives index 2.
          If Math.Pow(-1, cnt) > 0 Then
            median = CInt(adUsed.Length / 2)
            Return (adUsed(median) + adUsed(median - 1)) / 2
          Else
            Return adUsed(CInt(Math.Round((CDbl(adUsed.Length) / 2), MidpointRounding.AwayFromZero) - 1))
          End If
        Case ESummary.Variance
          Return MakeVariance(adUsed, dblTotal)
        Case ESummary.StdDev
          Return Math.Pow(MakeVariance(adUsed, dblTotal), 0.5)
      End Select
    End Function
    ''' <summary>
    ''' Sample variance: squared deviations from the mean divided by n - 1, e.g. 2, 4, 6 gives (4 +
    ''' 0 + 4) / 2 = 4, and the standard deviation is then 2.
    ''' </summary>
    Public Function MakeVariance(ByVal ad() As Double, ByVal dblTotal As Double) As Double
      Dim avg As Double = dblTotal / ad.Length
      Dim dblStdDev As Double = 0
      For id As Integer = 0 To ad.Length - 1
        dblStdDev += (avg - ad(id)) ^ 2
      Next
      dblStdDev /= ad.Length - 1
      Return dblStdDev

    End Function

    ''' <summary>
    ''' Collects the visible rows from rect.Top to rect.Top + Height - 1, skipping hidden ones. It
    ''' fills a value array indexed [column - rect.Left, visible row index] and joins the rows' text
    ''' lines. Returns False, leaving the ByRef outputs unset, when no row is visible.
    ''' </summary>
    Protected Function MakeRectIntoValueArrayAndStringArray(ByVal rect As System.Drawing.Rectangle, _
      ByRef aValuesRet(,) As Element.CValueString, ByRef sStrings As String, ByVal sSeprarator As String) _
      As Boolean
      Dim bRet As Boolean = False
      Dim irow As Integer
      Dim row As Datagrid.CRow
      Dim zVisibleRows As New Collection
      irow = 0
      For irow = rect.Top To rect.Top + rect.Height - 1
        row = Me.p_Row(irow)
        If row.p_bIsVisible Then
          zVisibleRows.Add(row)
        End If
      Next
      If zVisibleRows.Count > 0 Then
        sStrings = ""
        Dim aVals(rect.Width - 1, zVisibleRows.Count - 1) As Element.CValueString
        Dim asRows(zVisibleRows.Count - 1) As String
        Dim irow2 As Integer = 0
        Dim row2 As Datagrid.CRow
        For Each row2 In zVisibleRows
          asRows(irow2) = ""
          ' Only rows before the last get a trailing CrLf, so the joined text has no final line
          ' break, e.g. "a<TAB>b<CR><LF>c<TAB>d".
          AddRowToValueArrayAndStrings(row2, aVals, irow2, asRows(irow2), irow2 < zVisibleRows.Count - 1, sSeprarator, rect.Left, rect.Left + rect.Width - 1)
          irow2 += 1
        Next
        Dim sWholeLine As String = String.Join("", asRows)
        sStrings += sWholeLine
        aValuesRet = aVals
        bRet = True
      End If
      Return bRet
    End Function
    ''' <summary>
    ''' Writes the value-array format alongside plain text, so pasting within the program can keep
    ''' typed values.
    ''' </summary>
    Protected Sub PutRectIntoDataObject(ByVal rect As System.Drawing.Rectangle, ByVal dobj As DataObject)
      Dim aVals(,) As Element.CValueString, sStrings As String

      If MakeRectIntoValueArrayAndStringArray(rect, aVals, sStrings, ControlChars.Tab) Then
        IXTETO.Element.modElement.PuValueArrayIntoDataObject(p_db, aVals, dobj)
        dobj.SetData(DataFormats.Text, sStrings)
      End If
    End Sub
    ''' <summary>
    ''' An iColRight of -1 means through the last column, minimised ones included. Each cell's
    ''' render value is refreshed before its display string is read. A string that contains the
    ''' separator is wrapped in double quotes.
    ''' </summary>
    Protected Sub AddRowToValueArrayAndStrings(ByRef row As Datagrid.CRow, ByRef aValues(,) As Element.CValueString, ByVal iValueArrayRow As Integer, ByRef sLine As String, _
      ByVal bAddReturn As Boolean, ByVal sSeparator As String, Optional ByVal iColLeft As Integer = 0, _
      Optional ByVal iColRight As Integer = -1)
      If iColRight = -1 Then iColRight = Me.p_iNumColumns(Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1

      Dim bFirst As Boolean = True
      Dim iCol As Integer
      Dim icell As Datagrid.CItem
      Dim sStringValue As String
      Dim val As Element.CValueString
      For iCol = iColLeft To iColRight
        icell = row.p_Item(iCol)
        icell.EnsureRenderValueUptoDate()
        sStringValue = icell.p_StringDisplayValue
        val = New Element.CValueString(icell.p_value, sStringValue)
        aValues(iCol - iColLeft, iValueArrayRow) = val
        If Not bFirst Then sLine += sSeparator
        If sStringValue.Contains(sSeparator) Then
          sLine += """" + sStringValue + """"
        Else
          sLine += sStringValue
        End If
        bFirst = False
      Next
      If bAddReturn Then
        sLine += ControlChars.CrLf
      End If
    End Sub
#End Region

  #Region " IDisposable Support "
  #Region " Activation "
    ''' <summary>
    ''' Losing local activation disables the edit command manager for this grid.
    ''' </summary>
    Protected Overrides Sub Event_LocallyDeActivated()
      MyBase.Event_LocallyDeActivated()
      DissableCmdManagers(EQualified.Yes)

    End Sub
    Protected Overrides Sub event_LocallyActivated()
      MyBase.event_LocallyActivated()
      If Not m_CmdManager_Edit Is Nothing Then
        m_CmdManager_Edit.Enable(Me)
      End If
    End Sub
    ''' <summary>
    ''' Clears the always-visible flag before disabling, so the manager does not stay shown after
    ''' this grid lets go of it.
    ''' </summary>
    Protected Overridable Sub DissableCmdManagers(ByVal Qualified As EQualified)
      If Not m_CmdManager_Edit Is Nothing Then
        m_CmdManager_Edit.p_bAllwaysVisible = False
        m_CmdManager_Edit.Dissable(Me)
      End If
    End Sub
    ''' <summary>
    ''' The edit manager is re-enabled only if the grid is still entered, since it was disabled when
    ''' the edit started.
    ''' </summary>
    Friend Overrides Sub Event_EditFinished()
      MyBase.Event_EditFinished()
      If Not m_CmdManager_Edit Is Nothing And p_bIsEntered Then
        m_CmdManager_Edit.Enable(Me)
        ReviewCommandEnabling()
      End If
    End Sub
    Private Sub ReviewCommandEnabling()
    End Sub

    Friend Overrides Sub Event_EditStarted()
      MyBase.Event_EditStarted()
      If Not m_CmdManager_Edit Is Nothing Then
        m_CmdManager_Edit.Dissable(Me)
      End If
    End Sub
  #End Region
    ''' <summary>
    ''' Takes the manager registered as "Edit"; if the repository is Nothing, the previous manager
    ''' is kept.
    ''' </summary>
    Protected Overrides Sub OnCmdManagerReposatoryChanged()
      MyBase.OnCmdManagerReposatoryChanged()
      If Not m_CmdManager_Reposatory Is Nothing Then
        m_CmdManager_Edit = m_CmdManager_Reposatory.GetCmdManager("Edit")
      End If
    End Sub
    ''' <summary>
    ''' Set by Depopulate.
    ''' </summary>
    Friend m_bDepopulated As Boolean = False
    ''' <summary>
    ''' Right edge from the last layout, compared in EnsureButtonPositions to skip unneeded
    ''' repositioning.
    ''' </summary>
    Private m_iMostRecentButtonRight As Integer = 0
    Protected m_StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy = EStandardCmdManagerDisplayPolicy.WhenActive

    ''' <summary>
    ''' The disposed flag is set and the command managers are released before the base class tears
    ''' down the control.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      If (disposing) Then
        m_bDisposed = True
        DissableCmdManagers(EQualified.No)
      End If
      MyBase.Dispose(disposing)
    End Sub
    Public Overrides Sub DoTearDown()
      MyBase.DoTearDown()
      DissableCmdManagers(EQualified.No)
    End Sub
  #End Region
#Region " Property Page Code "
    ''' <summary>
    ''' Command enabling is reviewed before the base opens the menu, so its items reflect the
    ''' current state.
    ''' </summary>
    Protected Overrides Sub Event_ContextMenuOpening()
      Event_CmdEnablingReview_Requested()
      MyBase.Event_ContextMenuOpening()
    End Sub
#End Region

#Region "Construction and Initialization"
    Public Sub New(ByVal SessionManager As general.ISessionManager, ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, ByVal iNextPermanentColumnId As Integer, ByVal DisplayStyle As EDisplayStyle)
      MyBase.New(SessionManager, iNextPermanentColumnId, DisplayStyle)
      m_StandardCmdManagerDisplayPolicy = StandardCmdManagerDisplayPolicy
    End Sub

    ''' <summary>
    ''' Releases the edit manager and returns False whatever the base returned.
    ''' </summary>
    Public Overrides Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean
      MyBase.Event_Closing(ReasonForClosure)
      If Not m_CmdManager_Edit Is Nothing Then
        m_CmdManager_Edit.Dissable(Me)
      End If
      Return False
    End Function
#End Region
#Region " Utility "

    ''' <summary>
    ''' The comparison ignores case. An empty string means the label is free, and a non-empty one is
    ''' the message to show.
    ''' </summary>
    Friend Overridable Function CheckColLabelIsValid(ByVal sLabel As String) As String

      Dim col As DataGrid.CColumn, sError As String = ""
      For Each col In Me.p_zColumns
        If col.m_sLabel.ToLower = sLabel.ToLower Then
          sError = "There ia already a column with that name."
        End If
      Next
      Return sError
    End Function
#End Region
#Region "Property Page Code"
    ''' <summary>
    ''' Reads the "TableSettings" paragraph added under AddPropertyParagraphs. The four grid line
    ''' and header settings are applied while display updates are suspended, so the grid redraws
    ''' once.
    ''' </summary>
    Public Overridable Function ImplimmentProperties_try(ByVal EPContainer As IXTETO.UI_Page.WGenericDlg_EPContainer, _
          ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.General.ETryOpenResult Implements IXTETO.UI_Page.IEditableProperties.ImplimmentProperties_try
      Dim ubase As Integer
      Dim props As IXTETO.UI_Table.WProps_TablesSettings = _
        CType(EPContainer.GetPropertiesParagraph("TableSettings"), IXTETO.UI_Table.WProps_TablesSettings)
      ubase = SuspendDisplayUpdates()
      p_bVGridLines = props.p_bVGridLines
      p_bHGridLines = props.p_bHGridLines
      p_bColHeaders = props.p_bColHeaders
      p_bRowHeaders = props.p_bRowHeaders
      ResumeDisplayUpdates(ubase, IXTETO.General.EResumeAtZeroPolicy.IfMissed)
      Return IXTETO.General.ETryOpenResult.OK
    End Function

    ''' <summary>
    ''' Answers the property dialog's requests: the hint and dialog name strings, the table settings
    ''' paragraph with its help link, and storing the container as this grid's parent.
    ''' </summary>
    Public Overridable Function DoPropertyPageWork(ByVal EPContainer As IXTETO.UI_Page.WGenericDlg_EPContainer, ByVal request As IXTETO.UI_Page.EEPStringRequests, ByRef sRet As String) As IXTETO.General.ETryOpenResult Implements IXTETO.UI_Page.IEditableProperties.DoPropertyPageWork
      Select Case request
        Case IXTETO.UI_Page.EEPStringRequests.GetPropertyDialogHint
          sRet = "These properties affect behaviour and the appearance of the table."
          Return IXTETO.General.ETryOpenResult.OK
        Case IXTETO.UI_Page.EEPStringRequests.PropertyDialogName
          sRet = "Data Table Properties."
          Return IXTETO.General.ETryOpenResult.OK
        Case UI_Page.EEPStringRequests.AddPropertyParagraphs
          Dim clo As New IXTETO.UI_Table.WProps_TablesSettings(EPContainer.p_store, "TableSettings", Me, EPContainer)
          clo.AddHelpLink(UI_Help.modHelp.k_linkdescHelpLink_Views_Itro)
          EPContainer.AddPropertiesParagraph(clo)
        Case UI_Page.EEPStringRequests.SetParrent
          m_EPContainer = EPContainer
      End Select
    End Function
#End Region
#Region " Undo Slim "
    ''' <summary>
    ''' Empty hook for derived grids to mark what they still use during a collection cycle.
    ''' </summary>
    Public Overridable Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs)
    End Sub
#End Region
  End Class
  ''' <summary>
  ''' A format that does not parse as boolean is ignored, keeping the previous format and items. A
  ''' boolean format replaces the items with exactly two entries, the true text and then the false
  ''' text.
  ''' </summary>
  Friend Class CComboBox_Bool : Inherits UI_General.CComboBox
    ' Just has to override the type and make sure it is boolean.
    Public Overrides Property p_sTypedFormat() As String
      Get
        Return MyBase.p_sTypedFormat
      End Get
      Set(ByVal Value As String)
        Dim sWithoutPunc As String = ""
        If UI_Format.modFormat.FormatString_ToType(Value, sWithoutPunc) = UI_Format.EFormatType.Bool Then
          MyBase.p_sTypedFormat = Value
          Dim sTrue As String = "", sFalse As String = ""
          UI_Format.modFormat.BreakDownBoolFormat(sWithoutPunc, sTrue, sFalse)
          Me.Items.clear()
          Me.Items.Add(sTrue)
          Me.Items.Add(sFalse)
        End If
      End Set
    End Property

  End Class
End Namespace
