' Snapshots this grid into a CView_Grid_Element view, works out which columns need recalculating
' or rebinding and pushes those updates through every row, and keeps the column set in step with
' the property definitions of the row type. Value updates go Update_try, then MakeUpdatePattern
' (which asks IsColumnDueForUpdate about each column), then UpdateItems_try, which hands the
' pattern to each row. UpdateDisignAndValues_try runs UpdateDesign_try before UpdateValues_try.
' While the design is updated, deleted hard-bound columns leave bound expectations behind so that
' their re-created columns get back the same position and width, and the expectations are cleared
' once the design update succeeds.
Imports IXTETO.Datagrid
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.UI_Page

Namespace UI_Table
  Partial Friend Class WElementGrid
    Inherits UI_General.WEGrid
    Implements general.IKeyboard

    ''' <summary>
    ''' Returns Nothing when the grid is not valid. Otherwise it copies grid settings, column state,
    ''' sort levels, sub-table views and bound pids into a new view.
    ''' </summary>
    Friend Function MakeViewElementGrid() As CView_Grid_Element
      If Me.p_bIsVallid Then
        MakeViewElementGrid = New CView_Grid_Element(m_store, m_etSetAsRowType)
        With MakeViewElementGrid
          .m_bBackAdder = p_bBackAdder
          .p_idPropDef_LowestUsed = m_idPropDef_LowestSoFar
          .m_idObjDef_RowContext = m_ObjDef_RowContext.p_id
          .m_bColumnFilters = p_IsColumnFiltersDeployed
          .m_bFilterTermApplied = m_bTermFilterAcctive
          .m_termFilterCond = m_termFilterCond
          .m_iNextPermanentColumnId = p_iNextPermanentColumnId
          .m_iRowHeaderWidth = p_iRowHeaderWidth
          .m_bShowRowTexts = p_bIsRowTextShown
          Dim CL_LastNonFrozenCol As CColumn
          ' Walks the columns in order and stops at the first one that is not frozen, so the
          ' recorded id belongs to the last column of the leading frozen block. If the first
          ' column is not frozen, the field is left unassigned.
          For Each CL_LastNonFrozenCol In p_zColumns
            If Not CL_LastNonFrozenCol.m_bFrozen Then Exit For
            .m_idPermanentRightMostFrozenCol = CL_LastNonFrozenCol.p_idPermanent
          Next

          ' Each column's tag is cast to CViewItem_Column_EV, given the column's actual width,
          ' filter, permanent id and minimized state, and then added to the view.
          .p_zViewItems.Clear()
          Dim Col As CColumn
          Dim CVI As CViewItem_Column_EV
          For Each Col In p_zColumns
            CVI = Col.m_tag
            CVI.m_iWidth = Col(CColumn.EWidthType.Actual)
            CVI.m_termFilterCond = Col.p_termFilter
            CVI.m_sFilterName = Col.p_sFilterName
            CVI.m_idPermanent = Col.p_idPermanent
            CVI.m_MinimizedState = Col.p_MinimizedState
            .p_zViewItems.Add(CVI)
          Next
          ' Sort levels are added through MakeCopy, so the view gets its own copies of the grid's
          ' sort level objects.
          .m_zSortLevels = New Collection
          For Each SL As CSortLevel In p_zSortLevels
            .m_zSortLevels.Add(SL.MakeCopy)
          Next SL
          Dim subView As CView_Grid_Element
          Dim subViewOriginal As CView_Grid_Element
          Dim bw As IO.BinaryWriter
          Dim ms As IO.MemoryStream
          Dim br As IO.BinaryReader

          ' Each sub-table view is copied by writing it to a memory stream and reading it back
          ' through the constructor. The position is rewound to 0 so the reader starts at the
          ' first byte written. Nothing entries are skipped.
          For Each subViewOriginal In m_zSubTableViews
            If Not subViewOriginal Is Nothing Then
              ms = New IO.MemoryStream()
              bw = New IO.BinaryWriter(ms)
              subViewOriginal.WriteToBw(bw)
              ms.Position = 0
              br = New IO.BinaryReader(ms)
              subView = New CView_Grid_Element(m_store, m_env, subViewOriginal.p_etContext, br)
              .m_zSubTableViews.Add(subView)
            End If
          Next subViewOriginal

          Me.PopulateGenericGridView(MakeViewElementGrid)
          ' Each pid is added with itself as the key and Nothing keys are skipped. Collection.Add
          ' raises an exception if the same key comes up twice.
          MakeViewElementGrid.m_zBoundPids = New Collection
          For Each key As String In m_zBoundPids
            If Not key Is Nothing Then
              MakeViewElementGrid.m_zBoundPids.Add(key, key)
            End If
          Next key
        End With
      End If
    End Function

    ''' <summary>
    ''' Minimized columns and columns whose value type maps to ObjList always return False, as does
    ''' any EUpdate value not handled below. In VB And binds tighter than Or. For example, a
    ''' recalc-type column with p_bRecalc False gives False under CalcAndBind, unless
    ''' p_bNeedsUpdatingOnRecalc is set.
    ''' </summary>
    Friend Function IsColumnDueForUpdate(ByVal ce As CColumn_Element, ByVal ua As calc.CUpdateArgs, ByVal ColumnTypes As EUpdate, ByVal RenderDataUpdatePolicy As ERenderDataUpdatePolicy) As Boolean
      Dim bIsObjListType As Boolean = False
      If Not ce.p_bIsMinized Then
        Dim dt As calc.CDataType = ce.p_ViewItem_EV.GetItemValueDataType
        bIsObjListType = False
        If Not dt Is Nothing Then
          bIsObjListType = calc.modCalc.ToCalcType(dt.m_dt) = calc.modCalc.ECalcDataType.ObjList
        End If
        If Not bIsObjListType Then
          With ce.p_ViewItem_EV
            Dim bRecalc As Boolean = ua.p_bRecalc
            Dim bRebind As Boolean = ua.p_bRebind
            Select Case ColumnTypes
              Case EUpdate.CalcAndBind
                IsColumnDueForUpdate = .p_bIsRecalcType And bRecalc Or Not .p_bIsRecalcType And bRebind Or .p_bNeedsUpdatingOnRecalc
              Case EUpdate.Bind
                IsColumnDueForUpdate = Not .p_bIsRecalcType And bRebind
              Case EUpdate.Calc
                IsColumnDueForUpdate = Not ce.p_bIsMinized And (.p_bIsRecalcType And bRecalc Or .p_bNeedsUpdatingOnRecalc)
              Case Else
            End Select
          End With
        End If
      End If

    End Function

    ''' <summary>
    ''' Columns are added in p_zColumns order. The pattern object is returned even when no column
    ''' qualifies.
    ''' </summary>
    Friend Function MakeUpdatePattern(ByVal ua As calc.CUpdateArgs, ByVal ColumnTypes As EUpdate, ByVal RenderDataUpdatePolicy As ERenderDataUpdatePolicy) As CColUpdatePattern
      MakeUpdatePattern = New CColUpdatePattern
      Dim Column As CColumn_Element
      For Each Column In p_zColumns
        If IsColumnDueForUpdate(Column, ua, ColumnTypes, RenderDataUpdatePolicy) Then
          MakeUpdatePattern.AddCol(Column)
        End If
      Next
    End Function

    ''' <summary>
    ''' Updates each row with the IfValueDifferent policy and stops at the first row that reports
    ''' NoReadableSession or Disconnected. That result is returned. Any other row result lets the
    ''' loop go on, and the method returns OK. A Nothing pattern returns OK without touching any
    ''' rows.
    ''' </summary>
    Public Function UpdateItems_try(ByVal ua As calc.CUpdateArgs, ByVal cup As CColUpdatePattern) As ETryOpenResult
      UpdateItems_try = ETryOpenResult.OK
      If Not cup Is Nothing Then
        Dim Row As CRow_Element
        For Each Row In p_Rows
          Select Case Row.Update_try(ua, cup, ERenderDataUpdatePolicy.IfValueDifferent)
            Case ETryOpenResult.NoReadableSession
              UpdateItems_try = ETryOpenResult.NoReadableSession
            Case ETryOpenResult.Disconnected
              UpdateItems_try = ETryOpenResult.Disconnected
          End Select
          If UpdateItems_try <> ETryOpenResult.OK Then Exit For
        Next
      End If
    End Function

    Public Overloads Function Update_try(ByVal ua As calc.CUpdateArgs, ByVal ColumnTypes As EUpdate) As ETryOpenResult
      Update_try = ETryOpenResult.OK
      Dim cup As CColUpdatePattern = MakeUpdatePattern(ua, ColumnTypes, ERenderDataUpdatePolicy.IfValueDifferent)
      If Not cup Is Nothing Then
        Update_try = UpdateItems_try(ua, cup)
      End If
    End Function

    ''' <summary>
    ''' Matches by reference and returns the first column hard-bound to fd, or Nothing.
    ''' </summary>
    Private Function GetHardBoundColumn(ByVal fd As Element.CFieldDef) As CColumn_Element
      For Each cc As CColumn_Element In p_zColumns
        If cc.p_ViewItem_EV.p_pdHardBound Is fd Then
          Return cc
        End If
      Next cc
      Return Nothing
    End Function

    ''' <summary>
    ''' True as soon as any column is self-bound.
    ''' </summary>
    Private Function IsHardSelfBoundColumn() As Boolean
      For Each cc As CColumn_Element In p_zColumns
        If cc.p_ViewItem_EV.p_bIsSelfBound Then
          Return True
        End If
      Next cc
      Return False
    End Function
    ''' <summary>
    ''' Returns Nothing when pd is not bound or the factory makes no item. A fresh permanent column
    ''' id is taken only when an item is actually created.
    ''' </summary>
    Private Function MakeDefualtViewItem(ByVal pd As calc.IPropDef) As CViewItem_Column_EV
      If Me.IsPdBound(pd) Then
        MakeDefualtViewItem = CView_Grid_Element.MakeDefaultViewItem(m_store, m_etSetAsRowType, pd, -1, 0)
        If Not MakeDefualtViewItem Is Nothing Then
          MakeDefualtViewItem.m_idPermanent = GetNextPermanentColumnId()
        End If
      End If
    End Function

    ''' <summary>
    ''' Rejects a name already used as a property definition key (checked in lower case), or one
    ''' used by another non-hard column, compared case-insensitively. colIgnore lets a column keep
    ''' its own name. For example, "Total" fails if another calc column is named "TOTAL".
    ''' </summary>
    Private Function IsNameOkforCalcCol(ByVal sName As String, ByVal zPropDefs As Collection, ByVal colIgnore As CColumn) As Boolean
      Dim sKey As String = sName
      If zPropDefs.Contains(sKey.ToLower) Then
        Return False
      End If
      Dim col As CColumn_Element
      For Each col In p_zColumns
        If Not col.p_bIsHard And col.p_sPropertyName.ToLower = sKey.ToLower And Not col Is colIgnore Then
          Return False
        End If
      Next
      Return True
    End Function

    ''' <summary>
    ''' Keyed by the row's local instance key, so a row reported several times is stored once and
    ''' the first entry is kept.
    ''' </summary>
    Friend Sub RowChanged(ByVal re As CRow_Element)
      If Not m_zChangedRows.Contains(re.p_eiidIndex.p_sLocalInstKey) Then
        m_zChangedRows.Add(re, re.p_eiidIndex.p_sLocalInstKey)
      End If
    End Sub
    ''' <summary>
    ''' After the formatter is swapped, each row's item in that column has its renderer cleared so
    ''' it is rebuilt with the new format. A Nothing column leaves everything as it was.
    ''' </summary>
    Public Sub SetNewColumnFormatter(ByVal iCol As Integer, ByVal f As IXTETO.general.CFormatter)
      Dim Col As CColumn = Me.p_Col(iCol)
      If Not Col Is Nothing Then
        Col.m_columndesc.m_formatter = f
        Dim R As CRow
        For Each R In p_Rows
          R.p_Item(iCol).ClearRenderer()
        Next R
      End If
    End Sub

    ''' <summary>
    ''' Expectations are read by UpdateDesign_try when a bound column is re-added, to restore its
    ''' index and width. One overload identifies the column by name, the other by field id.
    ''' </summary>
    Friend Sub AddExpectedBoundColumn(ByVal sName As String, ByVal indexAt As Integer, ByVal iWidth As Integer, ByVal bMinimized As Boolean)
      m_zBoundExpectations.Add(New CBoundExpectaion(sName, indexAt, iWidth, bMinimized))
    End Sub
    Friend Sub AddExpectedBoundColumn(ByVal fid As Integer, ByVal indexAt As Integer, ByVal iWidth As Integer, ByVal bMinimized As Boolean)
      m_zBoundExpectations.Add(New CBoundExpectaion(fid, indexAt, iWidth, bMinimized))
    End Sub
    Friend Sub ClearBoundExpectations()
      m_zBoundExpectations = New Collection
    End Sub
    ''' <summary>
    ''' Returns the first expectation that accepts pd, in the order added, and Nothing when none
    ''' matches.
    ''' </summary>
    Friend Function GetFirstBoundExpectaionIfAny(ByVal pd As calc.IPropDef) As CBoundExpectaion
      For Each be As CBoundExpectaion In m_zBoundExpectations
        If be.IsExpected(pd) Then
          Return be
        End If
      Next be

    End Function

#Region "IColTable Shadows"
    Public ReadOnly Property p_dtRowContext() As calc.CDataType
      Get
        ' Builds a new Obj data type for the row context object definition on each read.
        p_dtRowContext = New calc.CDataType(IXTETO.calc.EDataType.Obj, m_ObjDef_RowContext.p_id)
      End Get
    End Property
    Public Overloads ReadOnly Property p_RowHeader_Element(ByVal iRow As Integer) As CRow_Header
      Get
        ' DirectCast throws if the base row header is not a CRow_Header.
        p_RowHeader_Element = DirectCast(MyBase.p_RowHeader(iRow), CRow_Header)
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Sorting changes row indices, so each row's rider closer is set again for its new index,
    ''' depending on whether the row carries a rider.
    ''' </summary>
    Public Overrides Sub Event_SortFinished()
      For Each cr As CRow In p_Rows
        EnsuureRiderCloser(cr.p_index, Not cr.p_rider Is Nothing)
      Next cr
    End Sub

    Friend Function UpdateDisignAndValues_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
      UpdateDisignAndValues_try = ETryOpenResult.OK
      ' Values are updated only when the design update returns OK. Otherwise the design failure is
      ' returned.
      UpdateDisignAndValues_try = Me.UpdateDesign_try(ua, EChanged.No)
      If UpdateDisignAndValues_try = ETryOpenResult.OK Then
        UpdateDisignAndValues_try = Me.UpdateValues_try(ua)
      End If

    End Function

    ''' <summary>
    ''' A definition is visible when it is not Hidden, is bound, and either is not
    ''' UserHiddenFromview or the grid is not in Normal edit mode. For example, a UserHiddenFromview
    ''' definition gives False in Normal mode and True in any other mode. VB And/Or evaluate every
    ''' operand.
    ''' </summary>
    Public Function IsPdVisible(ByVal pd As calc.IPropDef) As Boolean
      Return (pd.p_Flags And calc.EPropDefFlags.Hidden) = 0 _
      And Me.IsPdBound(pd) _
       And ((pd.p_Flags And calc.EPropDefFlags.UserHiddenFromview) = 0 _
           Or Not m_EditMode = UI_General.EEditMode.Normal)
    End Function

    ''' <summary>
    ''' Reconciles the columns with the row type. It deletes invalid, hidden or duplicate columns,
    ''' renames clashing calc columns, adds missing bound columns and the self-bound column,
    ''' refreshes changed formats, then updates rider sub-grids and the base grid.
    ''' </summary>
    Friend Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult


      UpdateDesign_try = ETryOpenResult.OK
      ' An invalid grid sets Invallid but carries on. The column pass and deletions still run,
      ' while every later step gated on OK is skipped.
      If Not Me.p_bIsVallid Then UpdateDesign_try = ETryOpenResult.Invallid
      Dim SelectedCol As CColumn_Element
      Dim zSelectedPidColumns As Collection = New Collection
      Dim zSelectedCols As Collection
      ' Column selection is remembered by permanent id only when no rows are selected, and is
      ' restored after the columns are rebuilt.
      If Me.GetSelectedRows.Count = 0 Then
        zSelectedCols = Me.GetSelectedCols
        For Each SelectedCol In zSelectedCols
          zSelectedPidColumns.Add(SelectedCol.p_sidPermanent)
        Next SelectedCol
      End If

      If Not Me.p_bIsVallid Then UpdateDesign_try = ETryOpenResult.Invallid

      ' Display updates stay suspended until the matching ResumeDisplayUpdates at the end, which
      ' every path reaches.
      Dim bc As Integer = SuspendDisplayUpdates()
      Dim bRefreshComboboxes As Boolean = False
      Dim bDoUpdateTermBinding As Boolean = False

      Dim zColsToBeDeleted As Collection = New Collection
      Dim zColsToBeReplaced As Collection = New Collection
      Dim bRowContextIsSubjectRow As Boolean = False
      ' Without a valid row type, the else branch deletes every column.
      If Not m_etSetAsRowType Is Nothing Then
        bRowContextIsSubjectRow = m_etSetAsRowType.p_bIsVallid
      End If

      ' Maps property name to the first kept bound or self-bound column. It finds later duplicates
      ' and stops default columns being added for names already shown.
      Dim colsBoundFro_moved As Hashtable = New Hashtable
      If bRowContextIsSubjectRow Then
        Dim cpd As Collection = Me.m_etSetAsRowType.p_zPropDefs
        Dim cpdDynamicCalc As Collection = Me.m_etSetAsRowType.p_zPropDefs_Data_Calc
        Dim Changed_replace As Boolean
        Dim col As CColumn_Element
        Dim dtColAtCreation As calc.CDataType
        Dim fmtOld As CFormatter
        Dim tagOld As CViewItem_Column_EV
        Dim pdBound_moved As calc.IPropDef
        For Each col In p_zColumns
          tagOld = col.p_ViewItem_EV
          Changed_replace = False
          If tagOld.p_bIsVallid Then
            fmtOld = tagOld.GetFormatter
            dtColAtCreation = tagOld.p_dtItemValue
            ' A valid item whose format, header marker or creation data type has drifted is
            ' handled in one of two ways. An unbound column is queued for ResetTypeAndFormat. A
            ' hard-bound column is deleted, and its index, apparent width and minimized state are
            ' recorded so the re-created column lands back in place.
            If Not col.p_formatter.IsSameFormat(fmtOld) _
            Or Not GetColumnHeaderText(col.m_ind) = tagOld.p_sMarker _
            Or Not col.m_dtAtCreation.IsExactlyTheSameAs(dtColAtCreation) Then
              If tagOld.p_pdHardBound Is Nothing Then
                zColsToBeReplaced.Add(col)
              Else
                Changed_replace = True
                AddExpectedBoundColumn(tagOld.p_pdHardBound.p_id, col.m_ind, col.p_iWidth(CColumn.EWidthType.Aparrant), col.p_bIsMinized)
              End If
            End If
          Else
            ' A column whose view item is no longer valid is deleted.
            Changed_replace = True
          End If
          If Not Changed_replace Then
            Dim bSelfbound As Boolean = False
            bSelfbound = False
            pdBound_moved = col.p_ViewItem_EV.p_pdHardBound
            If Not pdBound_moved Is Nothing Then
              ' A hard-bound column whose definition is no longer visible is deleted. A visible
              ' one counts as bound for the duplicate check.
              If Not IsPdVisible(pdBound_moved) Then   ' Will delete hidden
                Changed_replace = True
                Changed = EChanged.Yes
              Else
                bSelfbound = True
              End If
            Else
              If col.p_ViewItem_EV.p_bIsSelfBound Then
                bSelfbound = True
              Else   ' Elese must be dynamic calc
                ' Remaining columns are dynamic calc columns. Their name must not clash with a
                ' property definition or another calc column.
                Dim sName As String = col.p_sPropertyName
                    Dim sMarker As String = col.p_sPropertyMarker, sMarkerName As String
                    sMarkerName = sMarker
                    ' Each pass appends the SplitTrailingPositiveInt result plus one to the marker
                    ' and derives the name through MarkerToName, repeating until the name is
                    ' accepted.
                    While Not IsNameOkforCalcCol(sName, cpd, col)
                        Dim iExt As Integer = CField.SplitTrailingPositiveInt(sMarkerName)
                        sMarker = sMarkerName & (iExt + 1).ToString
                        sMarkerName = sMarker
                        sName = MarkerToName(sMarker)
                        Changed = EChanged.Yes
                    End While
                    ' The comparison ignores case. If the marker changed, the column label and
                    ' marker are updated, and so is a term view item's own marker.
                    If Not sMarker.ToLower = col.p_sPropertyMarker.ToLower Then
                        SetColumnLabel_Ignores(col.m_ind, sName)
                        SetColumnMarker(col.m_ind, sMarker)

                        Changed = EChanged.Yes
                        If IsType(tagOld, GetType(CViewItem_Column_EV_term)) Then
                            DirectCast(tagOld, UI_Table.CViewItem_Column_EV_term).m_sMarker = sMarker

                        Else
                            gStop()
                        End If

                    End If
                End If
                End If
                ' A second bound or self-bound column with a name already recorded is deleted, so
                ' the first in column order survives.
                If Not Changed_replace And bSelfbound Then
                    If colsBoundFro_moved.Contains(col.p_sPropertyName) Then
                        Changed_replace = True
                    Else
                        colsBoundFro_moved.Add(col.p_sPropertyName, col)
                    End If
                End If
            End If
                If Changed_replace Then
                    Changed = EChanged.Yes
                    zColsToBeDeleted.Add(col)
                End If
        Next col
      Else
        Dim col As CColumn_Element
        For Each col In p_zColumns
          zColsToBeDeleted.Add(col)
          Changed = EChanged.Yes
        Next col
      End If

      Dim colToBeDeleted As CColumn_Element
      ' Deletions happen after the loop, so p_zColumns is not changed while it is being
      ' enumerated.
      For Each colToBeDeleted In zColsToBeDeleted
        Me.DeleteColumn(colToBeDeleted.p_sidPermanent)
      Next
      zColsToBeDeleted = New Collection

      ' When the data design version moves, row names and colors are reset and the display is
      ' flagged for refresh. The new version is stored so this happens once per change.
      If m_iDataDesignVersion <> m_store.p_dd.p_iVersion Then
        bRefreshComboboxes = True
        Me.ResetRowNames()
        Me.ResetColors()
        m_iDataDesignVersion = m_store.p_dd.p_iVersion
      End If

      If UpdateDesign_try = ETryOpenResult.OK And Not Me.m_etSetAsRowType Is Nothing Then
        Dim zColumnsToBeAdded As Collection = New Collection
        ' Every visible definition with no surviving column gets a default view item.
        For Each pd As calc.IPropDef In m_etSetAsRowType.p_zPropDefs_Data_Calc_id
          If Not colsBoundFro_moved.ContainsKey(pd.p_sName) And Me.IsPdVisible(pd) Then
            Dim cvi As CViewItem_Column_EV = Me.MakeDefualtViewItem(pd)
            If Not cvi Is Nothing Then
              zColumnsToBeAdded.Add(cvi)
              Changed = EChanged.Yes
            End If
          End If
        Next pd
        If UpdateDesign_try = ETryOpenResult.OK Then
          ' The self-bound column is added only if no kept column already carries the row type's
          ' name.
          If Not colsBoundFro_moved.ContainsKey(Me.m_etSetAsRowType.p_sName) Then
            Dim cviSelfBound As CViewItem_Column_EV_Bound_Self
            cviSelfBound = CView_Grid_Element.GetDefaultEV_Bound_Self(m_store, m_etSetAsRowType, 0, Me.GetNextPropertyDefId)
            If Not cviSelfBound Is Nothing Then
              zColumnsToBeAdded.Add(cviSelfBound)
              Changed = EChanged.Yes
            End If
          End If
        End If
        If UpdateDesign_try = ETryOpenResult.OK And zColumnsToBeAdded.Count > 0 Then

          For Each cvi As CViewItem_Column_EV In zColumnsToBeAdded
            Changed = EChanged.Yes
            Dim Col As CColumn = Nothing
            ' Without an expectation the column goes in with index -2. With one, it is inserted at
            ' the recorded index and its width restored. On failure, a column that was created is
            ' deleted and no further columns are added.
            Dim iColumnIndex As Integer = -2
            Dim be As CBoundExpectaion = Nothing
            If Not cvi.p_pdBound Is Nothing Then
              be = GetFirstBoundExpectaionIfAny(cvi.p_pdBound)
              If Not be Is Nothing Then
                iColumnIndex = be.m_indexAt
              End If
            End If
            UpdateDesign_try = Me.AddCollumnAndUpdateIt_try(cvi, iColumnIndex, Col, ua)
            If Not Col Is Nothing And UpdateDesign_try = ETryOpenResult.OK And Not be Is Nothing Then
              SetColumnWidth(Col.m_ind, be.m_iWidth, CDataGrid.EGrid.Grid)
            End If
            If UpdateDesign_try <> ETryOpenResult.OK Then
              If Col Is Nothing Then
                Exit For
              Else
                Me.DeleteColumn(Col.m_ind)
                Exit For
              End If
            End If
          Next
        End If

        If UpdateDesign_try = ETryOpenResult.OK Then
          ' Queued columns have their type and format reset, then every row refreshes its
          ' formatter for that column.
          For Each col As CColumn_Element In zColsToBeReplaced
            col.ResetTypeAndFormat()
            For Each row As CRow In p_Rows
              row.UpdateFormatter(col.m_ind)
              Changed = EChanged.Yes
            Next row
          Next col
        End If
      End If

      If UpdateDesign_try = ETryOpenResult.OK And bRefreshComboboxes Then
        Me.SignalDisplayNeedsUpdating()
      End If

      If UpdateDesign_try = ETryOpenResult.OK Then
        Dim zRowsToBeRemoved As Collection = New Collection
        ' Riders whose column id is no longer valid are removed. The others update their own
        ' design recursively. An Invallid rider is removed and the result reset to OK, while any
        ' other failure stops the loop and is returned. Removals are deferred until after the
        ' loop.
        For Each cr As CRow_Element In Me.p_zCarrierRows
          If Me.IsVallidPermanentColumnId(cr.p_rider.m_sidColumn) Then
            UpdateDesign_try = cr.p_egRider.UpdateDesign_try(ua, Changed)
            Select Case UpdateDesign_try
              Case ETryOpenResult.Invallid
                zRowsToBeRemoved.Add(cr)
                UpdateDesign_try = ETryOpenResult.OK
              Case ETryOpenResult.OK
              Case ETryOpenResult.NoReadableSession, ETryOpenResult.GeneralFailure, ETryOpenResult.Disconnected
                Exit For
              Case Else
                Exit For
            End Select
          Else
            zRowsToBeRemoved.Add(cr)
          End If
        Next
        Dim rowToBeRemoved As CRow_Element
        For Each rowToBeRemoved In zRowsToBeRemoved
          Me.RemoveRider(rowToBeRemoved.p_index)
        Next
      End If

      ' Selection is restored and expectations are cleared only on success, so after a failure the
      ' expectations are still there for the next attempt.
      If UpdateDesign_try = ETryOpenResult.OK Then
        If zSelectedPidColumns.Count > 0 Then
          Me.SetSelectedCols(zSelectedPidColumns)
        End If
        Me.ClearBoundExpectations()
      End If


      ' The base grid's design update runs last and only if everything before succeeded.
      If UpdateDesign_try = ETryOpenResult.OK Then UpdateDesign_try = MyBase.UpdateDesign_try(ua, Changed)

      ' Help panels, button states and the display are refreshed whatever the result, and the
      ' suspension taken at the start is released.
      Me.ReviewHelpPanels()
      Me.ReviewButtonEnabling()
      Me.EnsureDisplayUptodate()
      Me.ResumeDisplayUpdates(bc, EResumeAtZeroPolicy.IfMissed)

    End Function

  End Class
End Namespace
