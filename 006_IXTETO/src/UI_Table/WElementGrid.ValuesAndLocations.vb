' Keeps a table grid's rows, columns and help panels in step with an element store, and puts rows
' back where they used to be when their elements return. UpdateValues_try decides from the stored
' bind and recalc cycle ids which work is due and passes it to UpdateValues_Do_try. That method
' refreshes changed rows, sends vacated rows to group removal, refreshes flagged columns, drops
' failing carrier rows and then applies a pending selection. Row positions are saved in
' m_zLocated_Eiids, keyed by local instance key, when a row is about to be deleted or an element
' is created. AddElementGroupWithPositionalRecovery_try reads those records to order rows as they
' are added back. Display and selection updates are suspended around this work, and each
' suspension id is handed back to the matching resume call.
Option Explicit On
Option Strict On

Imports IXTETO.Datagrid
Imports IXTETO.UI_IntegralDd
Imports IXTETO.UI_General
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Macro
Imports IXTETO.UI_NodeTree
Imports IXTETO.calc
Imports IXTETO.GenericUI

Namespace UI_Table
    Partial Friend Class WElementGrid
        Inherits WEGrid
        Implements IKeyboard

        ''' <summary>
        ''' Does the bind and recalc work that UpdateValues_try has chosen in Update. It returns the
        ''' running result, which later steps may overwrite, so the value returned is the outcome of
        ''' the last step that ran.
        ''' </summary>
        Public Overridable Function UpdateValues_Do_try(ua As CUpdateArgs, Update As EUpdate) As ETryOpenResult
            Dim tryUpdate As ETryOpenResult = ETryOpenResult.OK
            Dim bChangedSomething As Boolean = False
            ' This id is passed to ResumeDisplayUpdates further down. The method has no early
            ' Return, so every path reaches that resume.
            Dim iDispSuspense As Integer = SuspendDisplayUpdates()

            Dim bBoundColumnUpdated As Boolean = False
            If tryUpdate = ETryOpenResult.OK Then
                ' IfValueDifferent makes each row re-render only the cells whose bound values have
                ' changed.
                Dim cupItemBound As CColUpdatePattern = MakeUpdatePattern(ua, Update, ERenderDataUpdatePolicy.IfValueDifferent)
                Dim rowtc As CRow_Element
                Dim eiid As CEIID
                ' Keyed by element description. Hashtable.Add throws on a repeated key, so two
                ' vacant changed rows must not share a description.
                Dim dicEiidDescriptionsOfNewVacancies As New Hashtable
                For Each rowtc In m_zChangedRows
                    If rowtc.p_bIsValid Then
                        eiid = rowtc.p_eiidIndex
                        ' A row whose element is no longer occupied is not updated here. It is
                        ' collected so that all such rows can be removed as one group after the
                        ' loop.
                        If Not eiid.p_bIsOccupied Then
                            dicEiidDescriptionsOfNewVacancies.Add(rowtc.p_eiidIndex.p_sDescription, rowtc.p_eiidIndex)
                        Else
                            ' Only NoReadableSession and Disconnected stop the loop. Any other
                            ' result from the row update is ignored, and the row's name and icon
                            ' are still reset.
                            Select Case rowtc.Update_try(ua, cupItemBound, ERenderDataUpdatePolicy.IfValueDifferent)
                                Case ETryOpenResult.NoReadableSession : tryUpdate = ETryOpenResult.NoReadableSession
                                Case ETryOpenResult.Disconnected : tryUpdate = ETryOpenResult.Disconnected
                            End Select
                            If tryUpdate <> ETryOpenResult.OK Then Exit For
                            rowtc.ResetName()
                            rowtc.ResetIcon()
                        End If
                        bBoundColumnUpdated = True
                    End If
                Next


                ' Group removal runs only if every occupied row updated without a session failure.
                If tryUpdate = ETryOpenResult.OK And dicEiidDescriptionsOfNewVacancies.Count > 0 Then
                    RemoveElementGroupd_WithPositiontRecovery(dicEiidDescriptionsOfNewVacancies)
                End If
            End If
            ' Changed rows are cleared only on success. After a failed pass they stay queued and
            ' are retried on the next call.
            If tryUpdate = ETryOpenResult.OK Then m_zChangedRows = New Collection
            ' Columns flagged for update follow the same rule: m_zColsInNeedOfUpdate is cleared
            ' only when UpdateItems_try returns OK. Its result replaces the running result.
            If m_zColsInNeedOfUpdate IsNot Nothing Then
                Dim cupItemVals As New CColUpdatePattern(m_zColsInNeedOfUpdate)
                tryUpdate = UpdateItems_try(ua, cupItemVals)
                If tryUpdate = ETryOpenResult.OK Then m_zColsInNeedOfUpdate = Nothing
            End If

            ' A recalculation pass runs only when Calc was requested and the cycle still needs a
            ' recalc against m_idcycleLastRecalc. The non-short-circuit And evaluates
            ' RequiresRecalc in every case.
            If ua.RequiresRecalc(m_idcycleLastRecalc) And CBool(Update And EUpdate.Calc) Then tryUpdate = Update_try(ua, EUpdate.Calc)
            If tryUpdate = ETryOpenResult.OK And bChangedSomething Then SignalDisplayNeedsUpdating()


            'Remove wounded carrier rows
            If tryUpdate = ETryOpenResult.OK Then
                ' Each carrier row holds a rider grid. Rows to drop are gathered first and removed
                ' in a second loop, after the pass over p_zCarrierRows has finished.
                Dim zcrToBeRemoved As New Collection
                Dim crToBeRemoved As CRow_Element

                Dim rowt As CRow_Element
                For Each rowt In p_zCarrierRows
                    ' A rider whose column permanent id no longer resolves to a column is removed
                    ' without being updated.
                    If IsVallidPermanentColumnId(rowt.p_rider.m_sidColumn) Then
                        tryUpdate = rowt.p_egRider.UpdateValues_try(ua)
                        Select Case tryUpdate
                            Case ETryOpenResult.OK
                                'Nop
                            Case ETryOpenResult.Invallid
                                zcrToBeRemoved.Add(rowt)
                                ' Invallid counts as handled. Resetting to OK lets the remaining
                                ' carriers update and keeps the later steps running.
                                tryUpdate = ETryOpenResult.OK
                            ' Any other result ends the loop and becomes the running result. The
                            ' carriers collected so far are still removed by the loop below.
                            Case ETryOpenResult.NoReadableSession, ETryOpenResult.GeneralFailure, ETryOpenResult.Disconnected
                                Exit For
                            Case Else
                                Exit For
                        End Select
                    Else
                        zcrToBeRemoved.Add(rowt)
                    End If
                Next
                For Each crToBeRemoved In zcrToBeRemoved
                    RemoveRider(crToBeRemoved.p_index)
                Next
            End If

            ' Pending display work is flushed before the suspension taken at the start is
            ' released.
            EnsureDisplayUptodate()
            ResumeDisplayUpdates(iDispSuspense, EResumeAtZeroPolicy.IfMissed)

            ' A final Update_try with the default update parts runs after display updates resume,
            ' and only if everything before succeeded.
            If tryUpdate = ETryOpenResult.OK Then tryUpdate = Update_try(ua)
            ' The pending selection comes from
            ' EventHandler_Action_PostInitialElementCreation_PreSessionClosure. It is applied only
            ' if the element is still occupied and no edit is in progress. It is cleared either
            ' way, so it is tried at most once. After a failed pass it stays pending.
            If tryUpdate = ETryOpenResult.OK AndAlso Not m_eiddSelectAtNextUpdate Is Nothing Then
                If IsEiidOccupied(m_eiddSelectAtNextUpdate) And Not p_bIsEditInProgress Then
                    Dim iRow As Integer = SelectRowByEiid(m_eiddSelectAtNextUpdate, ERedoSelectedRowList.Yes)
                    If iRow >= 0 Then EnsureRowInView(iRow)
                End If
                m_eiddSelectAtNextUpdate = Nothing
            End If
            ' Cycle ids are recorded only on success. A failed pass therefore makes RequiresBind
            ' and RequiresRecalc ask for the same work on the next call.
            If tryUpdate = ETryOpenResult.OK Then
                If CBool(Update And EUpdate.Bind) Then m_idcycleLastBind = ua.m_idCycle
                If CBool(Update And EUpdate.Calc) Then m_idcycleLastRecalc = ua.m_idCycle
            End If
            ' Help panels and the selection summary are reviewed whatever the result was.
            ReviewHelpPanels()
            ReviewSelectionSummary()
            Return tryUpdate
        End Function

        ''' <summary>
        ''' Sets the data design version and the last bind and recalc cycle ids to -1. These are the
        ''' values UpdateValues_try compares against through RequiresBind and RequiresRecalc.
        ''' </summary>
        Friend Sub InvalidateUpdateCacheIds()
            m_iDataDesignVersion = -1
            m_idcycleLastBind = -1
            m_idcycleLastRecalc = -1
        End Sub

        ''' <summary>
        ''' A subclass that returns True forces both Bind and Calc in UpdateValues_try, whatever the
        ''' cycle ids say.
        ''' </summary>
        Friend Overridable ReadOnly Property p_bIsInNeedOfInitializing() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Entry point for an update pass. m_bUpdating guards against re-entry: a nested call skips
        ''' all the work and returns OK, but still reviews the panels and balances its display
        ''' suspension. If only bind is due, Update becomes Bind alone and only that reaches
        ''' UpdateValues_Do_try.
        ''' </summary>
        Public Function UpdateValues_try(ua As CUpdateArgs) As ETryOpenResult
            gAssert(Not m_bDisposed, "")

            Dim ID_DisplaySuspension As Integer
            Dim eReturn As ETryOpenResult = ETryOpenResult.OK


            ID_DisplaySuspension = SuspendDisplayUpdates()

            If Not m_bUpdating Then
                m_bUpdating = True
                ' With no valid row type, binding, filtering and sorting are skipped, but the
                ' pre-population check below still runs.
                If Not m_etSetAsRowType Is Nothing AndAlso m_etSetAsRowType.p_bIsVallid Then
                    Dim Update As EUpdate = EUpdate.None


                    If ua.RequiresBind(m_idcycleLastBind) Or p_bIsInNeedOfInitializing Then Update = Update Or EUpdate.Bind
                    If ua.RequiresRecalc(m_idcycleLastRecalc) Or p_bIsInNeedOfInitializing Then Update = Update Or EUpdate.Calc
                    If Update <> EUpdate.None And Not m_etSetAsRowType Is Nothing Then eReturn = UpdateValues_Do_try(ua, Update)
                    ' Filters are re-applied on an initial or refresh pass, or when
                    ' m_bNeedsFiltering is set. Sorts follow the same triggers.
                    If eReturn = ETryOpenResult.OK AndAlso (ua.p_bInitial Or m_bNeedsFiltering Or ua.p_bRefresh) Then
                        eReturn = ReaplyFilters_try(Nothing)
                    End If
                    If eReturn = ETryOpenResult.OK AndAlso (ua.p_bInitial Or m_bNeedsSorting Or ua.p_bRefresh) Then
                        ReaplySorts()
                    End If
                    ' ReaplySorts returns nothing, so the flags are cleared whenever the bind step
                    ' and filter step returned OK.
                    If eReturn = ETryOpenResult.OK Then
                        m_bNeedsFiltering = False
                        m_bNeedsSorting = False
                    End If
                End If
                If eReturn = ETryOpenResult.OK Then eReturn = EnsurePrePopulationFilterAndSort_try(ua)
                m_bUpdating = False
            End If
            ReviewSelectionSummary()
            ReviewHelpPanels()
            ResumeDisplayUpdates(ID_DisplaySuspension, EResumeAtZeroPolicy.IfMissed)
            Return eReturn

        End Function

        ''' <summary>
        ''' After the grid has been depopulated, filters and sorts are re-applied once.
        ''' m_bDepopulated is cleared only if filtering succeeds, so a failure is retried on the
        ''' next update.
        ''' </summary>
        Function EnsurePrePopulationFilterAndSort_try(ua As CUpdateArgs) As ETryOpenResult
            EnsurePrePopulationFilterAndSort_try = ETryOpenResult.OK
            If m_bDepopulated Then
                EnsurePrePopulationFilterAndSort_try = ReaplyFilters_try(ua)
                If EnsurePrePopulationFilterAndSort_try = ETryOpenResult.OK Then
                    ReaplySorts()
                    m_bDepopulated = False
                End If
            End If
        End Function

        ''' <summary>
        ''' A permanent id is valid only if GetColFromPermanentIdString finds a column for it.
        ''' </summary>
        Function IsVallidPermanentColumnId(sidCol As String) As Boolean
            Return GetColFromPermanentIdString(sidCol) IsNot Nothing
        End Function

        ''' <summary>
        ''' Records where a row stood: the element of the row above it (Nothing for the top row),
        ''' the local instance key of the row's own element, and the row index it is expected at.
        ''' </summary>
        Private Class COldLocation
            Public m_eiidRowAbove As CEIID
            Public m_likBenefactor As String
            Public m_iExpected_Row As Integer
        End Class


        ''' <summary>
        ''' Looks up the record by local instance key. il decides whether the record is removed (a
        ''' pop) or left in place (a peek). Returns Nothing when no record exists.
        ''' </summary>
        Private Function TryToPop_OldLocation(eiidSubject As CEIID, il As EIfLocated) As COldLocation
            TryToPop_OldLocation = Nothing
            If m_zLocated_Eiids.Contains(eiidSubject.p_sLocalInstKey) Then TryToPop_OldLocation = DirectCast(m_zLocated_Eiids.Item(eiidSubject.p_sLocalInstKey), COldLocation)
            If TryToPop_OldLocation IsNot Nothing AndAlso il = EIfLocated.RemoveFromList Then m_zLocated_Eiids.Remove(eiidSubject.p_sLocalInstKey)
        End Function
        ''' <summary>
        ''' Call this before a row is deleted. Only rows with a host element are recorded. For
        ''' example, deleting row 3 stores row 2's host element and expected row 3. Deleting row 0
        ''' stores Nothing as the neighbour.
        ''' </summary>
        Protected Sub RecordLocation_ForReturn(iRowSoonToBeDeleted As Integer)
            Dim rowAbove As CRow_Element = p_RowEllement(iRowSoonToBeDeleted)
            Dim eiidRow As CEIID = rowAbove.p_eiidRowHost
            Dim eiidRowAbove As CEIID = Nothing
            If eiidRow IsNot Nothing Then
                If iRowSoonToBeDeleted > 0 Then
                    rowAbove = p_RowEllement(iRowSoonToBeDeleted - 1)
                    eiidRowAbove = rowAbove.p_eiidRowHost
                End If
                AddExpectedLoccation(eiidRowAbove, iRowSoonToBeDeleted, eiidRow)
            End If
        End Sub
        ''' <summary>
        ''' Any earlier record for the same key is removed first. This way Collection.Add does not
        ''' throw on a duplicate key, and the latest location wins. eiidExpected must not be
        ''' Nothing.
        ''' </summary>
        Private Sub AddExpectedLoccation(eiidRowAbove As CEIID, iExpectedRow As Integer, eiidExpected As CEIID)
            Dim oldLocation As New COldLocation
            oldLocation.m_eiidRowAbove = eiidRowAbove
            oldLocation.m_likBenefactor = eiidExpected.p_sLocalInstKey
            oldLocation.m_iExpected_Row = iExpectedRow
            If m_zLocated_Eiids.Contains(oldLocation.m_likBenefactor) Then m_zLocated_Eiids.Remove(oldLocation.m_likBenefactor)
            m_zLocated_Eiids.Add(oldLocation, oldLocation.m_likBenefactor)
        End Sub

        ''' <summary>
        ''' Passed as the creation callback by CreateNewElement_Val. It depends on
        ''' m_eiidExpectedRowAbove having been prepared by SetExpectedRowAbove before the
        ''' transaction started.
        ''' </summary>
        Protected Sub EventHandler_Action_PostInitialElementCreation_PreSessionClosure(eiidNew As CEIID)
            ' This runs before the creation session closes, so the location is recorded before the
            ' new row can be re-added. The new element is then selected on the next update. The
            ' next element of the same paste is expected below this one, so the rows keep its order.
            AddExpectedLoccation(m_eiidExpectedRowAbove, m_iExpected_Row, eiidNew)
            m_eiidExpectedRowAbove = eiidNew
            m_eiddSelectAtNextUpdate = eiidNew
        End Sub

        ''' <summary>
        ''' Deletes the old column if it is still valid, then adds the new one at indexat with 0 as
        ''' the old property definition id. If the grid itself is not valid, it returns OK and does
        ''' nothing.
        ''' </summary>
        Friend Function ReplaceColumn_val(ce As CColumn_Element, indexat As Integer, vip As CViewItemProperties) As EOpenResult
            ReplaceColumn_val = EOpenResult.OK
            If p_bIsVallid() Then
                If ce.p_bIsVallid() Then DeleteColumn(ce.m_ind)
                ReplaceColumn_val = AddNewColumn_val(vip, indexat, 0)
            End If
        End Function

        ''' <summary>
        ''' Returns the element at iRowAt, which the store places the new element below, and sets
        ''' m_eiidExpectedRowAbove to the row above iRowAt. For example, iRowAt 0 returns row 0's
        ''' element with no expected neighbour. iRowAt -1 on five rows returns Nothing with row 4 as
        ''' the neighbour, and on an empty grid both are Nothing.
        ''' </summary>
        Protected Function SetExpectedRowAbove(iRowAt As Integer) As CElement
            m_eiidExpectedRowAbove = Nothing
            If iRowAt >= 0 Then
                SetExpectedRowAbove = p_RowEllement(iRowAt).p_eiidIndex.p_e
                If iRowAt > 0 Then
                    m_eiidExpectedRowAbove = p_RowEllement(iRowAt - 1).p_eiidIndex

                Else
                    m_eiidExpectedRowAbove = Nothing
                End If
            ElseIf p_iNumRows > 0 Then
                m_eiidExpectedRowAbove = p_RowEllement(p_iNumRows - 1).p_eiidIndex
            End If

        End Function

        ''' <summary>
        ''' The target field defaults to the grid's real host field, but only when both
        ''' p_fieldRealHost and p_fdReal exist. With no target, or no explicit element type, it
        ''' returns OK without creating anything. Otherwise the store adds the element in a
        ''' transaction and calls back to record its location.
        ''' </summary>
        Friend Function CreateNewElement_Val(iRowAt As Integer, cm As ECreationMode, Optional fTarget As CField = Nothing, Optional BackFields As CBackFields = Nothing) As EOpenResult
            CreateNewElement_Val = EOpenResult.OK
            If fTarget Is Nothing Then
                gAssert(Not p_fieldRealHost Is Nothing, "Can only create rows this way in a 'real' Table")
                If Not p_fieldRealHost Is Nothing And Not p_fdReal Is Nothing Then fTarget = p_fieldRealHost
            End If
            If Not fTarget Is Nothing Then
                Dim etOfNewElement As CElementType = fTarget.m_pd.p_etAparantRefType
                gAssert(Not etOfNewElement Is Nothing, "Can only create rows this way in a 'real' Table with an explicit type")
                If Not etOfNewElement Is Nothing Then
                    Dim eRowAbove As CElement = SetExpectedRowAbove(iRowAt)
                    Dim elFieldParent As CElement = fTarget.p_eParent
                    Dim sFieldName As String = fTarget.p_sName
                    CreateNewElement_Val = m_store.AddNewElementViaTransaction_Val(elFieldParent, fTarget.m_pd.m_fid, etOfNewElement, BackFields, eRowAbove, ESiblingRelativePosition.Below, cm, Nothing, FindForm(), AddressOf EventHandler_Action_PostInitialElementCreation_PreSessionClosure)
                End If
            End If


        End Function

        Friend ReadOnly Property m_dbs() As CDataBase
            Get
                Return m_store.m_dbs
            End Get
        End Property

        ''' <summary>
        ''' Uses the same test on m_etSetAsRowType that UpdateValues_try uses before binding.
        ''' </summary>
        Public ReadOnly Property p_bVallidContextType() As Boolean
            Get
                Return Not m_etSetAsRowType Is Nothing AndAlso m_etSetAsRowType.p_bIsVallid
            End Get
        End Property
        ''' <summary>
        ''' A subclass that returns True makes AddElementGroupWithPositionalRecovery_try skip
        ''' positional ordering and add rows in input order.
        ''' </summary>
        Public Overridable ReadOnly Property p_bNaturalOrder() As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Pairs an element that is about to be added with the element it should follow, taken from
        ''' its recorded location. Nothing means it has no preferred predecessor.
        ''' </summary>
        Class CPaire
            Public m_eiid As CEIID
            Public m_eiidPreferdSeniour As CEIID
            Public Sub New(eiid As CEIID, eiidSen As CEIID)
                m_eiid = eiid
                m_eiidPreferdSeniour = eiidSen
            End Sub
            Public ReadOnly Property p_sLocalInstKey() As String
                Get
                    Return m_eiid.p_sLocalInstKey
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Adds rows for a group of elements, ordering them by recorded locations where it can. An
        ''' empty group or an invalid context type returns GeneralFailure. The first failing row add
        ''' stops the work and its result is returned.
        ''' </summary>
        Protected Function AddElementGroupWithPositionalRecovery_try(azeiidNew As CEiidIndex, ua As CUpdateArgs) As ETryOpenResult
            AddElementGroupWithPositionalRecovery_try = ETryOpenResult.OK
            If p_bVallidContextType And azeiidNew.Count > 0 Then
                Dim cupItemBound As CColUpdatePattern = MakeUpdatePattern(New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Bind, Nothing), EUpdate.Bind, ERenderDataUpdatePolicy.Allways)
                Dim ID_DisplayUpdateSuspension As Integer = SuspendDisplayUpdates()
                Dim ID_SelectionUpdateSuspension As Integer = SuspendSelectionUpdate()
                Dim eiidToBeAdded As CEIID
                ' With no recorded locations, more than 100 elements, or natural order, the
                ' ordering below is skipped and rows are added in the order of azeiidNew.
                If m_zLocated_Eiids.Count = 0 Or azeiidNew.Count > 100 Or p_bNaturalOrder Then
                    For Each eiidToBeAdded In azeiidNew
                        AddElementGroupWithPositionalRecovery_try = AddElemmentRow_try(eiidToBeAdded, New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Initial, Nothing), cupItemBound)
                        If AddElementGroupWithPositionalRecovery_try <> ETryOpenResult.OK Then Exit For
                    Next
                Else
                    Dim eiidWithKnownParentLoc As New Collection
                    Dim eiidWithNoNativeParentLoc As New Collection


                    Dim pair As CPaire


                    For Each eiidToBeAdded In azeiidNew
                        ' Elements that already have a row are skipped.
                        If GetRow_FromEiid(eiidToBeAdded) Is Nothing Then
                            gAssert(eiidToBeAdded.p_bIsOccupied, "")
                            ' LeaveInList keeps the record, so it can serve again if the element
                            ' is removed and re-added later.
                            Dim oldLocation As COldLocation = TryToPop_OldLocation(eiidToBeAdded, EIfLocated.LeaveInList)
                            Dim newPair As CPaire
                            If oldLocation IsNot Nothing Then
                                newPair = New CPaire(eiidToBeAdded, oldLocation.m_eiidRowAbove)
                                ' A record whose neighbour is Nothing means the row was at the
                                ' top, so it goes straight into the ordered list. Any other
                                ' record, or no record at all, waits to be placed.
                                If oldLocation.m_eiidRowAbove Is Nothing Then
                                    eiidWithKnownParentLoc.Add(newPair, newPair.p_sLocalInstKey)
                                Else
                                    eiidWithNoNativeParentLoc.Add(newPair, newPair.p_sLocalInstKey)
                                End If
                            Else
                                newPair = New CPaire(eiidToBeAdded, Nothing)
                                eiidWithNoNativeParentLoc.Add(newPair, newPair.p_sLocalInstKey)
                            End If
                        End If
                    Next

                    ' Each pass over the waiting pairs works as follows. While
                    ' bEmploySeniourPolicy is set, the first pair is appended unconditionally and
                    ' the flag clears. Later pairs go after their preferred predecessor if it is
                    ' already ordered, or before an ordered pair that names them as its
                    ' predecessor. Example: A (predecessor outside the group) and B (predecessor
                    ' A) become A, then B after A.
                    Dim bEmploySeniourPolicy As Boolean = True
                    Dim bSecondChanceMissingparentFound As Boolean = False
                    Do While eiidWithNoNativeParentLoc.Count > 0
                        bSecondChanceMissingparentFound = False
                        For Each pair In eiidWithNoNativeParentLoc
                            If bEmploySeniourPolicy Then
                                eiidWithNoNativeParentLoc.Remove(pair.p_sLocalInstKey)
                                eiidWithKnownParentLoc.Add(pair, pair.p_sLocalInstKey)
                                bEmploySeniourPolicy = False
                            Else
                                Dim bAdded As Boolean = False
                                If pair.m_eiidPreferdSeniour IsNot Nothing AndAlso eiidWithKnownParentLoc.Contains(pair.m_eiidPreferdSeniour.p_sLocalInstKey) Then
                                    eiidWithKnownParentLoc.Add(pair, pair.p_sLocalInstKey, , pair.m_eiidPreferdSeniour.p_sLocalInstKey)
                                    bAdded = True
                                End If
                                If bAdded Then
                                    eiidWithNoNativeParentLoc.Remove(pair.p_sLocalInstKey)
                                    bSecondChanceMissingparentFound = True
                                Else
                                    Dim pairOther As CPaire
                                    For Each pairOther In eiidWithKnownParentLoc
                                        If pairOther.m_eiidPreferdSeniour Is pair.m_eiid Then
                                            eiidWithKnownParentLoc.Add(pair, pair.p_sLocalInstKey, pairOther.p_sLocalInstKey)
                                            eiidWithNoNativeParentLoc.Remove(pair.p_sLocalInstKey)
                                            bAdded = True
                                            bSecondChanceMissingparentFound = True
                                            Exit For
                                        End If
                                        If bAdded Then Exit For
                                    Next
                                End If
                            End If
                        Next
                        ' If a pass places nothing by neighbour, the next pass again forces its
                        ' first pair in. Every pass therefore removes at least one pair, so the
                        ' loop ends.
                        If Not bSecondChanceMissingparentFound Then bEmploySeniourPolicy = True

                    Loop
                    For Each pair In eiidWithKnownParentLoc
                        ' Rows are added in the final ordered sequence with Calculate and Initial
                        ' flags.
                        AddElementGroupWithPositionalRecovery_try = AddElemmentRow_try(pair.m_eiid, New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Calculate Or EUpdateFlags.Initial, Nothing), cupItemBound)
                        If AddElementGroupWithPositionalRecovery_try <> ETryOpenResult.OK Then Exit For
                    Next
                End If
                ' One recalculation of the grid follows all additions, when ua carries a positive
                ' cycle and the store's recalc policy includes Calculate.
                If AddElementGroupWithPositionalRecovery_try = ETryOpenResult.OK And ua.m_idCycle > 0 AndAlso CBool(m_store.p_UpdateFlagsRecalc_PolicyAndSuspension And EUpdateFlags.Calculate) Then
                    AddElementGroupWithPositionalRecovery_try = Update_try(New CUpdateArgs(ua.m_idCycle, EUpdateFlags.Calculate, Nothing), EUpdate.Calc)
                End If

                ' The suspensions are released in the reverse order of taking them.
                ResumeSelectionUpdate(ID_SelectionUpdateSuspension, EResumeAtZeroPolicy.IfMissed)
                ResumeDisplayUpdates(ID_DisplayUpdateSuspension, EResumeAtZeroPolicy.IfMissed)
            Else
                AddElementGroupWithPositionalRecovery_try = ETryOpenResult.GeneralFailure
            End If

        End Function


        Public Sub ResetRowNames()
            Dim rowt As CRow_Element
            For Each rowt In p_Rows
                rowt.ResetName()
            Next
        End Sub

        ''' <summary>
        ''' Returns the first column whose bound property definition is the same object as pd, or
        ''' Nothing if there is none.
        ''' </summary>
        Public Overloads ReadOnly Property p_Col(pd As IPropDef) As CColumn_Element
            Get
                Dim ce, ceReturn As CColumn_Element
                For Each ce In p_zColumns
                    If ce.p_pdBound Is pd Then
                        ceReturn = ce
                        Exit For
                    End If
                Next
                If ceReturn Is Nothing Then
                    Return Nothing
                Else
                    Return ceReturn
                End If
            End Get
        End Property


        ''' <summary>
        ''' Existing selections are cleared first. If no column is bound to fd, the grid ends with
        ''' nothing selected.
        ''' </summary>
        Sub SelectHardBoundColumn(fd As CFieldDef)
            ClearSelections()
            Dim cdg As CColumn = p_Col(fd)
            If cdg IsNot Nothing Then
                SetSelectedCol(cdg.p_sidPermanent)
            End If
        End Sub

        Protected Overrides Sub OnBackColorChanged(e As System.EventArgs)
            MyBase.OnBackColorChanged(e)
            ' Keeps the inner grid panel's background the same as the control's.
            c_pnlGrid.BackColor = BackColor
        End Sub

        ''' <summary>
        ''' Only in Screen display style and with a row type: cells take the type's bright
        ''' background, and the furniture takes that colour passed through Darken with 0.95.
        ''' </summary>
        Private Sub ResetColors()
            If p_DisplayStyle = EDisplayStyle.Screen AndAlso Not m_etSetAsRowType Is Nothing Then
                p_colorFurniature = Darken(m_etSetAsRowType.p_colorBackBright, 0.95)
                p_colorCells = m_etSetAsRowType.p_colorBackBright
            End If
        End Sub

        Friend Sub SetAddButtonDimnes(bDim As Boolean)
            SetGridFloaterButtonDimnes(bDim)
        End Sub

        Protected Sub SetupAddRowButton()
            EnsureAddNewBtnText()
            EnsureBtnAddNewRowWinName()
        End Sub
        ''' <summary>
        ''' A valid context type gives "Add " plus its name, so a type named Task gives "Add Task".
        ''' Otherwise the text is "Add Row".
        ''' </summary>
        Public Overridable Function GetAddNewBtnText() As String
            Dim bAllItems As Boolean = False
            If p_etContexxt IsNot Nothing AndAlso p_etContexxt.p_bIsVallid Then
                Return "Add " & p_etContexxt.p_sName
            End If
            Return "Add Row"
        End Function
        Public Sub EnsureAddNewBtnText()
            EnsureNewRowBtnText(GetAddNewBtnText())
        End Sub


        Protected Sub ClearAddRowButton()
            ClearRowButton()
        End Sub
        Overrides Sub Event_CmdEnablingReview_Requested()
            ReviewCommandEnabling()
        End Sub

        Protected Overridable Sub SetupHints()
        End Sub

        ''' <summary>
        ''' The command manager gets the key first. Returning True marks the key as handled, so the
        ''' base class never sees it.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            If Not m_CmdManager_Reposatory Is Nothing AndAlso m_CmdManager_Reposatory.ProcessCmdKeys(keyData) Then
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        ''' <summary>
        ''' Returns Nothing when no rows are selected. Otherwise it builds one descriptor per
        ''' selected row, in selection order, tagged with the store's database id.
        ''' </summary>
        Private Function MakeEdlFromSelectedRows() As CEiidDescriptorList
            Dim zSelectedRows As Collection = GetSelectedRows()
            Dim rowt As CRow_Element
            If zSelectedRows.Count > 0 Then
                MakeEdlFromSelectedRows = New CEiidDescriptorList(zSelectedRows.Count, m_store.m_sDataBaseID)
                Dim i As Integer = 0
                For Each rowt In zSelectedRows
                    MakeEdlFromSelectedRows.m_aEiidDescriptors(i) = New CEiidDescriptor(rowt.p_eiidRowHost)
                    i = i + 1
                Next
            End If

        End Function
        ''' <summary>
        ''' While recording, the drag start is logged as a macro act. During playback the list is
        ''' handed to the macro manager instead of starting a real drag. Otherwise a WinForms link
        ''' drag starts under the "EiidDescriptor" format.
        ''' </summary>
        Protected Overrides Sub Event_SelectedRowDragOportunity(iRow As Integer)
            Dim edl As CEiidDescriptorList = MakeEdlFromSelectedRows()
            If edl IsNot Nothing Then
                If g_MacroManager.p_mode = CMacroManager.EMode.Recording Then
                    g_MacroManager.AddActorAct(p_sWinName, "StartDrag", True, New CActArg_EiidDescriptorList(edl))
                End If

                If g_MacroManager.p_mode = CMacroManager.EMode.Playback Then
                    g_MacroManager.SetDraggedEDL(edl)
                Else
                    Dim DataObj As New DataObject
                    DataObj.SetData("EiidDescriptor", False, edl)
                    DoDragDrop(DataObj, DragDropEffects.Link)
                End If

            End If
        End Sub

        Public Sub Cmd_SelectAllRows()
            SelectAllRows()
        End Sub

        Public Overrides ReadOnly Property p_env() As IEnv
            Get
                Return m_env
            End Get
        End Property

        Enum EColCharacter
            Bound
            View
        End Enum

        ''' <summary>
        ''' Only FieldDef property types count as bound columns. Every other type is a view column.
        ''' </summary>
        Public Shared Function CharacterizePropertyType(pt As EPropertyType) As EColCharacter
            Select Case pt
                Case EPropertyType.FieldDef
                    Return EColCharacter.Bound
                Case Else
                    Return EColCharacter.View
            End Select
        End Function

        ''' <summary>
        ''' The store must first grant a system update; if it refuses, that result is returned
        ''' unchanged. A view column is deleted and then added again at the same index, while bound
        ''' changes are written to the data dictionary. A forced recalculating store update follows
        ''' only when a column was added again.
        ''' </summary>
        Public Function UserEditProperties_val(ev As CViewItem_Column_EV, ceParent As CColumn_Element, SubstiutionHandler As mod_IntegralDD.PrepareForFieldSubstitution) As EOpenResult
            Dim edum As EErrorDisplayedToUser = EErrorDisplayedToUser.No
            UserEditProperties_val = EOpenResult.OK
            UserEditProperties_val = m_store.RequestSystemUpdate_val
            If UserEditProperties_val = EOpenResult.OK Then
                If p_bIsVallid() And ev.p_bIsVallid Then
                    Dim iIndex As Integer = ceParent.m_ind
                    Dim vip As CViewItemProperties = ev.GetVip(m_env, ceParent, SubstiutionHandler)
                    If vip IsNot Nothing Then
                        Dim iDispSusp As Integer = SuspendDisplayUpdates()
                        Dim colcharIni As EColCharacter = CharacterizePropertyType(ev.p_PropertyType)
                        Dim propDlg As New WGenericDlg_EPContainer_ViewItem(m_store, m_env, vip, "ColumnEdit", WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Edit)
                        ' This character is taken before the dialog runs and compared with the one
                        ' taken after. If the dialog changed the column's character, nothing is
                        ' applied here.
                        Dim colcharEnd As EColCharacter = CharacterizePropertyType(vip.p_PropertyType)
                        If propDlg.GetResult(Nothing) = EGenericDlgResult.OK Then
                            OnSavableViewChange()
                            Dim colcharNew As EColCharacter = CharacterizePropertyType(vip.p_PropertyType)

                            If colcharEnd = colcharNew Then 'Else Update nust come from Replace Columns
                                Dim bColumnChangeHasGrownAndSoScreamsForUpdate As Boolean = False
                                If colcharIni = EColCharacter.View Then DeleteColumn(ceParent.m_ind)
                                If colcharIni = EColCharacter.Bound Or colcharNew = EColCharacter.Bound Then UserEditProperties_val = vip.ApplyFieldDefPropertyChangesToDataDictionary_Val(edum)
                                ClearBoundExpectations()
                                If UserEditProperties_val = EOpenResult.OK And colcharNew = EColCharacter.View Then
                                    ' AddNewColumn_val receives 0 for a column that was bound, or
                                    ' the old property definition id for a view column.
                                    Dim idpdOld As Integer = 0 'Signifying bound
                                    If colcharIni = EColCharacter.View Then idpdOld = ev.p_idPropDef
                                    UserEditProperties_val = ceParent.m_egParent.AddNewColumn_val(vip, iIndex, idpdOld)
                                    bColumnChangeHasGrownAndSoScreamsForUpdate = True
                                End If
                                If UserEditProperties_val = EOpenResult.OK And bColumnChangeHasGrownAndSoScreamsForUpdate Then m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
                            End If
                        End If
                        ResumeDisplayUpdates(iDispSusp, EResumeAtZeroPolicy.IfMissed)
                    End If
                Else
                    ' Reached when the grid or the view item is no longer valid. The message is
                    ' shown unless an error was already displayed, and GeneralFailure is returned.
                    If edum = EErrorDisplayedToUser.No Then MyMsgBox("The data base may have been altered on another machine!", MsgBoxStyle.OkOnly, "Can not edit column properties.", Nothing)
                    UserEditProperties_val = EOpenResult.GeneralFailure
                End If
            End If
        End Function


        Protected Overrides Sub OnDoubleClick(e As System.EventArgs)
            MyBase.OnDoubleClick(e)
            Dim s As String = "None"
            If Not p_etSetAsRow Is Nothing Then s = p_etSetAsRow.p_sName
        End Sub

        Protected Overrides Sub OnSortChanged(e As CEventArgs_ColEvents)
            MyBase.OnSortChanged(e)
            ' A sort change is reported as a view change.
            Event_ViewChanged()
        End Sub
        Enum EHelpPanel
            None
            NoViewCols
            NoRows
            NoStrgCols
        End Enum
        ''' <summary>
        ''' Remembers which panel is shown, so EnsureHelpPanel replaces a panel only when the wanted
        ''' one differs.
        ''' </summary>
        Private m_HelpPanelSet As EHelpPanel = EHelpPanel.None

        Sub EnsureHelpPanel(HelpPanel As EHelpPanel)
            ' In tutorial mode nothing changes and m_HelpPanelSet keeps its old value, so the
            ' first call after tutorial mode ends applies the panel.
            If Not m_store.p_bTutorialMode AndAlso HelpPanel <> m_HelpPanelSet Then
                Select Case HelpPanel
                    Case EHelpPanel.NoViewCols
                        SetHelpPanel(New WContextHlpPnl_GridNoColumns)
                    Case EHelpPanel.NoRows
                        SetHelpPanel(New WContextHlpPnl_GridNoRows)
                    Case EHelpPanel.NoStrgCols
                        SetHelpPanel(New WContextHlpPnl_GridNoStrgCols)
                    Case EHelpPanel.None
                        SetHelpPanel(Nothing)
                End Select
                m_HelpPanelSet = HelpPanel
            End If
        End Sub
        ''' <summary>
        ''' Only a grid with no container gets a help panel; nested grids always get None. An empty
        ''' grid in a non-normal edit mode gets NoStrgCols, or NoViewCols for other weights,
        ''' depending on its columns. Otherwise an empty storage grid with a real host field gets
        ''' NoRows.
        ''' </summary>
        Public Sub ReviewHelpPanels()
            Dim HelpPanel As EHelpPanel = EHelpPanel.None
            If m_egContainer Is Nothing Then
                If m_EditMode <> EEditMode.Normal AndAlso p_iNumRows < 1 Then
                    If m_weight = EWeight.Storage Then
                        If CBool(m_EditMode And EEditMode.Storage) And Not m_bNonDefaultColumnAdded Then
                            HelpPanel = EHelpPanel.NoStrgCols
                        End If
                    Else
                        If CBool(m_EditMode And EEditMode.View) And p_iNumColumns(EIncludeMinimzed.Yes) = 0 Then
                            HelpPanel = EHelpPanel.NoViewCols
                        End If
                    End If
                End If
                If HelpPanel = EHelpPanel.None And p_iNumRows = 0 And Not p_fieldRealHost Is Nothing And m_weight = EWeight.Storage Then HelpPanel = EHelpPanel.NoRows
            End If
            EnsureHelpPanel(HelpPanel)
        End Sub
        ''' <summary>
        ''' The help button takes the running right offset. In Screen style the bottom margin
        ''' reserves the button font height plus 14, otherwise 0, and it is assigned only when it
        ''' changes.
        ''' </summary>
        Protected Overrides Sub DoPreRefactoring(ByRef iRight As Integer)
            MyBase.DoPreRefactoring(iRight)
            ReviewHelpButtonPositioning(iRight)
            Dim iBottom As Integer = 0
            If p_DisplayStyle = EDisplayStyle.Screen Then
                iBottom = g_fontButtons.Height + 14

            End If
            If p_iBottomMargin <> iBottom Then p_iBottomMargin = iBottom
        End Sub

        ''' <summary>
        ''' Advances iRight past the button plus a 4-pixel gap. For example, iRight 4 and width 20
        ''' place the button at 4 and leave iRight at 28.
        ''' </summary>
        Private Sub ReviewHelpButtonPositioning(ByRef iRight As Integer)
            If Not m_postionableHelpButton Is Nothing Then
                m_postionableHelpButton.m_ptOffset.X = iRight
                iRight += c_HelpButton.Width + 4
            End If
        End Sub
        ''' <summary>
        ''' The base class places its buttons first, and the help button then goes to the right of
        ''' them.
        ''' </summary>
        Public Overrides Sub ReviewButtonPositioning(Optional ByRef iRight As Integer = 4)
            MyBase.ReviewButtonPositioning(iRight)
            ReviewHelpButtonPositioning(iRight)
        End Sub

    End Class
End Namespace
