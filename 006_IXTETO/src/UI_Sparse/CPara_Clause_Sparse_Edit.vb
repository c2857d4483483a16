#Region " Imports "

Imports IXTETO.UI_Clause
Imports IXTETO.Element
Imports IXTETO.Datagrid
Imports IXTETO.General
Imports IXTETO.GenericUI
Imports IXTETO.UI_General
Imports IXTETO.UI_IntegralDd
Imports IXTETO.UI_Page
Imports IXTETO.UI_Ref
Imports IXTETO.UI_User
Imports IXTETO.Storage
Imports IXTETO.Store
Imports IXTETO.Calc

#End Region

Namespace UI_Sparse

#Region " CParaClause_Sparse_Edit class definition "

    Friend Class CPara_Clause_Sparse_Edit
        Inherits CPara_Clause_Sparse

        Private m_GridEdit As WSparseGrid_Edit

#Region " Setup "

        ''' <summary>
        ''' Fails with GeneralFailure when no host is set. Otherwise the result comes from the
        ''' grid's own SetHost_try.
        ''' </summary>
        Friend Overrides Function DoSetHost_Try(ByVal ua As CUpdateArgs, ByVal SetHostMode As ESetHostMode) As ETryOpenResult

            DoSetHost_Try = ETryOpenResult.OK 'assume success
            If p_eiidHost IsNot Nothing Then
                DoSetHost_Try = m_GridEdit.SetHost_try(ua, p_eiidHost)
            Else
                DoSetHost_Try = ETryOpenResult.GeneralFailure
            End If

        End Function

        Public Sub New(ByVal store As CStore, ByVal env As IEnv, ByVal etContext As CElementType, ByVal sde As CSparseDesc_Edit, ByVal sName As String, ByVal sHint As String, ByVal DisplayStyle As EDisplayStyle)

            ' The base class is set up before the grid is built. The grid is then handed to
            ' SetGrid.
            MyBase.New(store, env, sName, sHint, DisplayStyle)
            m_GridEdit = New WSparseGrid_Edit(store.p_db, store, env, etContext, sde, EStandardCmdManagerDisplayPolicy.WhenActive, -1, DisplayStyle, EWeight.View)

            SetGrid(m_GridEdit)

        End Sub

#End Region
#Region " Property "

        Public Overrides Function GetVip(ByVal env As IEnv) As CViewItemProperties
            Return New CViewItemProperties_View(m_store, env, p_etContexxt, p_ppe_Parent, p_ppe_Parent.MakeListOfUsedMarkers(p_sPropertyMarker), p_sPropertyMarker, p_sHint, "", Me, Nothing, EVisibleAs.Paragraph, Me)
        End Function

        Public Overrides ReadOnly Property p_PropertyType() As EPropertyType
            Get
                Return EPropertyType.SparseEdit
            End Get
        End Property

        Friend Overrides ReadOnly Property p_ParaClauseType() As UI_Clause.EParaClause_Type
            Get
                Return EParaClause_Type.Sparse_Edit
            End Get
        End Property

        Public Overrides ReadOnly Property p_sPropertyName() As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property p_SparseDesc_Edit() As CSparseDesc_Edit
            Get
                If m_GridEdit IsNot Nothing Then
                    Return m_GridEdit.p_SparseDesc_Edit
                Else
                    Return Nothing
                End If
            End Get
        End Property

#End Region
#Region " View Support "

        ''' <summary>
        ''' The view item must carry a grid view. Otherwise, or if no edit grid exists, gStop is
        ''' called.
        ''' </summary>
        Public Sub SetView(ByVal v As CViewItem_Clause_Sparse_Edit)

            If m_GridEdit IsNot Nothing Then
                If v.m_GridView IsNot Nothing Then
                    m_GridEdit.SetView(v.m_GridView)
                Else
                    gStop()
                End If
            Else
                gStop()
            End If


        End Sub

        Friend Overrides Function MakeViewItem() As UI_Clause.CViewItem_Clause

            Dim i As CSparseDesc_Edit = CType(m_GridEdit.p_SparseDesc_Edit, CSparseDesc_Edit)
            Dim v As New CViewItem_Clause_Sparse_Edit(Me.m_store, p_etContexxt, Me, i)

            v.m_GridView = m_GridEdit.MakeViewElementGrid

            Return v

        End Function

