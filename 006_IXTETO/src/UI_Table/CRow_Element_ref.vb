' These are grid rows backed by element instance ids. CRow_Element ties a datagrid row to a host
' element, exposes it to the calc engine through IObj, and passes host change events to the owning
' WElementGrid. CRow_Element_ref adds a container element whose reference field supplies the host,
' so loading goes container first, then host. CPrintRowDetail copies a row's key, heights and
' rider pre-print detail. Garbage marking starts from the row and reaches the host, the container
' and each column's bound or calculated value. Host and container are dropped on teardown, on
' invalidation, or on a change event that arrives after the row is invalid.
Imports IXTETO.general
Imports IXTETO.UI_General

Namespace UI_Table

    ''' <summary>
    ''' A row whose host is not given directly: it is read from the reference field of a container
    ''' element. The container is also the row's index id.
    ''' </summary>
    Friend Class CRow_Element_ref
        Inherits CRow_Element


        ''' <summary>
        ''' Declared WithEvents so the container's change event reaches RowChanged. Setting it to
        ''' Nothing also detaches that handler.
        ''' </summary>
        Private WithEvents m_eiidContainer As IXTETO.Element.CEIID

        Friend Overrides Sub MarkAsNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs)
            MyBase.MarkAsNonGarbage(idGarbageCollectionCycle)
            ' The container, when present, is marked on every call, even when the base skipped
            ' because the cycle was already seen or there is no host.
            If m_eiidContainer IsNot Nothing Then
                m_eiidContainer.MarkAsNonGarbage(idGarbageCollectionCycle)
            End If
        End Sub

        Public Overrides Sub TearDown()
            MyBase.TearDown()
            ' Runs after the base teardown has released the host, so both subscriptions end up
            ' detached.
            m_eiidContainer = Nothing
        End Sub

        Public Sub New(ByVal eg As WElementGrid, ByVal eiidContainer As IXTETO.Element.CEIID)
            MyBase.new(eg)
            m_eiidContainer = eiidContainer
            ' The container must not be Nothing here because it is dereferenced. An unoccupied
            ' container leaves the host Nothing until EnsureLoaded_try resolves it.
            If m_eiidContainer.p_bIsOccupied Then
                p_eiidRowHost = m_eiidContainer.p_e.p_field(IXTETO.Element.modElement.k_fidRef_Ref).p_eiidRef
            End If
        End Sub

        ''' <summary>
        ''' Loading happens in two stages: the container loads, the host is re-read from its
        ''' k_fidRef_Ref field, then the host loads. Either empty id gives GeneralFailure after
        ''' gStop. For example, a container that loads OK with an empty reference field stores that
        ''' empty id as host and returns GeneralFailure.
        ''' </summary>
        Public Overrides Function EnsureLoaded_try() As IXTETO.general.ETryOpenResult
            Dim e As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

            If Not IXTETO.Element.modElement.IsEiidEmptyOrNothing(m_eiidContainer) Then
                e = m_eiidContainer.EnsureLoaded_try(IXTETO.Storage.ECacheOlderSiblngs.No, Nothing, Nothing)
            Else
                gStop()
                e = IXTETO.general.ETryOpenResult.GeneralFailure
            End If

            If e = general.ETryOpenResult.OK Then
                ' The host is re-read on each successful load, so a reference changed since
                ' construction takes effect here.
                p_eiidRowHost = m_eiidContainer.p_e.p_field(IXTETO.Element.modElement.k_fidRef_Ref).p_eiidRef
                If Not IXTETO.Element.modElement.IsEiidEmptyOrNothing(p_eiidRowHost) Then
                    e = p_eiidRowHost.EnsureLoaded_try(IXTETO.Storage.ECacheOlderSiblngs.No, Nothing, Nothing)
                Else
                    gStop()
                    e = IXTETO.general.ETryOpenResult.GeneralFailure
                End If
            End If

            Return e
        End Function

        ''' <summary>
        ''' Ref rows are indexed by their container, not by the host they display. CPrintRowDetail
        ''' keys on this value.
        ''' </summary>
        Public Overrides ReadOnly Property p_eiidIndex() As IXTETO.Element.CEIID
            Get
                Return m_eiidContainer
            End Get
        End Property

        Private Sub m_eiidContainer_Event_WatchableChange(ByVal sender As Object, ByVal e As IXTETO.Element.CEventArgs_Change) Handles m_eiidContainer.Event_WatchableChange
            ' An event on a row already invalid only drops the container; a valid row asks the
            ' grid to refresh it.
            If Not p_bIsValid Then
                m_eiidContainer = Nothing
            Else
                m_elementgridParent.RowChanged(Me)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' This is a snapshot taken at construction. Later changes to the row's heights or rider are
    ''' not reflected.
    ''' </summary>
    Friend Class CPrintRowDetail

        Friend m_sLocalInstKey As String = ""
        Friend m_iHeight As Integer = 0
        Friend m_iVisibleHeight As Integer = 0
        Friend m_iContentHeight As Integer = 0
        Friend m_sidColumnRider As String = ""
        Friend m_ppdRider As New IXTETO.general.CPrePrintDetail

        Public Sub New(ByVal re As CRow_Element)
            ' The row's p_eiidIndex must be non-null: the host for plain rows, the container for
            ' ref rows.
            m_sLocalInstKey = re.p_eiidIndex.p_sLocalInstKey
            m_iHeight = re.m_iHeight
            m_iVisibleHeight = re.m_iVisibleHeight
            m_iContentHeight = re.m_iContentHeight
            ' Without a rider grid, m_sidColumnRider stays "" and m_ppdRider stays a newly
            ' created, unfilled detail.
            If re.p_egRider IsNot Nothing Then
                m_sidColumnRider = re.p_rider.m_sidColumn
                ' The GetDetail command fills m_ppdRider from the rider grid.
                re.p_egRider.PrePrint(IXTETO.general.EPrePrintCmd.GetDetail, m_ppdRider)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A datagrid row bound to one host element, acting as the calc object for row-context
    ''' expressions.
    ''' </summary>
    Friend Class CRow_Element
        Inherits IXTETO.Datagrid.CRow
        Implements IXTETO.calc.IObj


        Private m_iLocalUpdateVersion As Integer = -1
        ''' <summary>
        ''' Holds the last garbage-collection cycle id processed. It starts at -1, so any cycle with
        ''' a different id is handled.
        ''' </summary>
        Private m_idGarbageCollectionCycle As Integer = -1


        ''' <summary>
        ''' WithEvents so host changes trigger RowChanged. Assigning through p_eiidRowHost re-wires
        ''' the subscription.
        ''' </summary>
        Private WithEvents m_eiidHost As IXTETO.Element.CEIID

        Public Overrides Sub TearDown()
            MyBase.TearDown()
            m_eiidHost = Nothing
        End Sub

        ''' <summary>
        ''' True only when a host exists and is committed.
        ''' </summary>
        Public Overrides Function ShouldUseAlternateIcon() As Boolean
            Return m_eiidHost IsNot Nothing AndAlso m_eiidHost.p_bIsCommitted
        End Function


        ''' <summary>
        ''' Returns the host reference only when the parent grid shows row text and a host exists.
        ''' Otherwise it returns "", including when there is no parent grid.
        ''' </summary>
        Friend Overrides Function MakeRowName() As String
            'should be protected, but is public so controls can access it
            Dim bShowHostReference As Boolean
            If m_gridParent IsNot Nothing Then
                bShowHostReference = m_gridParent.p_bIsRowTextShown
            End If
            If (p_eiidRowHost IsNot Nothing) And bShowHostReference Then
                Return p_eiidRowHost.p_sReference
            Else
                Return ""
            End If
        End Function


        ''' <summary>
        ''' For calc purposes the row stands in for its host element id.
        ''' </summary>
        Friend ReadOnly Property p_objGhost() As IXTETO.calc.IObj Implements IXTETO.calc.IObj.p_objGhost
            Get
                Return p_eiidRowHost
            End Get
        End Property
        Public Function p_IsFlagSet(ByVal ObjFlags As calc.EObjFlags) As Boolean Implements calc.IObj.p_IsFlagSet
            ' Only the Invallid flag on an invalid row yields True. Every other case falls through
            ' to the default False.
            If (ObjFlags And calc.EObjFlags.Invallid) AndAlso Not p_bIsValid Then
                Return True
            End If
        End Function


        Friend Overrides Sub MakeInvalid()
            MyBase.MakeInvalid()
            ' The host is released after base invalidation, so later change events have nothing to
            ' act on.
            m_eiidHost = Nothing
        End Sub

        Public Overridable ReadOnly Property p_eiidIndex() As IXTETO.Element.CEIID
            Get
                Return p_eiidRowHost
            End Get
        End Property

        ''' <summary>
        ''' Plain rows load only the host. An empty host gives Invallid here, whereas
        ''' CRow_Element_ref reports GeneralFailure.
        ''' </summary>
        Public Overridable Function EnsureLoaded_try() As IXTETO.general.ETryOpenResult
            Dim e As general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
            If IXTETO.Element.modElement.IsEiidEmptyOrNothing(p_eiidRowHost) = False Then
                e = p_eiidRowHost.EnsureLoaded_try(IXTETO.Storage.ECacheOlderSiblngs.No, Nothing, Nothing)
            Else
                gStop()
                e = IXTETO.general.ETryOpenResult.Invallid
            End If
            Return e
        End Function

        Public Overrides ReadOnly Property p_sUniqueId() As String
            Get
                ' Rows without a host share the empty id.
                If p_eiidRowHost IsNot Nothing Then
                    Return p_eiidRowHost.p_sTypeRecId
                Else
                    Return ""
                End If
            End Get
        End Property


        Public ReadOnly Property p_VeritcalResizer() As IXTETO.UI_Table.CVerticalResizer
            Get
                ' CType throws InvalidCastException if the rider control is not a
                ' CVerticalResizer.
                If c_rider IsNot Nothing Then
                    Return CType(c_rider.c_control, CVerticalResizer)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property p_egRider() As IXTETO.UI_Table.WElementGrid
            Get
                ' The rider grid is the panel hosted in the resizer. It is Nothing when there is
                ' no rider.
                If p_VeritcalResizer IsNot Nothing Then
                    Return CType(p_VeritcalResizer.p_cPanel, WElementGrid)
                Else
                    Return Nothing
                End If
            End Get
        End Property


        Friend Sub ResetName()
            ' Recomputes the name from the current host and the grid's row-text setting, e.g.
            ' after the host changes.
            p_sName = MakeRowName()
        End Sub

        Friend Sub ResetIcon()
            ' Does nothing while the row is not attached to a datagrid.
            If p_DataGridParent IsNot Nothing Then
                p_DataGridParent.ResetRowIcon(m_index)
            End If
        End Sub

        Public ReadOnly Property p_sInstanceTitle() As String Implements IXTETO.calc.IObj.p_sInstanceTitle
            Get
                If p_eiidRowHost IsNot Nothing Then
                    Return p_eiidRowHost.p_sInstanceTitle
                Else
                    Return ""
                End If
            End Get
        End Property

        Default Public ReadOnly Property p_ItemElement(ByVal index As Integer) As CItem_Element
            Get
                ' The cast fails if an item is not a CItem_Element.
                Return CType(Me.p_Item(index), CItem_Element)
            End Get
        End Property

        ''' <summary>
        ''' Only the cells of columns listed in cup.m_xDos are updated, and the loop stops at the
        ''' first Disconnected or NoReadableSession. Other cell results are ignored and leave e as
        ''' OK. For example, with three listed columns where the second is Disconnected, the third
        ''' is not touched. Nothing happens without a parent grid or pattern.
        ''' </summary>
        Friend Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs, _
                        ByVal cup As IXTETO.Element.CColUpdatePattern, _
                        ByVal RenderDataUpdatePolicy As IXTETO.Datagrid.ERenderDataUpdatePolicy _
                        ) As IXTETO.general.ETryOpenResult
            'do not reallocate cells as have to match columns nothing is deleted
            'no recalc because nothing allocated nothing referenced
            'no rebind because no cells created

            Dim e As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

            If Not (m_gridParent Is Nothing) And Not (cup Is Nothing) Then
                ' col.m_ind indexes the items directly, so the cells must line up one-to-one with
                ' the grid's columns.
                gAssert(m_gridParent.m_zColumns.Count = p_aItems.Count, "")
                Dim bRecalcL As Boolean = ua.p_bRecalc
                Dim bRebindL As Boolean = ua.p_bRebind

                For Each col As CColumn_Element In cup.m_xDos
                    Select Case Me(col.m_ind).Update_try(ua, RenderDataUpdatePolicy)
                        Case IXTETO.general.ETryOpenResult.Disconnected
                            e = IXTETO.general.ETryOpenResult.Disconnected

                        Case IXTETO.general.ETryOpenResult.NoReadableSession
                            e = IXTETO.general.ETryOpenResult.NoReadableSession
                    End Select
                    If e <> IXTETO.general.ETryOpenResult.OK Then
                        Exit For
                    End If
                Next
            End If

            Return e
        End Function

        ''' <summary>
        ''' Assigning rewires the WithEvents subscription to the new host's change event.
        ''' </summary>
        Friend Property p_eiidRowHost() As IXTETO.Element.CEIID
            Get
                Return m_eiidHost
            End Get
            Set(ByVal Value As IXTETO.Element.CEIID)
                m_eiidHost = Value
            End Set
        End Property
        Private Sub m_eiidHost_Event_WatchableChange(ByVal sender As Object, ByVal e As IXTETO.Element.CEventArgs_Change) Handles m_eiidHost.Event_WatchableChange
            ' Same pattern as the container handler in CRow_Element_ref: a stale event drops the
            ' host, otherwise the grid refreshes the row.
            If Not p_bIsValid Then
                m_eiidHost = Nothing
            Else
                m_elementgridParent.RowChanged(Me)
            End If
        End Sub


        ''' <summary>
        ''' The owning grid supplies the row context definition, the page container and the column
        ''' list. Those members dereference it without a check.
        ''' </summary>
        Protected m_elementgridParent As WElementGrid
        Public Sub New(ByVal elementgridParent As WElementGrid)
            m_elementgridParent = elementgridParent
        End Sub

        ''' <summary>
        ''' p_objParent returns this same page container.
        ''' </summary>
        Public ReadOnly Property p_objPage() As IXTETO.calc.IObj
            Get
                Return m_elementgridParent.m_objPageContainer
            End Get
        End Property

        ''' <summary>
        ''' Walks columns and items in parallel and checks that each cell holds what recomputation
        ''' gives. Bound columns must fetch OK; calc columns are recomputed only when a host exists;
        ''' any other column type fails the assertion.
        ''' </summary>
        Public Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
            gAssert(p_eiidRowHost.p_bIsOccupied, "")

            Dim it As IXTETO.Datagrid.CItem
            Dim itEnum As IEnumerator = Me.p_aItems.GetEnumerator()
            ' The enumerator is advanced once before the loop so Current is the first item, and
            ' once at the end of each pass to stay in step with the columns.
            itEnum.MoveNext()
            For Each col As CColumn_Element In m_elementgridParent.p_zColumns
                it = CType(itEnum.Current(), IXTETO.Datagrid.CItem)

                gAssert(it.p_colParent Is col, "")
                If WElementGrid.IsColBound(col) Then
                    Dim cbnd As CViewItem_Column_EV_Bound
                    cbnd = CType(col.p_ViewItem_EV, CViewItem_Column_EV_Bound)
                    Dim v As Object
                    Dim e As IXTETO.general.ETryOpenResult
                    e = cbnd.GetBoundValue_try(p_eiidRowHost, v, ua)
                    gAssert(e = IXTETO.general.ETryOpenResult.OK, "")
                    it.Test_Validate(v)
                Else
                    If col.p_ViewItem_EV.p_ViewItemType = EViewItemType.ev_calc Then
                        If p_eiidRowHost IsNot Nothing Then
                            Dim ccell As CViewItem_Column_EV_term
                            ccell = CType(col.p_ViewItem_EV, CViewItem_Column_EV_term)
                            Dim v As Object
                            Dim e As IXTETO.general.ETryOpenResult
                            e = ccell.MakeCalculatedValue_try(ua, p_eiidRowHost, Me, v)
                            gAssert(e <> IXTETO.general.ETryOpenResult.NoReadableSession, "")
                            it.Test_Validate(v)
                        End If
                    Else
                        gAssert(False, "")
                    End If
                End If

                itEnum.MoveNext()
            Next
        End Sub

        ''' <summary>
        ''' This is the same definition object returned by p_ObjDef.
        ''' </summary>
        Friend ReadOnly Property p_RowContext() As CObjDef_RowContext
            Get
                Return m_elementgridParent.m_ObjDef_RowContext
            End Get
        End Property

        ''' <summary>
        ''' Without a host it returns OK with Nothing. Non-negative ids and container references go
        ''' straight to the host. Other ids try the host first, then a column whose view item uses
        ''' that id, then the row-context ids: page, filtered grid rows, row above, index. An id
        ''' matched nowhere turns an OK result into GeneralFailure.
        ''' </summary>
        Public Function GetPropertyValue_try(ByVal idPropDef As Integer, ByVal ua As IXTETO.calc.CUpdateArgs, ByRef value As Object) As IXTETO.general.ETryOpenResult Implements IXTETO.calc.IObj.GetPropertyValue_try
            Dim e As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
            If p_eiidRowHost IsNot Nothing Then ' use this value
                If idPropDef >= 0 _
                        Or IXTETO.Element.modElement.IsPropDefIdAContainerReference(idPropDef) Then
                    e = p_eiidRowHost.GetObjPropertyValue_try_ornot(idPropDef, ua, value)
                Else
                    value = Nothing
                    If value Is Nothing Then 'is mapped then continue loading it
                        e = p_eiidRowHost.GetObjPropertyValue_try_ornot(idPropDef, ua, value)
                    End If

                    If e = IXTETO.general.ETryOpenResult.OK _
                            And value Is Nothing Then
                        Dim cit As IXTETO.Datagrid.CItem
                        Dim itEnum As IEnumerator = Me.p_aItems.GetEnumerator()
                        ' The enumerator advances with each column, so the match relies on items
                        ' being in column order. If no column matches, cit stays Nothing.
                        For Each col As IXTETO.Datagrid.CColumn In m_elementgridParent.p_zColumns
                            itEnum.MoveNext()
                            If CType(col.m_tag, CViewItem_Column_EV).p_idPropDef = idPropDef Then
                                cit = CType(itEnum.Current(), IXTETO.Datagrid.CItem)
                                Exit For
                            End If
                        Next

                        If cit IsNot Nothing Then
                            e = cit.Prop_GetValue_try(value, ua)
                        Else
                            Dim bIsRange As Boolean = False

                            If idPropDef = IXTETO.Element.modElement.k_fid_Grid_RowContext_Page Then
                                value = m_elementgridParent.m_objPageContainer
                                bIsRange = True
                            End If

                            If idPropDef = IXTETO.Element.modElement.k_fid_Grid_RowContext_Grid Then
                                Dim coll As IXTETO.calc.ZObj
                                If m_elementgridParent IsNot Nothing Then
                                    ' If the filtered list fails, e carries that result and value
                                    ' stays Nothing.
                                    e = m_elementgridParent.GetFilteredListOfRows_try(ua, coll)
                                    If e = IXTETO.general.ETryOpenResult.OK And coll IsNot Nothing Then
                                        value = coll
                                    End If
                                End If
                                bIsRange = True
                            End If

                            ' This walks upward to the nearest visible row. For example, with
                            ' m_index 3, row 2 hidden and row 1 visible, value becomes row 1. If
                            ' no earlier row is visible, value stays Nothing and the result is
                            ' still OK.
                            If idPropDef = IXTETO.Element.modElement.k_fid_Grid_RowContext_RowAbove Then
                                Dim prev As IXTETO.Datagrid.CRow
                                Dim ip As Integer = Me.m_index - 1
                                value = Nothing
                                Do While ip >= 0 And value Is Nothing
                                    prev = m_gridParent.p_Row(ip)
                                    If prev.p_bIsVisible Then
                                        value = prev
                                    End If
                                    ip -= 1
                                Loop
                                bIsRange = True
                            End If

                            If idPropDef = IXTETO.Element.modElement.k_fid_Grid_RowContext_Index Then
                                If m_elementgridParent IsNot Nothing Then
                                    ' p_index is only read when the row belongs to an element
                                    ' grid. Otherwise value stays Nothing but the id still counts
                                    ' as handled.
                                    value = p_index
                                End If
                                bIsRange = True
                            End If

                            If e = IXTETO.general.ETryOpenResult.OK And Not bIsRange Then
                                e = IXTETO.general.ETryOpenResult.GeneralFailure
                            End If
                        End If
                    End If

                End If

            Else
                e = IXTETO.general.ETryOpenResult.OK
                value = Nothing
            End If

            Return e
        End Function

        ''' <summary>
        ''' Runs at most once per cycle id, and only when a host exists. The cycle is recorded
        ''' before recursing, so a re-entrant call for the same cycle returns at once. A hostless
        ''' row records nothing and retries on the next call.
        ''' </summary>
        Friend Overridable Sub MarkAsNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs)
            If m_idGarbageCollectionCycle <> idGarbageCollectionCycle.m_idCycle Then
                If (Me.p_eiidRowHost IsNot Nothing) Then
                    m_idGarbageCollectionCycle = idGarbageCollectionCycle.m_idCycle
                    Me.p_eiidRowHost.MarkAsNonGarbage(idGarbageCollectionCycle)
                    For Each vi As CColumn_Element In Me.m_gridParent.m_zColumns
                        Dim value As Object = Nothing
                        Select Case (vi.p_ViewItem_EV.p_ViewItemType)
                            ' For bound columns, the fetched value is handed to the column's
                            ' formatter only when the fetch succeeds.
                            Case EViewItemType.ev_bound_self, EViewItemType.ev_bound_child, EViewItemType.ev_bound_child_sublist, EViewItemType.ev_bound_child_calclist
                                Dim bound As CViewItem_Column_EV_Bound
                                bound = DirectCast(vi.p_ViewItem_EV, CViewItem_Column_EV_Bound)
                                If bound.GetBoundValue_try(Me.p_eiidRowHost, value, idGarbageCollectionCycle) = general.ETryOpenResult.OK Then
                                    vi.p_formatter.MarkNonGarbage(value, idGarbageCollectionCycle)
                                End If
                            Case EViewItemType.ev_calc
                                Dim calc As CViewItem_Column_EV_term
                                calc = DirectCast(vi.p_ViewItem_EV, CViewItem_Column_EV_term)
                                ' The calc term marks its inputs with a fresh CResAssist for this
                                ' row. The returned text and value are discarded.
                                If calc.m_termCalc IsNot Nothing Then
                                    Dim raval As String = ""
                                    calc.m_termCalc.MarkAsNonGarbage_try(Me, New IXTETO.calc.CResAssist(Me), idGarbageCollectionCycle, raval, value)
                                End If
                        End Select
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Forwarding to the overridable method lets the CRow_Element_ref override also run when
        ''' the row is reached through IObj.
        ''' </summary>
        Private Sub IXTETO_calc_IObj_MarkAsNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs) Implements IXTETO.calc.IObj.MarkAsNonGarbage
            MarkAsNonGarbage(idGarbageCollectionCycle)
        End Sub

        Public ReadOnly Property p_ObjDef() As IXTETO.calc.IObjDef Implements IXTETO.calc.IObj.p_ObjDef
            Get
                Return m_elementgridParent.m_ObjDef_RowContext
            End Get
        End Property

        ''' <summary>
        ''' Delegates to the overridable loader, so ref rows load the container before the host.
        ''' </summary>
        Public Function EnsureOpen_try() As IXTETO.general.ETryOpenResult Implements IXTETO.calc.IObj.EnsureOpen_try
            Return EnsureLoaded_try()
        End Function

        Public ReadOnly Property p_objParent() As IXTETO.calc.IObj
            Get
                Return p_objPage
            End Get
        End Property

        Public ReadOnly Property p_sUniqueKey() As String Implements IXTETO.calc.IObj.p_sUniqueKey
            Get
                If p_eiidRowHost IsNot Nothing Then
                    ' The "r" prefix separates row keys from element keys. All hostless rows share
                    ' the key "r".
                    Return "r" & p_eiidRowHost.p_sUniqueKey
                Else
                    Return "r"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Ordering follows the host's own CompareTo. Without a host, the row compares equal to
        ''' anything.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If m_eiidHost IsNot Nothing Then
                Return m_eiidHost.CompareTo(obj)
            Else
                Return 0
            End If
        End Function
    End Class

End Namespace
