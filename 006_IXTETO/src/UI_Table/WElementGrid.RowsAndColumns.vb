' Shows the elements of one element type from a store as rows of a grid. Each row is kept in
' m_zRows_ByEiid under its instance's local key, so lookups, deletions and re-insertions all go
' through that map. The map and the grid's row list are kept one-to-one. The constructor sets the
' store, the environment and the row type before it builds the buttons, because SetRowType needs
' m_env and the button colours depend on m_weight. Rows enter through AddElemmentRow_try, which
' picks a position, binds the row and only then registers it. Columns are filled row by row
' through UpdateColValues_try, while the selection, filter and key events drive the summaries,
' transactional deletes and inserts.
Imports System.ComponentModel

Imports IXTETO.general
Imports IXTETO.GenericUI
Imports IXTETO.UI_General
Imports IXTETO.Datagrid
Imports IXTETO.UI_Page
Imports IXTETO.GenericData2UI
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.UI_Calc
Imports IXTETO.calc
Imports IXTETO.UI_Help
Imports IXTETO.UI_Table

Namespace UI_Table

   ''' <summary>
   '''  This object is a data grid that is designed to work with the Core v3 DB objects.
   '''  It provides an intagration of the general data grid and the general data-obj tree.
   ''' </summary>
   Partial Friend Class WElementGrid
      Inherits WEGrid
      Implements IXTETO.general.IKeyboard

      ''' <summary>
      ''' Order matters here: m_env must be set before SetRowType, because SetRowType asserts it and
      ''' draws an object-definition id group from it. Set_Store must run before the help button is
      ''' made, since the button is built from m_store.
      ''' </summary>
      Public Sub New(ByVal store As CStore, _
                     ByVal etContext As CElementType, _
                     ByVal env As IEnv, _
                     ByVal objPageContainer As IObj, _
                     ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, _
                     ByVal DisplayStyle As EDisplayStyle, _
                     ByVal weight As EWeight)

         MyBase.New(store.m_dbs, StandardCmdManagerDisplayPolicy, 1, DisplayStyle)

         Me.m_weight = weight
         Me.SetContextMenu(IXTETO.UI_General.modContextMenus.g_contextmenustripElementGrid)

         gAssert(env IsNot Nothing, "")
         Set_Store(store)
         m_env = env

         m_objPageContainer = objPageContainer

         ' This context is replaced inside SetRowType whenever etContext is not the object already
         ' held in m_etSetAsRowType.
         m_ObjDef_RowContext = New CObjDef_RowContext(Me)
         SetRowType(etContext)

         SetupHints()

         Dim dZ As Integer = 4
         Dim colorButtonBackGround As Color = IXTETO.UI_General.modUI_General.g_colorGridViewButtons
         Dim colorButtonFore As Color = IXTETO.UI_General.modUI_General.g_colorGridViewButtons_fore
         ' Storage-weight grids draw the new-column button in the dark storage colour with white
         ' text, and other weights keep the grid view colours. The new-row button below takes the
         ' storage colours for every weight.
         If m_weight = EWeight.Storage Then
            colorButtonBackGround = IXTETO.UI_General.modUI_General.g_colorStorageButtons_dk
            colorButtonFore = Drawing.Color.White
         End If
         Me.AddNewRowButton(dZ, IXTETO.UI_General.modUI_General.g_colorStorageButtons_dk, Drawing.Color.White)
         Me.AddNewColumnButton(dZ, colorButtonBackGround, colorButtonFore)

         'For the table view view the 
         If m_weight = EWeight.View Then
            ' Only View-weight grids get the column management button.
            Me.AddColManagementButton(dZ, IXTETO.UI_General.modUI_General.g_colorGridViewButtons, Drawing.Color.White)
         End If

         ' The summary dropdown starts hidden, and ReviewSelectionSummary decides when it shows.
         ' Its height is copied from the new-column button, so AddNewColumnButton must have run
         ' before this.
         Me.c_cbSummary = New CLabelAndDropdown_Summary(store)
         c_cbSummary.Width = 200
         c_cbSummary.Height = c_btnAddNewColumn.Height
         c_cbSummary.Visible = False
         c_cbSummary.ForeColor = Color.Gray

         Me.Controls.Add(c_cbSummary)

         ' Placed from the right and bottom origins, shifted left by its own 200-pixel width and 4
         ' down.
         Me.AddNewPostionable(New CPositionable(c_cbSummary, EXOrigin.Right_3, EYOrigin.Bottom_3, New Point(-c_cbSummary.Width, 4)))

         ' GetBtnHelpDesc returns Nothing here but is overridable, so a subclass can give the help
         ' button its link.
         Me.c_HelpButton = New CHelpBtn(m_store, GetBtnHelpDesc)
         Me.m_postionableHelpButton = Me.AddBottomLeftButton(Me.c_HelpButton, dZ, 5)

         Me.p_imagelistRow = IXTETO.UI_calc.modUICalc.g_imagelistCalc
         Me.p_iRowHeaderWidth = 20
         ' With the default getters this sets -1 for the row icon and 18 for the alternate icon.
         ResetRowIcons(False)
         Me.ReviewCommandEnabling()
         Me.ReviewButtonEnabling()
      End Sub

      Public Overrides ReadOnly Property p_etManaged() As IXTETO.Element.CElementType
         Get
            Return m_etSetAsRowType
         End Get
      End Property

      ''' <summary>
      ''' Storage-weight grids count every property definition as bound; other weights defer to the
      ''' base class.
      ''' </summary>
      Public Overrides Function IsPdBound(ByVal pd As IPropDef) As Boolean
         If m_weight = EWeight.Storage Then
            Return True
         End If
         Return MyBase.IsPdBound(pd)
      End Function

      ''' <summary>
      ''' Overridable hook read once, by the constructor, when it builds the help button.
      ''' </summary>
      Public Overridable Function GetBtnHelpDesc() As CLinkDesc
         Return Nothing
      End Function

      ''' <summary>
      ''' Pushes the results of the two overridable getters into the grid. With the defaults, True
      ''' gives 11 and 18, and False gives -1 and 18.
      ''' </summary>
      Public Sub ResetRowIcons(ByVal bShowHeaderText As Boolean)
         SetRowIconIndexes(GetRowImgIndex(bShowHeaderText), GetAlternateRowImgIndex(bShowHeaderText))
      End Sub

      Public Overridable Function GetRowImgIndex(ByVal bShowHeaderText As Boolean) As Integer
         If bShowHeaderText Then
            Return 11 'This needs to be a function that allows subclasses to override
         End If
         Return -1
      End Function

      Public Overridable Function GetAlternateRowImgIndex(ByVal bShowHeaderText As Boolean) As Integer
         Return 18
      End Function

      ''' <summary>
      ''' Builds a separate row context for etContext. It takes one fresh id group from the
      ''' environment and is named after the element type, unlike the context SetRowType makes,
      ''' which is named Row.
      ''' </summary>
      Protected Function Make_FilterContext(ByVal etContext As IXTETO.Element.CElementType) As IXTETO.UI_Table.CObjDef_RowContext
         Return New CObjDef_RowContext(Me, etContext, m_env.GetNextFreeDinamicObjDefIdGroup(1), etContext.p_sName, m_objPageContainer, EIncColSummaries.Yes)
      End Function

      ''' <summary>
      ''' Does nothing when etContext is the same object already set, so repeated calls with one
      ''' type leave columns and cache intact. A change clears the grid, then rebuilds the context,
      ''' the filtered-row cache and the colours. The cache must follow the context because it is
      ''' keyed by the new context's id.
      ''' </summary>
      Friend Sub SetRowType(ByVal etContext As IXTETO.Element.CElementType)
         gAssert(m_env IsNot Nothing, "")

         If Me.m_etSetAsRowType IsNot etContext Then

            'Column views are destroyed and new ones made when ever we cange this.
            Me.ClearAll()

            m_etSetAsRowType = etContext

            'reset context items, lowest property
            Me.m_idPropDef_LowestSoFar = -1000

            'reset the row context objectdef, and the obj delen inside of it.
            m_ObjDef_RowContext = New UI_Table.CObjDef_RowContext(Me, Me.m_etSetAsRowType, m_env.GetNextFreeDinamicObjDefIdGroup(1), "Row", m_objPageContainer, EIncColSummaries.Yes)

            'make new filtered row cache.
            Me.m_zobjFilteredRowsCache = New ZObj(m_ObjDef_RowContext.p_id)

            ResetColors()

         End If
      End Sub

      ''' <summary>
      ''' Only stores the reference; the constructor calls it before anything reads m_store.
      ''' </summary>
      Friend Sub Set_Store(ByVal store As CStore)
         Me.m_store = store
      End Sub