#End Region
#Region " Edit "

        ''' <summary>
        ''' Marker and hint are always copied. The sparse desc is replaced only when the bound one
        ''' differs, because SetSparseDescEdit clears the host cache, formatter and buttons. The
        ''' result is always OK, even when no bound desc can be made.
        ''' </summary>
        Public Overrides Function UpdateProperties_val(ByVal vip As CViewItemProperties) As EOpenResult

            p_sPropertyMarker = vip.p_sMarker

            p_sHint = vip.p_sHint

            Dim sparseed As CSparseDesc_Edit = MakeBoundSparseEditDesc(Me.m_store, vip.p_fdBoundManagedField, vip.p_sBoundManagedCell)

            If sparseed IsNot Nothing Then
                Dim bSet As Boolean

                Dim sde As CSparseDesc_Edit = m_GridEdit.p_SparseDesc_Edit
                bSet = False

                If sde IsNot Nothing Then
                    bSet = Not sde.IsSameAs(sparseed)
                Else
                    bSet = True
                End If

                If bSet Then
                    m_GridEdit.SetSparseDescEdit(sparseed)

                End If

            End If

            Return EOpenResult.OK

        End Function

#End Region

    End Class

#End Region
#Region " WSparseGrid_Edit "

    Friend Class WSparseGrid_Edit
        Inherits WSparseGrid

#Region " Internal Variables "

        Protected m_odHost As CElementType
        Protected m_SparseDesc_Edit As CSparseDesc_Edit
        Private m_DefaultRenderableData As Object
        Private m_CellFormatter As CFormatter 'hold static version of formatter to use for all cells
        Private m_fTarget As CField
        Private m_eiidBoundTo As CEIID
        Private m_etSetAsManaged As CElementType

#End Region
#Region " Setup "

        Public Sub New(ByVal SessionManager As ISessionManager, _
                       ByVal store As CStore, _
                       ByVal env As IEnv, _
                       ByVal etBoundTo As CElementType, _
                       ByVal sde As CSparseDesc_Edit, _
                       ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, _
                       ByVal iNextPermanentColumnId As Integer, _
                       ByVal DisplayStyle As EDisplayStyle, _
                       ByVal weight As EWeight)
            MyBase.New(SessionManager, store, env, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
            m_odHost = etBoundTo
            SetSparseDescEdit(sde)

        End Sub

#Region " Setup other "

        ''' <summary>
        ''' A CEIID context makes an Eiid column. GetSparseCellEiid and the paste code rely on Item
        ''' returning such columns.
        ''' </summary>
        Friend Overrides Function MakeNewColumn(ByVal skey As String, ByVal idPermanent As Integer, ByVal coldesc As CColDesc, ByVal context As Object) As CColumn

            If IsType(context, GetType(CEIID)) Then
                Return New CCol_Sparse_Eiid(skey, coldesc, idPermanent, CType(context, CEIID))
            Else
                Return MyBase.MakeNewColumn(skey, idPermanent, coldesc, context)
            End If

        End Function

#End Region

#End Region
#Region " Host processing "

        Public Overridable Function SetHost_try(ByVal ua As CUpdateArgs, ByVal eiidHost As CEIID) As ETryOpenResult

            SetHost_try = ETryOpenResult.OK

            ' Clearing the host resets m_fTarget and the hash version. Update_PreCellActions_try
            ' then resolves the target field again and rebuilds the X/Y lookup for the new host.
            ClearForNewHost()
            Me.ClearRows()
            ClearColumns()
            'clearin this grid is a grid specfiic operation
            If eiidHost IsNot Nothing Then
                ' The host must be exactly the grid's element type; this is a reference
                ' comparison. A host of the wrong type stops here and does not replace
                ' m_eiidBoundTo.
                If p_odHost Is eiidHost.p_et Then
                    'This variable indirectly controls the availablity of this grid. It is set if hosting is up to snuff  or cleared if it is invallid. In UpdateDesign we look
                    'for it being cleared to gray out the grid
                    m_eiidBoundTo = eiidHost
                Else
                    gStop() 'this host is of the wrong element type..
                End If
            Else
                m_eiidBoundTo = Nothing
            End If
            EnsureListHosts()
            'updatedesign : this grid will now grey out if the host is not installed and values will not show up

            If m_eiidBoundTo IsNot Nothing Then
                'UpdateDesign will create columns (based on selected fields modified by a local bounds list) and assign these fields to each column. Thus,
                'once the hosting is set, we are ready to fill the columns with elements from the sparse table. UpdateValues will do that.
                SetHost_try = UpdateDesign_try(ua, EChanged.No)
                ' Values are filled only if the design update succeeded. With no host, the result
                ' stays OK and the grid is left empty.
                If SetHost_try = ETryOpenResult.OK Then
                    SetHost_try = UpdateValues_try(ua)
                End If
            End If

        End Function

        Public Overrides ReadOnly Property p_odHost() As IObjDef
            Get
                Return m_odHost
            End Get
        End Property

        Public Overrides ReadOnly Property p_objHost() As IObj
            Get
                Return m_eiidBoundTo
            End Get
        End Property

        Public Overrides ReadOnly Property p_CellFormatter() As CFormatter
            Get
                Return m_CellFormatter
            End Get
        End Property

        Public Overrides ReadOnly Property p_etManaged() As CElementType
            Get
                Return m_etSetAsManaged
            End Get
        End Property

        Public ReadOnly Property p_etList() As CElementType
            Get
                'returns the ET that will become the fieldname on the column header button
                'based on the host element type and the target field
                If m_SparseDesc_Edit Is Nothing Or m_odHost Is Nothing Then Return Nothing
                ' The target field is looked up on the host type. Its apparent ref type is the
                ' list element type that holds the cell field.
                Dim fd As CFieldDef = m_odHost.p_FieldDef(m_SparseDesc_Edit.m_fidTarget)
                If fd Is Nothing Then Return Nothing
                Return fd.p_etAparantRefType
            End Get
        End Property

        Public Function GetCellFd() As CFieldDef
            Dim et As CElementType = p_etList
            If et IsNot Nothing Then Return et.p_FieldDef(m_SparseDesc_Edit.m_fidCell)
            Return Nothing
        End Function

#End Region
#Region " Command Support "

        Private Function ApplyValueArrayToSelectedBlockViaTransactions_val(ByVal aValues(,) As CValueString, ByVal ValueTypes As UI_Table.EValueTypes) As Boolean

            'there is a bug here. The selection code may legitamately select a single row and column, even though
            'the mouse did not  come to rest on their intersection. As such, he means of selecting a block of multiple
            'cells is to mouse select a sungle cell and then shift-arrow it to exapand the selection to its complement.
            'What this means in the context of doing a paste is that I cannot use selection as the paste region OUT
            'OF FEAR THAT IT MIGHT BE (1,1) which would cause it not to paste a multicell block of data.
            'To sidestep this, I am targeting the active cell. This will properly target an actve cell and allow
            'it right actoss for a multicell target when cell(1,1) was specifically highlighted.

            'this bug is not fixed

            'get the selected block
            Dim rect As Rectangle = GetPseudoSelectedBlock()
            'assign selected block to host within the para
            If rect.Width > 0 And rect.Height > 0 Then
                Dim HasOKdata As Boolean
                Dim ccol As CCol_Sparse
                Dim ccolEiid As CCol_Sparse_Eiid
                Dim eiid As CEIID
                Dim eiidX As CEIID
                Dim sError As String = ""
                Dim fSource As CFieldDef

                'build aggref of selected block
                Dim iColLeft As Integer
                Dim iColRight As Integer
                Dim iRowTop As Integer
                Dim iRowBottom As Integer
                Dim iWidth As Integer
                Dim iHeight As Integer
                Dim irow As Integer = 0
                Dim icol As Integer = 0

                iColLeft = rect.X
                iRowTop = rect.Y
                iWidth = rect.Width
                iHeight = rect.Height

                Dim ArrayWidth As Integer = aValues.GetLength(0)
                Dim ArrayHeight As Integer = aValues.GetLength(1)


                ' A single selected cell is grown to the size of the pasted array. The growth
                ' stops at the last row or column of the grid. Example: a 3-wide array pasted at
                ' column 8 of a 10-column grid gives iWidth = 2.
                If iWidth = 1 And iHeight = 1 Then
                    If ArrayWidth > 1 Then
                        iWidth = ArrayWidth
                        If iColLeft + iWidth > p_iNumColumns(CDataGrid.EIncludeMinimzed.Yes) Then iWidth = p_iNumColumns(CDataGrid.EIncludeMinimzed.Yes) - iColLeft
                    End If
                    If ArrayHeight > 1 Then
                        iHeight = ArrayHeight
                        If iRowTop + iHeight > p_iNumRows Then iHeight = p_iNumRows - iRowTop
                    End If
                End If

                iColRight = iColLeft + iWidth - 1
                iRowBottom = iRowTop + iHeight - 1
                Dim iSourceCol As Integer = 0
                Dim irowSource As Integer = 0
                Dim sRow As CRow_Sparse
                Dim valueNew As Object
                Dim transaction As CTransaction = m_store.Transaction_Open()
                'bombs if no ccol

                fSource = GetCellFd()

                For irow = iRowTop To iRowBottom

                    sRow = p_RowSparse(irow)

                    If sRow.p_bIsVisible Then
                        iSourceCol = 0
                        For icol = iColLeft To iColRight
                            ccol = p_ColSparse(icol)
                            eiid = GetSparseCellEiid(icol, irow)
                            Dim o As CValueString = aValues(iSourceCol, irowSource)
                            If o IsNot Nothing Then
                                valueNew = Nothing
                                If ValueTypes = UI_Table.EValueTypes.Str Then
                                    'get the value from the clip board as a string and convert it to a value 
                                    'do get the value from the clipboard
                                    sError = ""
                                    valueNew = UI_Table.GetValueFromText_Fd(m_store, o.m_sVal, fSource, m_CellFormatter, sError)
                                Else
                                    valueNew = o.m_value
                                End If

                                'set the value on this eiid/cell
                                'apply a pst right here to find the correct type of value for assignmet to this cell.
                                'the GRS field we are editing has as type precise as the component of the cell but its containing value is DC,
                                'as is would be in the aggref. Thus, the value appopriate for the cell is of NC type.
                                If Not ccol.p_bReadOnly Then
                                    HasOKdata = False
                                    ' Object clipboard values are first tried as they stand. If
                                    ' that fails, they are re-read from their text form. Text
                                    ' clipboard values were already converted from text above.
                                    If fSource.IsValueAppropriate(valueNew) Then 'this antry is ok
                                        HasOKdata = True 'in (of us is now the refrence version)
                                    ElseIf ValueTypes = UI_Table.EValueTypes.Obj Then
                                        'if the data didn't show as correct and the source was not the display.
                                        'try again to fudget it since its from the same source
                                        valueNew = UI_Table.GetValueFromText_Fd(m_store, o.m_sVal, fSource, m_CellFormatter, sError)
                                        HasOKdata = fSource.IsValueAppropriate(valueNew)
                                    End If
                                    ' A value that still fails the field check is replaced by the
                                    ' field's null value. Because of this, every writable cell in
                                    ' the block is overwritten, never left as it was.
                                    If Not HasOKdata Then
                                        'nullify the data, its not right and unreadable
                                        valueNew = fSource.GetNullValue()
                                        HasOKdata = True
                                    End If
                                    'in all cases transact anyway so that mulytiple adds are a simgle undo (and if this executes any data at all every place is overwritten with something by definition)
                                    'NOTE: if we see this aggregate up without higher level context, we should use the
                                    'transaction suystem attached to the host eiid.
                                    'the change below will result in transaction abandoment, ingnoring the change on the cell but keeping the add
                                    sRow = p_RowSparse(irow)
                                    ccolEiid = Me.p_Col(icol)
                                    If sRow IsNot Nothing And ccolEiid IsNot Nothing Then
                                        ' eiidX is the existing entry at this X/Y pair. It is
                                        ' Nothing when no entry exists yet, and the action is
                                        ' still added with it.
                                        eiidX = GetEiidFromSparseList(ccolEiid.m_eiid, sRow.m_eiid)
                                        transaction.AddAction(New CActionElement_SparseEdit(m_fTarget, transaction, New CNewContent(m_SparseDesc_Edit, ccolEiid.m_eiid, sRow.m_eiid, valueNew, eiidX)))
                                    End If
                                End If
                            End If
                            ' The source column index wraps, so a narrower array repeats across
                            ' the block. Example: a 2-wide array A,B over 5 columns writes
                            ' A,B,A,B,A.
                            iSourceCol += 1
                            If iSourceCol >= ArrayWidth Then iSourceCol = 0 'wrap back to beginning
                        Next
                        ' Only visible rows use up a source row. Hidden rows inside the block are
                        ' skipped without shifting the pattern, and the source row index wraps
                        ' like the column index.
                        irowSource += 1
                        If irowSource >= ArrayHeight Then irowSource = 0 'wrap back to beginning
                    End If

                Next
                ' All actions for the block go into one transaction, so a paste undoes as a single
                ' step. If the commit fails, the whole transaction is abandoned. The function
                ' returns True only when the commit reports OK.
                Return m_store.Transaction_Commit_Att_Vali(transaction, CType(0, EVolume), "", CStore.ECommitFailureResponse.AbandonTransaction).p_NRC = eNRC.OK

            End If

            Return True

        End Function

        Public Overrides Sub Cmd_Paste()

            Dim cols As Collection
            Dim rows As Collection = GetSelectedRows()
            cols = GetSelectedCols()
            ' Paste runs only when a block, a row or a column is selected.
            If p_bIsBlockSelected Or rows.Count > 0 Or cols.Count > 0 Then
                'do this command only if a working place in the display has been selected
                If IsValueArrayOnClipboard() Then
                    ' An object value array on the clipboard is used before plain text. A
                    ' zero-width array pastes nothing.
                    Dim array(,) As CValueString = ReadValueArrayFromClipboar(p_db)

                    If array.GetLength(0) > 0 Then
                        'turn on wait cursor
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                        'collients metadata arraqy to assign to sparse array
                        ApplyValueArrayToSelectedBlockViaTransactions_val(array, UI_Table.EValueTypes.Obj)
                    End If
                ElseIf IsTextOnClipboard() Then
                    Dim array(,) As CValueString = ReadValueArrayFromTextOnClipboard(p_db)

                    If array.GetLength(0) > 0 Then
                        'turn on wait cursor
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                        'collients metadata arraqy to assign to sparse array
                        ApplyValueArrayToSelectedBlockViaTransactions_val(array, UI_Table.EValueTypes.Str)
                    End If
                End If
            End If

            ' Command enabling is reviewed after every paste attempt, including ones that did
            ' nothing.
            Event_CmdEnablingReview_Requested()

        End Sub

#End Region
#Region " Command enabling "

        Public Overrides Sub Event_CmdEnablingReview_Requested()

            MyBase.Event_CmdEnablingReview_Requested()
            ReviewCommandEnabling()

        End Sub

        Private Sub ReviewCommandEnabling()
        End Sub

#End Region
#Region " Column Selection support "

        ''' <summary>
        ''' Also clears the host cache. Clearing m_CellFormatter makes the next UpdateDesign_try
        ''' build a formatter for the new desc.
        ''' </summary>
        Public Overrides Sub ClearForNewSd()
            MyBase.ClearForNewSd()
            ClearForNewHost()
            m_SparseDesc_Edit = Nothing
            m_DefaultRenderableData = Nothing
            m_CellFormatter = Nothing
            m_etSetAsManaged = Nothing
        End Sub

#Region " Setup SD "

        ''' <summary>
        ''' sde must not be Nothing; its lists are read below. The old desc state is cleared before
        ''' the new one is stored.
        ''' </summary>
        Public Sub SetSparseDescEdit(ByVal sde As CSparseDesc_Edit)
            ClearForNewSd()
            m_SparseDesc_Edit = sde
            SetSparseDesc(sde)

            'setup button for repoplation
            Dim y As Integer
            Dim bDirectXList As Boolean
            Dim bDirectYList As Boolean
            If m_odHost IsNot Nothing Then
                Dim fdTarget As CFieldDef = m_odHost.p_FieldDef(sde.m_fidTarget)
                ' The managed element type is set only for a CompRefCol target. ClearForNewSd has
                ' already left it as Nothing otherwise.
                If fdTarget IsNot Nothing AndAlso fdTarget.m_edt = EDataType.CompRefCol Then
                    m_etSetAsManaged = fdTarget.p_etAparantRefType
                End If
            End If
            ' Both buttons are placed at the same y offset.
            y = 4
            bDirectYList = False
            If Not sde.m_listY.p_fdReal Is Nothing And sde.m_listY.p_bBackAdder Then
                bDirectYList = Not sde.m_listY.p_fdReal.p_termHelper Is Nothing
            End If
            bDirectXList = False
            If Not sde.m_listX.p_fdReal Is Nothing And sde.m_listX.p_bBackAdder Then
                bDirectXList = Not sde.m_listX.p_fdReal.p_termHelper Is Nothing
            End If
            ' The Repopulate button is shown only when at least one axis list is a back-adder
            ' whose real field has a term helper.
            If bDirectXList Or bDirectYList Then
                AddNewRowButton(y, g_colorStorageButtons_dk, Color.White)
                EnsureNewRowBtnText("Repopulate")
            Else
                ClearNewRowButton()
            End If

            ' The column management button is added only for the View weight.
            If m_weight = EWeight.View Then
                'put column elimination button on field
                AddColManagementButton(y, g_colorGridViewButtons, Color.White)
            End If

        End Sub

        Public ReadOnly Property p_SparseDesc_Edit() As CSparseDesc_Edit
            Get
                Return m_SparseDesc_Edit
            End Get
        End Property

#End Region

#End Region
#Region " Edit Processing "

        Friend Overrides Sub Event_EditFinished()

            MyBase.Event_EditFinished()
            'editing is a simple process of copying newvalue to oldvalue and moving on.

        End Sub

        Public Overrides Sub Event_RowListRefMenu_Clicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem)

            ' Only items whose object is exactly CEIID are added; the check is by exact type, not
            ' subclass. A row menu pick adds to the Y list.
            If IsType(e.m_SelectedItem, GetType(CRefDropDownItem)) Then
                Dim o As CRefDropDownItem = CType(e.m_SelectedItem, CRefDropDownItem)
                If (o.m_obj.GetType Is GetType(CEIID)) Then
                    'add ref
                    m_store.AddRefToMetRefField_val(-999, CType(o.m_obj, CEIID), m_listY.p_fReal, Nothing)
                End If
            End If
        End Sub

        Public Overrides Sub Event_ColListRefMenu_Clicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem)

            ' A column menu pick adds to the X list, under the same exact-CEIID rule as the row
            ' menu.
            If IsType(e.m_SelectedItem, GetType(CRefDropDownItem)) Then
                Dim o As CRefDropDownItem = CType(e.m_SelectedItem, CRefDropDownItem)
                If (o.m_obj.GetType Is GetType(CEIID)) Then
                    'add ref
                    m_store.AddRefToMetRefField_val(-999, CType(o.m_obj, CEIID), m_listX.p_fReal, Nothing)
                End If
            End If
        End Sub

        Friend Overrides Sub Event_TargetCommitting(ByVal e As CEventArgs_EditFinished)
            ' Only final or interim edits that carry a proposed value and an edit context are
            ' committed.
            If (e.m_Finality = EFinality.Final Or e.m_Finality = EFinality.Interimn) And Not e.m_valueProposed Is Nothing And Not e.m_EditContext Is Nothing Then
                If IsType(e.m_EditContext, GetType(CSparceEditContext)) Then

                    ' then it's time to update the link to the target: either
                    ' * create a new target element, or
                    ' * re-link to an existing element

                    Dim ec As CSparceEditContext = CType(e.m_EditContext, CSparceEditContext)
                    ' If we were using a list-editbox, ec.m_iCurrentSelection would give us the selected index

                    ' Need to handle adding this to the metric
                    'speed kill, check validity of row and column here.
                    If p_bIsVallid() And Not m_eiidBoundTo Is Nothing And Not m_fTarget Is Nothing AndAlso m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then

                        ' Reached only when the grid is valid, bound and has a target field.
                        ' Because of AndAlso, the user is asked about write permission only after
                        ' those checks pass.
                        Dim e0 As CElement = m_eiidBoundTo.p_e
                        Dim et1Ref As CElementType = m_fTarget.p_FieldDef.p_etRefType()

                        If Not et1Ref Is Nothing And Not e0 Is Nothing Then
                            ' eiid1 is Nothing when no element exists yet at this X/Y pair.
                            Dim eiid1 As CEIID = GetEiidFromSparseList(ec.m_eiidX, ec.m_eiidY)

                            Dim n As New CNewContent(m_SparseDesc_Edit, ec.m_eiidX, ec.m_eiidY, e.m_valueProposed, eiid1)

                            Dim oer As EOpenResult

                            oer = m_store.ConcludeNewElementAddtionViaTransaction_val(n, m_fTarget, -1, e.m_sError, Nothing, EOpenResult.OK)
                            e.m_bOK = oer = EOpenResult.OK
                            Return
                        End If
                    End If
                End If
            End If
            'unloads after this routione
        End Sub

#End Region
#Region " Post processing "

        ''' <summary>
        ''' Returns Nothing when the row or column is missing, or when no list entry exists for the
        ''' pair.
        ''' </summary>
        Public Function GetSparseCellEiid(ByVal iCol As Integer, ByVal iRow As Integer) As CEIID

            'return the list entry eiid in this cell
            'this is done by combining the x axis eiid and the y axis eiid to get an
            Dim sRow As CRow_Sparse
            Dim ccol As CCol_Sparse_Eiid
            Dim eiidRV As CEIID

            sRow = Me.p_RowSparse(iRow)
            ccol = Me.p_Col(iCol)
            If sRow IsNot Nothing And ccol IsNot Nothing Then
                eiidRV = GetEiidFromSparseList(ccol.m_eiid, sRow.m_eiid)
            Else
                Return Nothing
            End If

            Return eiidRV

        End Function

        'this returns the editor object. Its at Page/Editable/IBindable because thats not known here, but you get an even more
        'specifc object there.
        Protected Overrides Function GetEditControl_Val(ByVal iRow As Integer, ByVal sCol As String) As IEditable
            Dim bOK As Boolean
            Dim ccol As CCol_Sparse = Me.GetSparseCol(sCol)
            Dim IBindableEditControl As IBindableEditControl, IBindableEditControlRV As IBindableEditControl
            Dim sRow As CRow_Sparse = Me.GetSparseRow(iRow)
            Dim item As CItem_Sparse = Me.GetSparseCellItem(sCol, iRow)

            ' bOK stays True when the item has no edit host. In that case the control is returned
            ' without hosting.
            bOK = False
            'expect that we might not be bound to anything as yet. In this case just return null indicating that  the cell is uneditable
            If Not (ccol Is Nothing) And Not (sRow Is Nothing) And Not item Is Nothing Then

                'force bindability even though item bindability is not established.
                IBindableEditControl = item.GetEditControl_Val(m_store, m_env)

                If IBindableEditControl IsNot Nothing Then
                    bOK = True
                    IBindableEditControl.p_BorderStyle = BorderStyle.None
                    IBindableEditControl.p_control.BackColor = p_colorCells

                    'establish hosting for control. This is established by going closest to the item first and then, if the ccol etc control hosts should be tried
                    Dim fHost As CField = item.GetEditHost()
                    Dim eiidHost As CEIID
                    If fHost IsNot Nothing Then
                        eiidHost = fHost.p_eiidParent
                        If eiidHost IsNot Nothing Then
                            'has host element, try to go directly to itas most apprpriate source of hosting
                            bOK = SetEditControlHost_Val(IBindableEditControl, fHost, eiidHost)
                        End If
                    End If

                End If
            End If

            ' An unbuilt control, or one whose hosting failed, returns Nothing, which marks the
            ' cell uneditable.
            If bOK Then
                IBindableEditControlRV = IBindableEditControl
            End If

            Return IBindableEditControlRV

        End Function

#End Region
#Region " Validation "

        Public Overrides ReadOnly Property p_bCanAddRows() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Asks first. The Y list is repopulated before the X list, and X is tried only if Y
        ''' succeeded. Declining returns False.
        ''' </summary>
        Public Function Repopulate() As Boolean
            Dim bRV As Boolean
            bRV = False
            If MyMsgBox("This action may result in the indirect deletion of rows in a managed table and it may not be possible to undo. Do you wish to continue?", MsgBoxStyle.YesNo, "Warning", Nothing) = MsgBoxResult.Yes Then
                If Repopulate(m_listY.p_fReal) Then
                    bRV = Repopulate(m_listX.p_fReal)
                End If
            End If
            Return bRV
        End Function


        ''' <summary>
        ''' Only a valid ref-list field is repopulated. Anything else returns False.
        ''' </summary>
        Public Function Repopulate(ByVal fHost As CField) As Boolean
            'NOTE: BTW: if not hier type, this might work better as an aggref query, not just returning value strings

            Dim bRV As Boolean
            bRV = False

            If fHost IsNot Nothing Then
                Dim fdHost As CFieldDef = fHost.p_FieldDef
                If fdHost IsNot Nothing Then
                    If fdHost.p_bIsRefList Then
                        If fHost.p_bIsVallid Then
                            bRV = AutoPopulateRefList(fHost)
                        End If
                    End If
                End If
            End If
            Return bRV 'success 
        End Function

        Public Sub ServiceAddRowRequest(ByVal fHost As CField, ByVal EiidListDropDown As CEiidListDropDown)

            If fHost IsNot Nothing Then
                Dim fdHost As CFieldDef = fHost.p_FieldDef
                If fdHost IsNot Nothing Then
                    If fdHost.p_bIsRefList Then


                        ' A ref list with a term helper is populated automatically after
                        ' confirmation. Without one, a drop-down of available data is shown at the
                        ' add-row button.
                        If fdHost.p_termHelper IsNot Nothing Then

                            'add the new term (target element )
                            'add a new element to etRefType corresponding to fdheader
                            'eventually we'll pop up the property used and other stuff before we add the new element
                            'currently, the flds list cannot yet be fully updated....

                            If MyMsgBox("This action may result in the indirect deletion of rows in a managed table and it may not be possible to undo. Do you wish to continue?", MsgBoxStyle.YesNo, "Warning", Nothing) = MsgBoxResult.Yes Then

                                If fHost.p_bIsVallid Then
                                    AutoPopulateRefList(fHost)
                                End If

                            End If
                        Else
                            If Not EiidListDropDown Is Nothing Then
                                'show a dropdown with avalable data
                                EiidListDropDown.ShowMenu(m_store, m_env, fHost.p_eiidParent, PointToScreen(c_btnAddNewRow.Location), p_sWinName & ".dropdown")
                            End If

                        End If
                    Else
                        'It's a header field.. needs to add a target item. There is only one listdef type allowed for targetfd
                        Dim etSub As CElement = fHost.p_eParent()
                        Dim etRefType As CElementType = fdHost.p_etRefType
                        Dim sName As String = fHost.p_sName 'get the fieldname (column name) 
                        'create a element of the associate type in the store
                        m_store.AddNewElementViaTransaction_Val(etSub, fHost.m_pd.m_fid, etRefType, Nothing, Nothing, ESiblingRelativePosition.Below, ECreationMode.Quick, Nothing, FindForm(), Nothing)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The add-row button repopulates, with the same confirmation as Repopulate.
        ''' </summary>
        Protected Overrides Sub Event_AddRowClicked()

            MyBase.Event_AddRowClicked()

            Repopulate()

        End Sub

        ''' <summary>
        ''' Valid only if the base is valid and the chain holds. The target field must resolve to a
        ''' ref type. That type must have valid cell, X and Y fields. The desc and the target field,
        ''' when set, must also be valid.
        ''' </summary>
        Public Overrides Function p_bIsVallid() As Boolean

            Dim etRef As CElementType
            Dim fdTarget As CFieldDef
            Dim fdXref As CFieldDef
            Dim fdYref As CFieldDef
            Dim fdCell As CFieldDef
            Dim dt As CDataType
            If Not MyBase.p_bIsVallid() Then Return False

            If Not m_SparseDesc_Edit Is Nothing Then
                If Not m_odHost Is Nothing Then
                    fdTarget = m_odHost.p_FieldDef(m_SparseDesc_Edit.m_fidTarget)
                    If fdTarget Is Nothing Then Return False
                    etRef = fdTarget.p_etRefType
                    If etRef Is Nothing Then Return False

                    fdCell = etRef.p_FieldDef(m_SparseDesc_Edit.m_fidCell) 'saftey
                    If fdCell Is Nothing Then Return False
                    fdXref = etRef.p_FieldDef(m_SparseDesc_Edit.m_fidXref)
                    If fdXref Is Nothing Then Return False
                    If Not fdXref.p_bIsVallid Then Return False

                    'list=fld header
                    fdYref = etRef.p_FieldDef(m_SparseDesc_Edit.m_fidYref)
                    If fdYref Is Nothing Then Return False
                    If Not fdYref.p_bIsVallid Then Return False 'list not ready yet, but its equivilant agref data type fully known

                    'cell data type
                    fdCell = etRef.p_FieldDef(m_SparseDesc_Edit.m_fidCell)
                    If fdCell Is Nothing Then Return False
                    If Not fdCell.p_bIsVallid Then Return False

                    dt = New CDataType(EDataType.AggReference, m_odHost.m_uid)

                    If Not m_SparseDesc_Edit.p_bIsVallid Then Return False

                End If
            End If
            If Not m_fTarget Is Nothing Then
                If Not m_fTarget.p_bIsVallid Then Return False
            End If

            Return True

        End Function