#Region "Row management"

      'Maps from VOB's EIRI to rows in the grids.
      Friend m_zRows_ByEiid As Hashtable = New Hashtable

      ''' <summary>
      ''' Returns Nothing for a Nothing eiid, or when no row is registered under its key. Matching
      ''' is by the local instance key string, so two distinct eiid objects with equal keys find the
      ''' same row.
      ''' </summary>
      Friend Function GetRow_FromEiid(ByVal eiidIndex As IXTETO.Element.CEIID) As CRow_Element
         If eiidIndex IsNot Nothing Then
            Return Me.GetRow_FromEiidLocalInstKey(eiidIndex.p_sLocalInstKey)
         End If
         Return Nothing
      End Function

      ''' <summary>
      ''' A key missing from the map gives Nothing rather than an exception.
      ''' </summary>
      Friend Function GetRow_FromEiidLocalInstKey(ByVal sLocalInstKey As String) As CRow_Element
         If m_zRows_ByEiid.Contains(sLocalInstKey) Then
            Return DirectCast(m_zRows_ByEiid(sLocalInstKey), CRow_Element)
         End If
         Return Nothing
      End Function

      ''' <summary>
      ''' Same key test as GetRow_FromEiid, with Nothing giving False.
      ''' </summary>
      Friend Function IsEiidInRows(ByVal eiidIndex As IXTETO.Element.CEIID) As Boolean
         Return (eiidIndex IsNot Nothing AndAlso m_zRows_ByEiid.Contains(eiidIndex.p_sLocalInstKey))
      End Function

      ''' <summary>
      ''' Gives the row's position in the grid at the time of the call, or -1 when the eiid is
      ''' Nothing or not shown. Callers treat any negative result as absent.
      ''' </summary>
      Friend Function GetRowIndex_FromEiid(ByVal eiidIndex As IXTETO.Element.CEIID) As Integer
         Dim iRow As Integer = -1
         Dim row As CRow = Me.GetRow_FromEiid(eiidIndex)
         If row IsNot Nothing Then
            Return row.p_index
         Else
            Return -1
         End If
      End Function

      'Should be transactional
      Friend Sub DeleteRowFromEiid(ByVal eiidDelete As IXTETO.Element.CEIID)
         ' Map and grid rows must stay one-to-one; every add and delete in this class keeps the
         ' two counts equal.
         gAssert(m_zRows_ByEiid.Count = Me.p_Rows.Count, "")

         ' An absent or already deleted element gives -1, so the call does nothing rather than
         ' failing.
         Dim iRowIndex As Integer = Me.GetRowIndex_FromEiid(eiidDelete)
         If iRowIndex >= 0 Then
            m_zRows_ByEiid.Remove(eiidDelete.p_sLocalInstKey)
            DeleteRow(iRowIndex)
         End If
      End Sub

      Protected Overridable Sub OnGridItemChanging(ByVal e As IXTETO.UI_Page.CFields_EventArgs)
         RaiseEvent Event_GridItemChanging(Me, e)
      End Sub

      ''' <summary>
      ''' Deletes a group of rows while remembering where each was, so that AddElemmentRow_try can
      ''' later put a re-added element back through TryToPop_OldLocation. All locations are recorded
      ''' in a first pass, before any row is deleted. This way every recorded index is the row's
      ''' position before the group removal; interleaving record and delete would shift the indexes
      ''' of later rows. Only the hashtable values are read, and they must be CEIID.
      ''' </summary>
      Friend Sub RemoveElementGroupd_WithPositiontRecovery(ByVal azeiidRemoved As Hashtable)
         Dim de As DictionaryEntry
         Dim eiid As CEIID
         Dim row As CRow

         ' One display suspension covers the whole group; the count returned here is handed back
         ' on resume.
         Dim iResumsLeft As Integer = SuspendDisplayUpdates()

         For Each de In azeiidRemoved
            eiid = DirectCast(de.Value, CEIID)
            row = GetRow_FromEiid(eiid)
            If row IsNot Nothing Then
               RecordLocation_ForReturn(row.p_index)
            End If
         Next
         For Each de In azeiidRemoved
            eiid = DirectCast(de.Value, CEIID)
            DeleteRowFromEiid(eiid)
         Next

         ResumeDisplayUpdates(iResumsLeft, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
      End Sub

      ''Object expensive
      Protected Function AddElemmentRow_try(ByVal eiid As CEIID, _
                        ByVal ua As CUpdateArgs, _
                        Optional ByVal cup As CColUpdatePattern = Nothing) As ETryOpenResult

         ' Builds and loads the row for eiid, then hands it to the row-based overload, which loads
         ' it again before adding. The eiid's parent element type must be the grid's row type;
         ' otherwise gStop is called and no row is added.
         Dim re As CRow_Element
         Dim tryRes As ETryOpenResult = ETryOpenResult.OK

         re = MakeElementRow(eiid)
         tryRes = re.EnsureLoaded_try

         If tryRes = ETryOpenResult.OK Then
            If eiid.p_eiidAparant.p_et Is m_etSetAsRowType Then
               tryRes = AddElemmentRow_try(re, ua, cup)
            Else
               gStop()
            End If
         End If
         Return tryRes
      End Function

      ''' <summary>
      ''' Adds a prepared element row unless a row with the same local instance key is already
      ''' registered. In that case nothing changes and the load result is returned.
      ''' </summary>
      Protected Function AddElemmentRow_try(ByVal re As CRow_Element, _
                                            ByVal ua As CUpdateArgs, _
                                            Optional ByVal cup As CColUpdatePattern = Nothing) As ETryOpenResult

         Dim tryRes As ETryOpenResult = ETryOpenResult.OK

         tryRes = re.EnsureLoaded_try

         If tryRes = ETryOpenResult.OK Then
            Dim sLocalInstKey As String = re.p_eiidIndex.p_sLocalInstKey
            If m_zRows_ByEiid.Contains(sLocalInstKey) = False Then
               Dim iPutAtRow As Integer = -1
               ' A location recorded by RemoveElementGroupd_WithPositiontRecovery wins over the
               ' order neighbours. It is taken off the list when found, so it is used only once.
               Dim oldLocation As COldLocation = Me.TryToPop_OldLocation(re.p_eiidIndex, EIfLocated.RemoveFromList)

               If oldLocation IsNot Nothing Then
                  'Already existed in grid, so when re-adding.
                  'put it back in the last scrolled to position
                  If oldLocation.m_eiidRowAbove IsNot Nothing Then
                     ' The row that was above may have moved since the location was recorded, so
                     ' its current index is looked up. For example, if that row is now at 6, the
                     ' element goes in at 7. If it is no longer shown, the recorded expected row
                     ' is used.
                     Dim iRowOfRowAboveNow As Integer = Me.GetRowIndex_FromEiid(oldLocation.m_eiidRowAbove)
                     If iRowOfRowAboveNow >= 0 Then
                        iPutAtRow = iRowOfRowAboveNow + 1
                     Else
                        iPutAtRow = oldLocation.m_iExpected_Row
                     End If
                  Else
                     iPutAtRow = oldLocation.m_iExpected_Row
                  End If
               Else
                  ' Without a recorded location and outside natural order, position comes from the
                  ' element's order neighbours. If the p_eiidOrderDown row is at 3, the element
                  ' goes to 4. If that row isn't shown but the p_eiidOrderUp row is at 5, it goes
                  ' to 5, ahead of that row. No down neighbour at all gives 0. Natural order, or
                  ' no shown neighbour, gives -1.
                  If Me.p_bNaturalOrder = False Then
                     Dim eiidDown As CEIID = re.p_eiidIndex.p_e.p_eiidOrderDown
                     If eiidDown IsNot Nothing Then
                        Dim iRowBelow As Integer = Me.GetRowIndex_FromEiid(eiidDown)
                        If iRowBelow >= 0 Then
                           iPutAtRow = iRowBelow + 1
                        Else
                           Dim eiidUp As CEIID = re.p_eiidIndex.p_e.p_eiidOrderUp
                           If eiidUp IsNot Nothing Then
                              Dim iRowAbove As Integer = Me.GetRowIndex_FromEiid(eiidUp)
                              If iRowAbove >= 0 Then
                                 iPutAtRow = iRowAbove
                              Else
                                 iPutAtRow = -1
                              End If
                           Else
                              iPutAtRow = -1
                           End If
                        End If
                     Else
                        iPutAtRow = 0
                     End If
                  Else
                     iPutAtRow = -1
                  End If
               End If

               ' Checked before AddRow, while the row is in neither the grid nor the map.
               gAssert(m_zRows_ByEiid.Count = Me.p_Rows.Count, "")

               'this amends the row index form 0 to n.
               Me.AddRow(re, iPutAtRow)


               ' Binding runs with its own update args on a fresh cycle from the database, not
               ' with ua. A pattern is built from these bind args only when the caller supplied
               ' none.
               Dim ua_bind As CUpdateArgs = New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Bind, Nothing)
               If cup Is Nothing Then
                  cup = MakeUpdatePattern(ua_bind, EUpdate.Bind, ERenderDataUpdatePolicy.Allways)
               End If
               tryRes = re.Update_try(ua_bind, cup, ERenderDataUpdatePolicy.Allways)
               If tryRes = ETryOpenResult.OK Then
               End If

               ' The row is already in the grid, so a failed bind removes it again at its current
               ' index. Only a successful bind registers it in the map and resets its name and
               ' icon, which keeps the map and grid counts equal.
               If tryRes = ETryOpenResult.OK Then
                  m_zRows_ByEiid.Add(re.p_eiidIndex.p_sLocalInstKey, re)
                  re.ResetName()
                  re.ResetIcon()
               Else
                  DeleteRow(re.p_index)
               End If
            End If
         End If
         Return tryRes
      End Function

      ''' <summary>
      ''' The row at iRow must be a CRow_Element, or DirectCast throws.
      ''' </summary>
      Friend ReadOnly Property p_RowEllement(ByVal iRow As Integer) As CRow_Element
         Get
            Return DirectCast(Me.p_Row(iRow), CRow_Element)
         End Get
      End Property

#End Region

#Region "Columns"

      ''' <summary>
      ''' Sets m_bNonDefaultColumnAdded the first time an element column arrives that is unbound, or
      ''' bound to a field other than the element type index, key or caption. Once True it is not
      ''' cleared here. Non-element columns never set it.
      ''' </summary>
      Public Overrides Sub Event_ColumnAdded(ByVal col As CColumn)
         MyBase.Event_ColumnAdded(col)
         If Me.m_bNonDefaultColumnAdded = False Then
            If IsType(col, GetType(CColumn_Element)) Then
               Dim ce As CColumn_Element = DirectCast(col, CColumn_Element)
               If ce.p_pdBound Is Nothing Then
                  m_bNonDefaultColumnAdded = True

                  'here I was trying to detect when the user had suceeded in adding columns that are not the default columns.
               ElseIf ce.p_pdBound.p_id <> k_fid_ElementType_Index And ce.p_pdBound.p_id <> k_fidKey And ce.p_pdBound.p_id <> k_fidCaption Then 'Only shut off the right click if we see that they have added columns.
                  m_bNonDefaultColumnAdded = True
               End If
            End If
         End If
      End Sub

      ''' <summary>
      ''' Adds the column at index and fills its values for every row without requesting a
      ''' recalculation. If filling fails, the column is deleted again. All of this runs under one
      ''' display suspension, so a failed add never shows.
      ''' </summary>
      Friend Function AddCollumn_try(ByVal col As IXTETO.Datagrid.CColumn, _
                                     ByVal index As Integer, _
                                     ByVal ua As IXTETO.calc.CUpdateArgs) As ETryOpenResult
         Dim resTry As ETryOpenResult = ETryOpenResult.OK
         Dim iResumsLeft As Integer = SuspendDisplayUpdates()
         AddColumn_Ignores(col, index)

         resTry = UpdateColValues_try(col, ua, IXTETO.Datagrid.CDataGrid.ERaiseRecalc.No)

         If resTry <> ETryOpenResult.OK Then
            DeleteColumn(col.m_ind)
         End If

         ResumeDisplayUpdates(iResumsLeft, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
         Return resTry
      End Function

      ''' <summary>
      ''' True for the four bound kinds: bound child sublist, bound child, bound self and bound
      ''' child calc list.
      ''' </summary>
      Public Shared Function IsColViewBound(ByVal cv As IXTETO.UI_Table.CViewItem_Column_EV) As Boolean
         Return (cv.p_ViewItemType = IXTETO.UI_General.EViewItemType.ev_bound_child_sublist Or _
                   cv.p_ViewItemType = IXTETO.UI_General.EViewItemType.ev_bound_child Or _
                  cv.p_ViewItemType = IXTETO.UI_General.EViewItemType.ev_bound_self Or _
                  cv.p_ViewItemType = IXTETO.UI_General.EViewItemType.ev_bound_child_calclist)
      End Function

      'The reason this is a function is so that the sub classes can override it. Do not make this a property.
      Public Shared Function IsColBound(ByVal ce As CColumn_Element) As Boolean
         Return IsColViewBound(ce.p_ViewItem_EV)
      End Function

      'Not object efficent. Computes field value set and bind. Would be better to build a filtered list of columns, and buld the filterlist.
      Friend Function UpdateColValues_try(ByVal col As IXTETO.Datagrid.CColumn, _
                                          ByVal ua As IXTETO.calc.CUpdateArgs, _
                                          ByVal RaiseRecalc As IXTETO.Datagrid.CDataGrid.ERaiseRecalc) As ETryOpenResult

         ' Sorts the column into bound, calc or other, then computes and stores a value per row
         ' for bound and calc columns. Calc columns count as other on update cycle 0, so their
         ' cells are left untouched then. An other column changes nothing and the result stays OK.
         Dim resTry As ETryOpenResult = ETryOpenResult.OK

         Dim ce As CColumn_Element = DirectCast(col, CColumn_Element)
         Dim eColType As EColType = EColType.Other

         If IsColBound(ce) Then
            eColType = EColType.Bound
            Dim cvbound As CViewItem_Column_EV_Bound = DirectCast(ce.p_ViewItem_EV, CViewItem_Column_EV_Bound)
         ElseIf ce.p_ViewItem_EV.p_ViewItemType = IXTETO.UI_General.EViewItemType.ev_calc And ua.m_idCycle > 0 Then 'don't bother storing calcs on update cycle 0. no values there.
            eColType = EColType.Calc
            Dim cvCalc As CViewItem_Column_EV_term = DirectCast(ce.p_ViewItem_EV, CViewItem_Column_EV_term)
         End If

         If eColType <> EColType.Other Then
            Dim iResumsLeft As Integer = SuspendDisplayUpdates()

            ' Walks the grid panel's rows; each must be a CRow_Element.
            For Each rowv As CRow_Element In c_pnlGrid.p_Rows
               Dim text As String = ""
               Dim vData As Object
               Select Case eColType
                  Case EColType.Bound
                     resTry = DirectCast(ce.p_ViewItem_EV, CViewItem_Column_EV_Bound).GetBoundValue_try(rowv.p_eiidRowHost, _
                                                                                                        vData, _
                                                                                                        ua)
                  Case EColType.Calc
                     Dim cvCalc As CViewItem_Column_EV_term = DirectCast(ce.p_ViewItem_EV, CViewItem_Column_EV_term)
                     If cvCalc.m_termCalc IsNot Nothing Then
                        resTry = cvCalc.m_termCalc.Resolve_try(rowv, _
                                                               New CResAssist(rowv), _
                                                               ua, _
                                                               text, _
                                                               vData)
                     End If
               End Select

               ' Per row, GeneralFailure or Invallid while computing stores Nothing and carries on
               ' as OK. The same two codes from SetItemValue_try are ignored. Any other non-OK
               ' code stops the loop and becomes the result.
               If resTry = ETryOpenResult.GeneralFailure Or resTry = ETryOpenResult.Invallid Then
                  vData = Nothing
                  resTry = ETryOpenResult.OK
               ElseIf resTry <> ETryOpenResult.OK Then
                  Exit For
               End If

               If resTry = ETryOpenResult.OK Then
                  resTry = Me.SetItemValue_try(rowv, ce, vData)
               End If
               If resTry = ETryOpenResult.GeneralFailure Or resTry = ETryOpenResult.Invallid Then
                  resTry = ETryOpenResult.OK
               ElseIf resTry <> ETryOpenResult.OK Then
                  Exit For
               End If
            Next

            ResumeDisplayUpdates(iResumsLeft, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
         End If

         ' The store is asked to recalculate only when every row ended OK and the caller asked for
         ' it.
         If resTry = ETryOpenResult.OK And RaiseRecalc = IXTETO.Datagrid.CDataGrid.ERaiseRecalc.Yes Then
            resTry = m_store.EnsureRecalculation_try(ua, EUserPolicyTreatment.InLineWith)

         End If
         Return resTry
      End Function

      ''' <summary>
      ''' Classification used only inside UpdateColValues_try.
      ''' </summary>
      Enum EColType
         Bound
         Calc
         Other
      End Enum


      ''' <summary>
      ''' True when a real host field exists and its property definition refers to an element type.
      ''' </summary>
      Protected Friend ReadOnly Property p_bIsReal() As Boolean
         Get
            If p_fieldRealHost IsNot Nothing Then
               If p_fieldRealHost.m_pd.p_etRefType IsNot Nothing Then
                  Return True
               End If
            End If
         End Get
      End Property

      ''' <summary>
      ''' Nothing here, so Cmd_InsertRowAtSelection_Validator does nothing unless this is overridden
      ''' or a target field is passed.
      ''' </summary>
      Protected Friend Overridable ReadOnly Property p_fdReal() As CFieldDef
         Get
            Return Nothing
         End Get
      End Property

#End Region

#Region "Event Handlers"

      ''' <summary>
      ''' Claims Delete as an input key, so that it reaches OnKeyDown instead of being preprocessed
      ''' away.
      ''' </summary>
      Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
         Select Case keyData
            Case Keys.Delete
               Return True
         End Select
         Return MyBase.IsInputKey(keyData)
      End Function

      ''' <summary>
      ''' DoKeyDown runs only if no earlier handler claimed the key. Its answer becomes e.Handled
      ''' before the base class sees the event.
      ''' </summary>
      Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
         If e.Handled = False Then
            e.Handled = DoKeyDown(e.KeyCode, e.Modifiers)
         End If
         MyBase.OnKeyDown(e)
      End Sub

#End Region

#Region "Delete"

      ''' <summary>
      ''' Overridable type used by the delete path; it gives the name in the confirmation and must
      ''' not be Nothing for a delete to happen.
      ''' </summary>
      Public Overridable ReadOnly Property p_etIndex() As IXTETO.Element.CElementType
         Get
            Return Me.m_etSetAsRowType
         End Get
      End Property


      ''' <summary>
      ''' Deletes the elements behind the selected rows in one store transaction. Nothing is deleted
      ''' when any column is selected, no rows are selected, p_etIndex is Nothing or the user
      ''' declines. The user is asked only after the other checks pass. This method does not itself
      ''' remove rows from m_zRows_ByEiid or the grid.
      ''' </summary>
      Friend Sub DeleteSelectedRowEiidsViaTransaction()
         Cursor.Current = Cursors.WaitCursor

         Dim iDpyResumes As Integer = SuspendDisplayUpdates()
         Dim iSelResumes As Integer = SuspendSelectionClearance()


         Dim c As Collection = GetSelectedRows()
         Dim row As CRow_Element
         If p_iNumSelectedCols = 0 And c.Count > 0 AndAlso Me.p_etIndex IsNot Nothing AndAlso m_store.CheckWithUserIsOkToDelete(Me.p_etIndex.m_sName, c.Count) Then

            ' One delete action per selected row's element, committed together, with
            ' AbandonTransaction given as the response to a failed commit.
            Dim t As CTransaction = m_store.Transaction_Open()
            For Each row In c
               t.AddAction_Del(row.p_eiidIndex.p_e)
            Next
            m_store.Transaction_Commit_Att_Vali(t, Nothing, "", CStore.ECommitFailureResponse.AbandonTransaction)
         End If

         ' Suspensions are resumed in reverse order of taking them.
         ResumeSelectionClearance(iSelResumes, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
         ResumeDisplayUpdates(iDpyResumes, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
      End Sub

      ''' <summary>
      ''' Write permission for data is affirmed, with the user's review, before any selection is
      ''' examined.
      ''' </summary>
      Friend Sub Cmd_DeleteSelectedElementRows_Validator()
         If m_store.AffirmWritePermissions(IXTETO.UI_User.EUserPermissions.Data, _
         IXTETO.Store.CStore.EReviewWithUser.Yes) Then

            DeleteSelectedRowEiidsViaTransaction()
         End If
      End Sub

      ''' <summary>
      ''' Adds a case-insensitive duplicate check on top of the base class check, run only when the
      ''' base check reports no error. Both labels are lowercased, so "Total" clashes with an
      ''' existing "total".
      ''' </summary>
      Friend Overrides Function CheckColLabelIsValid(ByVal sLabel As String) As String
         Dim sError As String = MyBase.CheckColLabelIsValid(sLabel)

         If sError = "" Then

            For Each col As CColumn In Me.p_zColumns
               If col.m_sLabel.ToLower = sLabel.ToLower() Then
                  sError = "There is already a column with that name."

               End If
            Next
         End If

         Return sError
      End Function


      ''' <summary>
      ''' Neither Ctrl-C nor Ctrl-V is claimed: every path returns False, whatever the modifiers, so
      ''' OnKeyDown leaves e.Handled False.
      ''' </summary>
      Public Function DoKeyDown(ByVal k As Keys, ByVal modifiers As Keys) As Boolean Implements IKeyboard.DoKeyDown
         Select Case k
            Case Keys.C
               '"Ctrol-C" Copy.
               Return False

            Case Keys.V
               '"Ctrol-V" Paste.
               Return False

         End Select
         Return False
      End Function

#End Region

#Region "Selecting"

      ''' <summary>
      ''' Re-runs the summary once the base class has cleared the selections, so the dropdown
      ''' reflects the empty state.
      ''' </summary>
      Public Overrides Sub Event_SelectionsCleared()
         MyBase.Event_SelectionsCleared()
         ReviewSelectionSummary()
      End Sub

      ''' <summary>
      ''' Picks the floating-button row: the single selected row, or else the top row of a selected
      ''' block exactly one row high and at least one column wide. Anything else gives -1. The
      ''' summary is recomputed only when no mouse button is down, so a drag does not recompute it
      ''' at each step.
      ''' </summary>
      Public Overrides Sub OnSelectionChanged(ByVal e As IXTETO.Datagrid.CEventArgs_Selectable)
         Dim iNewIndexFloat As Integer
         Dim zRows As Collection = Me.GetSelectedRows()
         iNewIndexFloat = -1
         If zRows.Count = 1 Then
            ' Collection is one-based, so Item(1) is the only selected row.
            iNewIndexFloat = DirectCast(zRows.Item(1), IXTETO.Datagrid.CRow).p_index
         Else
            Dim rectBlock As Rectangle = Me.p_rectSelectedBlock
            If rectBlock.Height = 1 And Me.p_rectSelectedBlock.Width > 0 Then
               Dim row As IXTETO.Datagrid.CRow = Me.p_Row(Me.p_rectSelectedBlock.Top)
               iNewIndexFloat = row.p_index
            End If
         End If
         Me.p_iFloaterBtnRow = iNewIndexFloat


         If Control.MouseButtons = MouseButtons.None Then
            ReviewSelectionSummary()
         End If


         Me.ReviewCommandEnabling()

         MyBase.OnSelectionChanged(e)

      End Sub


      ''' <summary>
      ''' Shows the summary only when no whole rows are selected and a pseudo block covers more than
      ''' one cell, such as one column by three rows. The text is the chosen summary kind, " = ",
      ''' then the value formatted with group separators and at most two decimals. For example,
      ''' 1234.567 becomes 1,234.57 under a culture that groups with commas.
      ''' </summary>
      Public Sub ReviewSelectionSummary()

         Dim zROws As Collection = Me.GetSelectedRows()
         If zROws.Count > 0 Then
            Me.c_cbSummary.Visible = False
         Else
            If Me.p_bIsPseudoBlockSelected = False Then
               Me.c_cbSummary.Visible = False
            Else
               Dim rect As Rectangle = Me.GetPseudoSelectedBlock()
               If rect.Width > 1 Or rect.Height > 1 Then


                  Dim dSum As Double = Me.SummarizeSelectedBlock(rect, Me.c_cbSummary.p_SelectedSummary)

                  Me.c_cbSummary.p_sText = Me.c_cbSummary.p_SelectedSummary.ToString & " = " & Format(dSum, "#,##0.##")


                  Me.c_cbSummary.Visible = True
               Else
                  Me.c_cbSummary.Visible = False
               End If
            End If
         End If
      End Sub

      ''' <summary>
      ''' Changing the summary kind recomputes the value for the current block.
      ''' </summary>
      Private Sub c_cbSummary_Event_OnSelectedItemChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbSummary.Event_OnSelectedItemChanged

         ReviewSelectionSummary()

      End Sub

#End Region

#Region "Filtering"
      ''' <summary>
      ''' Starts False and is raised by Event_ColumnAdded.
      ''' </summary>
      Dim m_bNonDefaultColumnAdded As Boolean = False

      ''' <summary>
      ''' Fills the filter menu for a column. It holds a blank entry with no term, then a custom
      ''' comparison entry for date, duration, float, int or string data, then one equality entry
      ''' per distinct value. Distinct values come from cell text, keyed by that text so repeats are
      ''' skipped, when the column compares by text. Otherwise they come from the formatter's unique
      ''' list, and values it cannot format are dropped.
      ''' </summary>
      Friend Overrides Sub OnColFilterNeedsList_Ignores(ByVal e As IXTETO.Datagrid.CEventArgs_ColFilter)
         Dim col As CColumn_Element = DirectCast(e.m_Filter.m_colHost, CColumn_Element)
         Dim iCol As Integer = col.m_ind

         Dim zvUnique As Collection = New Collection

         Dim row As CRow

         If col.p_bMakeComparisonUnitFromTextVersionOfValue Then
            For Each row In c_pnlGrid.p_Rows
               Dim sText As String = row.p_Item(iCol).p_TextValue
               If zvUnique.Contains(sText) = False Then
                  zvUnique.Add(New CUnique(sText, sText), sText)
               End If
            Next
         Else
            Dim format As CFormatter = col.m_columndesc.m_formatter
            format.StartUniqueList()
            For Each row In c_pnlGrid.p_Rows
               format.AddUniqueContender(row.p_Item(iCol).p_value)
            Next

            Dim sText As String = ""
            Dim v As Object
            For Each v In format.m_zUnique
               If format.GetFormattedDisplayTextFromObject_try(v, sText) = ETryOpenResult.OK Then
                  zvUnique.Add(New CUnique(v, sText))
               End If
            Next
         End If

         Dim colEV As CColumn_Element = DirectCast(e.m_Filter.m_colHost, CColumn_Element)

         e.m_zMenuEntries = New Collection
         e.m_zMenuEntries.Add(New CFilterTermSupplier_Direct("", Nothing), Nothing)

         Dim dt As EDataType = colEV.p_dtItemValue

         ' A column compared by text always offers the string comparison, whatever its value type.
         If colEV.p_bMakeComparisonUnitFromTextVersionOfValue Then
            dt = EDataType.Str
         End If
         Select Case dt
            Case EDataType.D8, EDataType.Duration, _
            EDataType.Float, EDataType.Int, EDataType.Str
               e.m_zMenuEntries.Add(New CFilterTermSupplier_CustomComparison(Me, m_store, m_store, dt, Me.FindForm()), Nothing)
         End Select

         ' With 500 or more distinct values, no per-value entries are offered; only the blank and
         ' custom entries remain.
         If zvUnique.Count < 500 Then
            Dim u As CUnique
            For Each u In zvUnique
               ' Each term compares the row's passed-through value for equality with the literal,
               ' so choosing "= x" keeps the rows whose value equals x.
               Dim termCalc As CTermCalc = New CTermCalc(m_store, New CTermPassThru(m_store), _
                                                         EMathsOp.Equal, _
                                                         New CTermLiteral(m_store, u.m_value))
               e.m_zMenuEntries.Add(New CFilterTermSupplier_Direct("= " & u.m_sText, termCalc), Nothing)
            Next
         End If
      End Sub

      ''' <summary>
      ''' No condition counts as valid. A condition that no longer passes IsOkToExecute for the row
      ''' context type is cleared without refiltering, after the user is told, and False stops the
      ''' filter.
      ''' </summary>
      Public Overrides Function VallidateSecondaryFilter() As Boolean

         Dim bOK As Boolean = True


         If m_termFilterCond IsNot Nothing Then
            If m_termFilterCond.IsOkToExecute(p_dtRowContext, "") = False Then
               MyMsgBox("Filter expression is no longer valid.", MsgBoxStyle.OkOnly, "Error during filter operation.", Nothing)
               Me.ClearTermFilterWithoutRefilter()
               Return False
            End If
         End If
         Return True
      End Function

      ''' <summary>
      ''' Decides whether one row passes the term filter. Without an active condition every row
      ''' passes. OK converts the resolved value with CBool. Invallid and GeneralFailure reject the
      ''' row, clear sError and return OK, so one bad row does not abort the filtering. Every other
      ''' code is returned unchanged, and bRet is left as the caller set it.
      ''' </summary>
      Friend Overrides Function DoSecondaryFilter_try(ByVal ua As IXTETO.calc.CUpdateArgs, _
                                                      ByVal row As IXTETO.Datagrid.CRow, _
                                                      ByRef sError As String, _
                                                      ByRef bRet As Boolean) As ETryOpenResult

         Dim tryRes As ETryOpenResult = ETryOpenResult.OK
         Dim rowv As CRow_Element = DirectCast(row, CRow_Element)
         If Me.m_bTermFilterAcctive And m_termFilterCond IsNot Nothing Then
            Dim val As Object = Nothing
            tryRes = m_termFilterCond.Resolve_try(rowv, _
                                                  New CResAssist(rowv), _
                                                  ua, _
                                                  sError, _
                                                  val)
            Select Case tryRes
               Case ETryOpenResult.OK
                  bRet = CBool(val)
               Case ETryOpenResult.NoReadableSession, ETryOpenResult.Disconnected, ETryOpenResult.CancelledByUser
                  'no action, the serious condtions are allready marked by the try.
               Case ETryOpenResult.Invallid, ETryOpenResult.GeneralFailure
                  'Error conditions callbed by invalied conditions in the vars.
                  bRet = False
                  sError = ""
                  tryRes = ETryOpenResult.OK
            End Select
         Else
            bRet = True
         End If

         Return tryRes
      End Function