#End Region
#Region " Cell Property Access "

        Friend ReadOnly Property p_DefaultRenderableData() As Object
            Get
                Return m_DefaultRenderableData
            End Get
        End Property

        ''' <summary>
        ''' These accessors need a sparse desc to be set.
        ''' </summary>
        Public ReadOnly Property p_fidV() As Integer
            Get
                Return m_SparseDesc_Edit.m_fidCell
            End Get
        End Property

        Public ReadOnly Property p_fidX() As Integer
            Get
                Return m_SparseDesc_Edit.m_fidXref
            End Get
        End Property

        Public ReadOnly Property p_fidY() As Integer
            Get
                Return m_SparseDesc_Edit.m_fidYref
            End Get
        End Property

#End Region
#Region " ListRefEiidHashing "

        'the grid can be rendered meaningless if the list update version is changed . This is the one we look at.
        'the colmn rendering block changes too when the hostdd changes but these may be setup to update the whole grid in those cases.
        Private m_iParentLocalUpdateVersion As Integer = -1000
        Private m_xEiids As New Hashtable 'to find cell editeiids fast. Need to use unique key

        ''' <summary>
        ''' -1000 is never expected as a parent version. After a reset, the next pre-cell pass
        ''' always rebuilds the lookup.
        ''' </summary>
        Public Sub ClearForNewHost()
            m_fTarget = Nothing
            m_xEiids = New Hashtable
            m_iParentLocalUpdateVersion = -1000
        End Sub

        Public ReadOnly Property p_iParentLocalUpdateVersion() As Integer
            Get
                Return m_iParentLocalUpdateVersion
            End Get
        End Property

        Public ReadOnly Property p_fidCell() As Integer
            Get
                Return m_SparseDesc_Edit.m_fidCell
            End Get
        End Property

        Public ReadOnly Property p_fdCell() As CFieldDef
            Get
                If p_etList IsNot Nothing Then Return p_etList.p_FieldDef(p_fidCell)
                Return Nothing
            End Get

        End Property

        ''' <summary>
        ''' Missing keys return Nothing from the Hashtable. A Nothing axis gives the key "", which
        ''' is never stored, so it also returns Nothing.
        ''' </summary>
        Public Function GetEiidFromSparseList(ByVal eiidX As CEIID, ByVal eiidY As CEIID) As CEIID

            Dim sKey As String = MakeSparseListHashKey(eiidX, eiidY)
            Return CType(m_xEiids.Item(sKey), CEIID)
        End Function

        ''' <summary>
        ''' Example: X unique id 12 and Y unique id 7 give "12.7". The dot keeps (1,27) and (12,7)
        ''' apart.
        ''' </summary>
        Public Function MakeSparseListHashKey(ByVal eiidX As CEIID, ByVal eiidY As CEIID) As String
            If Not eiidX Is Nothing And Not eiidY Is Nothing Then
                Return eiidX.p_iUniqueID.ToString & "." & eiidY.p_iUniqueID.ToString
            Else
                Return ""
            End If

        End Function

#End Region
#Region " Update "

        Friend Overrides Function UpdateDesign_try(ByVal ua As CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
            UpdateDesign_try = MyBase.UpdateDesign_try(ua, Changed)

            If UpdateDesign_try = ETryOpenResult.OK And Not m_store.m_dbs Is Nothing Then

                ' The formatter is built once per desc; ClearForNewSd resets it. It and the
                ' default renderable data are kept only if both were made without error.
                If m_SparseDesc_Edit IsNot Nothing AndAlso m_CellFormatter Is Nothing AndAlso Not m_odHost Is Nothing Then
                    Dim fdTarget As CFieldDef = m_odHost.p_FieldDef(m_SparseDesc_Edit.m_fidTarget)
                    If fdTarget IsNot Nothing Then
                        Dim etRef As CElementType = fdTarget.p_etRefType
                        If etRef IsNot Nothing Then
                            Dim fdCell As CFieldDef = etRef.p_FieldDef(m_SparseDesc_Edit.m_fidCell) 'saftey
                            If fdCell IsNot Nothing Then
                                'get a formratter 
                                Dim CellFormatter As CFormatter
                                CellFormatter = MakeFormatter(m_store, fdCell, fdCell.p_sTypedFormat)
                                If CellFormatter IsNot Nothing Then
                                    Dim vNull As Object
                                    Dim DefaultRenderableData As Object
                                    ' The default renderable data comes from the cell field's
                                    ' default value, passed through the new formatter.
                                    vNull = GetDefaultFieldValue(m_store.m_dbs, fdCell)
                                    UpdateDesign_try = CellFormatter.GetRenderableData_try(vNull, m_env, DefaultRenderableData)
                                    If UpdateDesign_try = ETryOpenResult.OK Then
                                        'all went well, accept these constants
                                        m_CellFormatter = CellFormatter
                                        m_DefaultRenderableData = DefaultRenderableData
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Row and column formats come from the real fields of the Y and X lists. They are
                ' applied only when the formatter step succeeded.
                If UpdateDesign_try = ETryOpenResult.OK Then
                    SetTypedFormatFromBoundFieldDef_Row(m_SparseDesc_Edit.m_listY.p_pdReal)
                    SetTypedFormatFromBoundFieldDef_Col(m_SparseDesc_Edit.m_listX.p_pdReal)
                End If

            End If
        End Function

        ''' <summary>
        ''' Eiid columns are re-updated only when the cell field's calc type is Obj. They return
        ''' False otherwise, or when the cell field is unknown. Other column types defer to the
        ''' base.
        ''' </summary>
        Public Overrides Function ShouldSparseColumnBeUpdated(ByVal ua As CUpdateArgs, ByVal ce As CCol_Sparse) As Boolean

            'pattern: if col managed, ull re-update.
            If ce.p_SparseType = ESparseType.Eiid Then

                Dim fdCell As CFieldDef = p_fdCell
                If fdCell IsNot Nothing Then
                    Dim calcDataType As ECalcDataType
                    calcDataType = modCalc.ToCalcType(fdCell.p_dt)
                    If calcDataType = ECalcDataType.Obj Then
                        'the Sparse columnn object isn get lost or reinstalled internally. This, necessarily quoes some of the field declarationns and stats of the linking interface peroperty
                        'pattern: do full re-upddate in case of managed table
                        Return True
                    End If
                End If
            Else
                Return MyBase.ShouldSparseColumnBeUpdated(ua, ce)
            End If
            Return False
        End Function

        ''' <summary>
        ''' m_fTarget is resolved lazily, once per host. It is assigned only after its field opens
        ''' OK, so a failed attempt is retried on the next update.
        ''' </summary>
        Friend Overrides Function Update_PreCellActions_try(ByVal ua As CUpdateArgs) As ETryOpenResult

            Update_PreCellActions_try = ETryOpenResult.OK

            If Update_PreCellActions_try = ETryOpenResult.OK Then
                Dim sp As CSparseDesc_Edit
                'enusfe hosts are set
                sp = m_SparseDesc_Edit
                If sp IsNot Nothing Then 'if first
                    If m_fTarget Is Nothing AndAlso Not IsEiidEmptyOrNothing(m_eiidBoundTo) Then
                        Update_PreCellActions_try = m_eiidBoundTo.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
                        If Update_PreCellActions_try = ETryOpenResult.OK Then
                            Dim fdTarget As CField = m_eiidBoundTo.p_e.p_field(sp.m_fidTarget)
                            If fdTarget IsNot Nothing Then
                                Update_PreCellActions_try = fdTarget.EnsureOpen_try(False)
                            Else
                                ' A host element without the target field makes the update
                                ' Invallid.
                                Update_PreCellActions_try = ETryOpenResult.Invallid
                            End If
                            If Update_PreCellActions_try = ETryOpenResult.OK Then
                                m_fTarget = fdTarget
                            End If
                        End If
                    End If
                    If Update_PreCellActions_try = ETryOpenResult.OK And Not m_fTarget Is Nothing Then
                        'ensure the data is ready
                        Update_PreCellActions_try = m_fTarget.EnsureOpen_try(False)
                        If Update_PreCellActions_try = ETryOpenResult.OK Then
                            Dim e0 As CElement
                            'see if any version change has occurred on the parent element involving this field . If so , rehash the dictionary
                            e0 = m_fTarget.p_eiidParent.p_e
                            ' The X/Y lookup is rebuilt only when the parent element's local
                            ' update version differs from the version last hashed.
                            If e0 IsNot Nothing AndAlso m_iParentLocalUpdateVersion <> e0.p_iLocalUpdateVersion Then
                                m_xEiids = New Hashtable
                                Dim eiid As CEIID
                                Dim sKey As String
                                'process all data in the field referring to changes
                                For Each eiid In m_fTarget.m_zeiidList
                                    sKey = MakeSparseListHashKey(eiid.p_e.p_fval_AgrRef(p_fidX), eiid.p_e.p_fval_AgrRef(p_fidY))
                                    ' Entries missing either axis value give "" and are not
                                    ' hashed. For duplicate X/Y pairs, the first entry in the list
                                    ' wins.
                                    If sKey <> "" Then
                                        If Not m_xEiids.Contains(sKey) Then
                                            m_xEiids.Add(sKey, eiid)
                                        End If
                                    End If
                                Next
                                'mark that we are up to date on this parent
                                m_iParentLocalUpdateVersion = e0.p_iLocalUpdateVersion
                                'schedule full display update
                                InvalidateWholeDisplay()
                            End If
                        End If
                    End If
                End If

            End If
        End Function

#End Region

        Public Overrides ReadOnly Property p_SparseDesc() As CSparseDesc
            Get
                Return m_SparseDesc_Edit
            End Get
        End Property

    End Class

#End Region


End Namespace