#End Region

#Region "Insert"

      ''' <summary>
      ''' Inserts a new element at the selection. It stops when write permission is refused, or when
      ''' no target field is given and either p_fdReal or p_fieldRealHost is Nothing. Only exactly
      ''' one selected row supplies a position. Zero or several selected rows pass -999 to
      ''' CreateNewElement_Val.
      ''' </summary>
      Friend Sub Cmd_InsertRowAtSelection_Validator(ByVal CreationMode As ECreationMode, Optional ByVal fTarget As CField = Nothing, Optional ByVal BackFields As CBackFields = Nothing)
         If Me.m_store.AffirmWritePermissions(IXTETO.UI_User.EUserPermissions.Data, CStore.EReviewWithUser.Yes) = False OrElse (Me.p_fdReal Is Nothing Or Me.p_fieldRealHost Is Nothing) And fTarget Is Nothing Then     'We need to have a p_fdReal because this is the property that this menu item uses to make the new eiid with.
            Exit Sub
         End If

         Dim zRows As Collection = Me.GetSelectedRows() 'For now will not work across discontigus selection. This will require a transaction and closing of action space.
         Dim iRow As Integer = -999
         If zRows.Count = 1 Then
            Dim row As IXTETO.Datagrid.CRow = DirectCast(zRows.Item(1), IXTETO.Datagrid.CRow)
            iRow = row.p_index
         End If

         CreateNewElement_Val(iRow, CreationMode, fTarget, BackFields)

      End Sub

#End Region

#Region "UpdatingandRecalc"

#Region "Update State"

      ''' <summary>
      ''' Starts False.
      ''' </summary>
      Friend m_bUpdating As Boolean = False


#End Region

#End Region

#Region "collapse/expand"

#End Region

   End Class
End Namespace
