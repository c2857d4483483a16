' Carries out the element grid's user commands: double-click handling, column properties,
' minimizing, freezing and deleting columns, clipboard copy, cut and paste, file export, browsing
' to rows, and commit or uncommit of the selected rows. Most commands read the current selection
' through GetSelectedRows, GetSelectedCols or the selected block, check the edit mode or write
' permissions, and then hand the work to the store (m_store), to element helpers or to base-grid
' methods. Changes to data go through a store transaction or a store delete call. Changes to the
' view end with Event_ViewChanged or OnSavableViewChange. Clipboard writes build one DataObject
' holding element images, a value array and a plain-text version, so a paste can prefer the
' richest format present.
Imports IXTETO.Element
Imports IXTETO.UI_General
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.UI_Page
Imports IXTETO.UI_IntegralDd
Imports IXTETO.UI_User
Imports IXTETO.GenericUI

Namespace UI_Table
    Partial Friend Class WElementGrid
        Inherits WEGrid
        Implements IKeyboard

        ''' <summary>
        ''' Header double-clicks open the column properties, while row-header double-clicks either
        ''' refit row heights (on the resize handle) or browse to the row's element. The base
        ''' handler always runs first.
        ''' </summary>
        Protected Overrides Sub Event_DoubleClick(ByVal GridPanel As CDataGrid.EGridPanel, ByVal e As IXTETO.Datagrid.CEventArgs_Item)
            MyBase.Event_DoubleClick(GridPanel, e)
            Select Case GridPanel
                Case CDataGrid.EGridPanel.ColHeader
                    Dim ce As CColumn_Element = p_colElement(e.m_iCol)
                    If ce IsNot Nothing Then
                        ' If col is Minimized run event HAndles do the resizing with align to visible edge. We need to check here to 
                        ' sparate the special condition for minimized col double clicks.
                        If ce.p_MinimizedState = EMinimizedState.MAximized Then
                            ' Minimized columns are skipped here because the base handler deals
                            ' with their double-clicks; only a maximized column opens the
                            ' properties dialog.
                            ColumnProperties_val(ce)
                        End If
                    End If
                Case CDataGrid.EGridPanel.RowHeader
                    If e.m_bHeightRessizeHandle Then
                        Dim row As IXTETO.Datagrid.CRow = p_Row(e.m_iRow)
                        If row IsNot Nothing Then
                            Dim theRowColl As New Collection
                            ' A double-click on a selected row refits every selected row, while a
                            ' click on an unselected row refits just that one.
                            If row.m_bSelected Then
                                theRowColl = GetSelectedRows()
                            Else
                                theRowColl.Add(row)
                            End If
                            ' The level returned here must be passed back to ResumeDisplayUpdates,
                            ' so that updates are held for the whole loop rather than per row.
                            Dim iDisableLevel As Integer = SuspendDisplayUpdates()
                            For Each row In theRowColl
                                ' ESetHeight.allways makes each row recompute its height from its
                                ' contents even if a height is already set.
                                row.RedoContentsHeight(IXTETO.Datagrid.ESetHeight.allways)
                            Next
                            ResumeDisplayUpdates(iDisableLevel, EResumeAtZeroPolicy.IfMissed)
                        End If
                    Else
                        ' this should be the status bar run by handles
                        BrowseToRowsElement_val(e.m_iRow)
                    End If
            End Select

        End Sub
        ''' <summary>
        ''' Opens the property editor for one column if the current edit mode allows it, otherwise
        ''' shows a message; returns the editor's result, or OK when editing was refused.
        ''' </summary>
        Private Function ColumnProperties_val(ByVal ce As CColumn_Element) As EOpenResult
            Dim eRes As EOpenResult = EOpenResult.OK
            Dim bCanEdit As Boolean = False
            ' Hard (storage-bound) columns need the Storage bit in m_EditMode, and all other
            ' columns need the View bit; the mode is a flag set, so both bits may be on at once.
            If ce.p_bIsHard Then
                bCanEdit = (m_EditMode And UI_General.EEditMode.Storage) <> 0
            Else
                bCanEdit = (m_EditMode And UI_General.EEditMode.View) <> 0
            End If
            If bCanEdit Then
                eRes = UserEditProperties_val(ce.p_ViewItem_EV, ce, Nothing)
                ' The view is signalled as changed after any edit attempt, whatever eRes the
                ' editor returned.
                Event_ViewChanged()
            Else

                modUI_General.MyMsgBox("Change view modes before trying to edit the structure.", MsgBoxStyle.OkOnly, "Can not perform structural edits in 'normal' mode.", Nothing)
            End If
            Return eRes
        End Function


        Public Overrides Sub Event_ColumnAboutToBeMaximixed(ByVal col As Datagrid.CColumn)
            MyBase.Event_ColumnAboutToBeMaximixed(col)
            ' Marks the column for refresh so that its contents are brought up to date when it is
            ' shown again at full width.
            MarkColInNeedOfUpdate(col)
        End Sub
        Private Sub Cmd_MaximizeAllColumns()
            MaximizeAllColumns()
            ' After all columns are restored, the store is told to refresh, and the view is
            ' flagged as needing to be saved.
            m_store.OnUpdate_Val(ERecalculateInstruction.Refresh, Nothing)
            OnSavableViewChange()
        End Sub
        Private Sub Cmd_MinimizeColumns()
            Dim colMinimized As Collection = GetSelectedCols()
            If colMinimized IsNot Nothing Then
                ' The first pass refuses the whole request if any selected column carries a quick
                ' filter, so either all selected columns are minimized or none are.
                Dim bDontMinimize As Boolean = False
                For Each col As CColumn In colMinimized
                    If IsQuickFiltered(col.m_ind) Then
                        bDontMinimize = True
                        Exit For
                    End If
                Next
                If Not bDontMinimize Then
                    For Each col As CColumn In colMinimized
                        If Not IsQuickFiltered(col.m_ind) Then
                            MinimizeColumn(col.p_idPermanent)
                            ' The savable-view notice is raised once for each column that is
                            ' minimized, not once for the whole batch.
                            OnSavableViewChange()
                        End If
                    Next
                Else
                    modUI_General.MyMsgBox("Can not minimize columns with active quick filters.", MsgBoxStyle.OkOnly, "Unable to minimize columns.", Nothing)
                End If
            End If
        End Sub
        Private Sub Cmd_FreezeColumn()

            Dim colFreeze As Collection = GetSelectedCols()
            ' Freezing needs exactly one selected column; the assert reports other counts, and the
            ' If makes them a silent no-op.
            gAssert(colFreeze.Count = 1, "")
            If colFreeze.Count = 1 Then
                Dim col As IXTETO.Datagrid.CColumn = colFreeze.Item(1)
                gAssert(col IsNot Nothing, "")
                If col IsNot Nothing Then
                    FreezeColumn(col)
                    Event_ViewChanged()
                End If
            End If
        End Sub
        Private Sub Cmd_UnFreezeColumn()
            Dim colFreeze As Collection = GetSelectedCols()
            ' Unlike freezing, there is no assert here, so a selection that is not a single column
            ' simply does nothing.
            If colFreeze.Count = 1 Then
                Dim col As IXTETO.Datagrid.CColumn = colFreeze.Item(1)
                gAssert(col IsNot Nothing, "")
                If col IsNot Nothing Then
                    UnFreezeColumns(col)
                    Event_ViewChanged()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Opens column properties only when exactly one column is selected; other counts are
        ''' asserted and then ignored.
        ''' </summary>
        Private Sub Cmd_ColumnProperties_Validator()
            Dim colProps As Collection = GetSelectedCols()
            gAssert(colProps.Count = 1, "")
            If colProps.Count = 1 Then
                Dim ce As CColumn_Element = colProps.Item(1)
                gAssert(ce IsNot Nothing, "")
                If ce IsNot Nothing Then
                    ColumnProperties_val(ce)
                End If
            End If
        End Sub
        Friend Overrides Function MakeNewColumn(ByVal skey As String, ByVal idPermanent As Integer, ByVal coldesc As CColDesc, ByVal context As Object) As Datagrid.CColumn
            ' Factory used by the base grid; context must be a CViewItem_Column_EV or Nothing,
            ' because CType raises InvalidCastException for any other type.
            Return New CColumn_Element(skey, coldesc, idPermanent, Me, CType(context, CViewItem_Column_EV))
        End Function

        ''' <summary>
        ''' Checks the edit mode and the column's view-item type, then either deletes the bound hard
        ''' property through mod_IntegralDD or, after a Yes/No prompt, removes the grid column. Any
        ''' refusal is shown as one message at the end.
        ''' </summary>
        Private Function DeleteElementColumn_val(ByVal ce As CColumn_Element) As EOpenResult
            Dim eRes As EOpenResult = EOpenResult.OK
            Dim eMsg As String = ""
            Dim eTitle As String = ""

            ' The checks are ordered: Normal mode refuses everything, hard columns then need the
            ' Storage bit, and other columns need the View bit. An empty eMsg means the deletion
            ' may go ahead.
            If m_EditMode = EEditMode.Normal Then
                eMsg = "Change design mode and try again."
                eTitle = "Can not edit structure in 'normal' mode."
            ElseIf ce.p_bIsHard Then
                If (m_EditMode And UI_General.EEditMode.Storage) = 0 Then
                    eMsg = "The storage structure can only be edited in the left hand table."
                    eTitle = "Can not edit storage structure in the right hand panel."
                End If
            ElseIf (m_EditMode And UI_General.EEditMode.View) = 0 Then
                eMsg = "Change the view mode to 'Edit Views' before editing the view structure."
                eTitle = "Can not edit view structure in this mode."
            End If
            Dim bUserQuery As Boolean = False
            If eMsg = "" Then
                Select Case ce.p_ViewItem_EV.p_ViewItemType
                    Case EViewItemType.ev_bound_child, EViewItemType.ev_bound_child_sublist, EViewItemType.ev_bound_child_calclist
                        Dim bDoDeletion As Boolean = False
                        ' A bound column with a property definition deletes that hard property
                        ' from the store for the row set. One without a definition falls back to
                        ' asking the user and deleting just the grid column.
                        If ce.p_pdBound IsNot Nothing Then
                            If (ce.p_pdBound.p_Flags And EPropDefFlags.NonDeletable) = 0 Then

                                ' This is the only call that changes eRes, so a refused deletion,
                                ' a declined prompt or a grid-only deletion all still return OK.
                                eRes = mod_IntegralDD.DeleteHardProperty_val(m_store, p_etSetAsRow, ce.p_pdBound, mod_IntegralDD.EDeleteCompTargetType.Yes, EWithUserWarning.Yes)
                                bDoDeletion = True
                            Else
                                eTitle = "Failed"
                                eMsg = "Column '" & ce.m_sLabel & "' can not be deleted."
                            End If
                        Else
                            bUserQuery = True
                        End If
                    Case EViewItemType.ev_calc
                        bUserQuery = True
                    ' Column types other than bound-child and calc are never deletable from the
                    ' grid.
                    Case Else
                        eMsg = "Can not delete column '" & ce.m_sLabel & "'"
                        eTitle = "Warning"
                End Select
            End If

            If eMsg = "" Then
                If bUserQuery Then
                    ' Calc columns and bound columns without a property definition only lose their
                    ' grid column, by index, once the user answers Yes.
                    If MyMsgBox("Do you want to delete column '" & ce.m_sLabel & "' ?", MsgBoxStyle.YesNo, "Are you sure?", Nothing) = MsgBoxResult.Yes Then
                        DeleteColumn(ce.m_ind)
                    End If
                End If
            End If

            ' A single exit point shows whichever validation or failure message was collected
            ' above.
            If eMsg <> "" Then
                MyMsgBox(eMsg, MsgBoxStyle.OkOnly, eTitle, Nothing)
            End If
            Return eRes
        End Function
        ''' <summary>
        ''' Deletes each selected column in turn and stops at the first non-OK result, so columns
        ''' after a failed hard-property deletion are left untouched.
        ''' </summary>
        Private Function DeleteSelectedElementColoumns_val() As EOpenResult
            Dim eRes As EOpenResult = EOpenResult.OK
            Dim colCols As Collection = GetSelectedCols()
            If colCols IsNot Nothing Then
                ' The For Each casts every selected column to CColumn_Element; a column of another
                ' type would raise an InvalidCastException.
                For Each ce As CColumn_Element In colCols
                    eRes = DeleteElementColumn_val(ce)
                    If eRes <> EOpenResult.OK Then Exit For
                Next
            End If
            Return eRes
        End Function

        Private Sub Cmd_DeleteSeltedColumns()
            gAssert(m_store IsNot Nothing, "")
            If DeleteSelectedElementColoumns_val() = EOpenResult.OK Then
                ' The recalculation and view refresh run only if every deletion returned OK and
                ' the grid is still valid afterwards.
                If p_bIsVallid() Then
                    m_store.RecalculateAccordingToUserPolicy_val(False)
                    Event_ViewChanged()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Collects the property markers of all columns except the one whose property name matches
        ''' sExcludeName, ignoring case, keyed by the lower-cased marker.
        ''' </summary>
        Friend Function MakeListOfUsedMarkers(ByVal sExcludeName As String) As Collection
            Dim colMarkers As New Collection
            For Each ce As CColumn_Element In p_zColumns
                If ce.p_sPropertyName.ToLower <> sExcludeName.ToLower Then
                    ' Markers must be unique regardless of case, because Collection.Add raises an
                    ' error when the same key is added twice.
                    colMarkers.Add(ce.p_sPropertyMarker, ce.p_sPropertyMarker.ToLower)
                End If
            Next
            Return colMarkers
        End Function
        Private Sub Cmd_DontAddSublist()
            gStop()
        End Sub
        ''' <summary>
        ''' Each call hands out a property-definition id one below the previous one. For example, if
        ''' the field holds -3, the call stores and returns -4.
        ''' </summary>
        Protected Function GetNextPropertyDefId() As Integer
            m_idPropDef_LowestSoFar -= 1
            Return m_idPropDef_LowestSoFar
        End Function
        ' OK Err Miss(=> Invallid) task Pending
        Private Function MoveSelectedElementListToClipboard_try(ByVal strength As EImgStength) As ETryOpenResult
            ' For each selected row, makes sure its element is occupied and open, takes a deep
            ' image of it at the requested strength, and adds its values to a value array and a
            ' text line. The clipboard is written only if every row succeeded.
            Dim ETorRes As ETryOpenResult = ETryOpenResult.OK
            Dim cols As Collection = GetSelectedRows()
            ' With no rows selected nothing is written, and GeneralFailure is returned.
            If cols.Count > 0 Then
                Dim colImg As New Collection
                Dim colEiid As New Collection
                ' The value array is indexed (column, row) and sized to include minimized columns,
                ' so its first dimension matches every column of the grid.
                Dim aValues(p_iNumColumns(CDataGrid.EIncludeMinimzed.Yes) - 1, cols.Count - 1) As CValueString
                Dim iCount As Integer = 0
                Dim aString(cols.Count - 1) As String
                ' Loop thru all Elements that contain at least one selected cell.
                For Each rowE As CRow_Element In cols
                    ' 1st: Accumulate information from elements for storage in the clipboard
                    ' ----- Add a eiid  
                    Dim eiid As CEIID = rowE.p_eiidIndex
                    ' Any non-OK result from ensuring the element is present or open jumps past
                    ' the clipboard write, and that result becomes the return value.
                    ETorRes = eiid.EnsureOccupied_try(Nothing, Nothing)
                    If ETorRes <> ETryOpenResult.OK Then GoTo _Exit_function
                    ETorRes = eiid.p_e.EnsureOpen_try(True)
                    If ETorRes <> ETryOpenResult.OK Then GoTo _Exit_function
                    ' ----- inclusive Ignore setting
                    Dim eiimg As New CElementImg(eiid.p_e, EImgDepth.Deep, strength, Nothing)
                    eiimg.AssertImageStrength(strength)
                    colImg.Add(eiimg)
                    ' 2nd Clipboard Data: All Values as strings for text version
                    aString(iCount) = ""
                    ' The flag passed here is True for every row except the last, so the routine
                    ' knows whether another row follows in the text.
                    AddRowToValueArrayAndStrings(rowE, aValues, iCount, aString(iCount), (iCount + 1 < cols.Count), vbTab, 0, -1)
                    iCount += 1
                Next
_Exit_function:
                ' The row strings are joined with no separator, so any line breaks must already be
                ' part of each row's text.
                Dim MultiLineString As String = String.Join("", aString)
                If ETorRes = ETryOpenResult.OK Then
                    ' Create new data object
                    Dim data As New DataObject
                    ' Set the data to the clipboard after emptying the clipboard.
                    m_store.WriteElementImgListIntoDataobject(p_db, colImg, data)
                    PuValueArrayIntoDataObject(p_db, aValues, data)
                    data.SetData(DataFormats.Text, MultiLineString)
                    Clipboard.SetDataObject(data)
                End If
            Else
                Return ETryOpenResult.GeneralFailure
            End If
            Return ETorRes
        End Function

        Private ReadOnly Property p_colElement(ByVal iCol As Integer) As CColumn_Element
            Get
                Return CType(p_Col(iCol), CColumn_Element)
            End Get
        End Property
        Private ReadOnly Property p_colElement(ByVal spid As String) As CColumn_Element
            Get
                Return CType(p_Col(spid), CColumn_Element)
            End Get
        End Property
        ''' <summary>
        ''' Wraps the clipboard copy and retries it inside a read session when the first attempt
        ''' reports NoReadableSession. Returns True only for a final OK result.
        ''' </summary>
        Private Function MoveSellectedElementsToClipboard_Val(ByVal strength As EImgStength) As Boolean
            Dim etres As ETryOpenResult = MoveSelectedElementListToClipboard_try(strength)
            If etres = ETryOpenResult.NoReadableSession Then
                Dim iSession As Integer = m_store.m_dbs.StartReadSession_att
                ' The session id is mapped to a try-result; only an OK session leads to a retry,
                ' and only while the grid is still valid.
                etres = idSessionToTor(iSession)
                If etres = ETryOpenResult.OK Then
                    If p_bIsVallid() Then
                        etres = MoveSelectedElementListToClipboard_try(strength)
                    Else
                        etres = ETryOpenResult.Invallid
                    End If
                    ' A failure to end the read session overrides the retry result with
                    ' Disconnected.
                    If Not m_store.m_dbs.EndReadSession_att(iSession) Then etres = ETryOpenResult.Disconnected
                End If
            End If
            ' Only results that map to GeneralFailure produce the message; other failures return
            ' False silently.
            If TorToEor(etres) = EOpenResult.GeneralFailure Then
                MyMsgBox("The data may have been changed on another machine.", MsgBoxStyle.OkOnly, "Unable to put row in clipboard.", Nothing)
            End If
            Return etres = ETryOpenResult.OK
        End Function
        ' Plane B.
        ' Fancy Pasting Of Fields
        Private Function ApplyValueArrayToSelectedBlockViaTransactions_val(ByVal aValues(,) As CValueString, _
                                                                           ByVal ValueTypes As EValueTypes) As Boolean

            ' Pastes a value array into the pseudo-selected block as one store transaction and
            ' returns whether the commit succeeded; an empty block returns True without touching
            ' the store.
            Dim rect As Rectangle = GetPseudoSelectedBlock()
            If rect.Width > 0 And rect.Height > 0 Then
                Dim bFieldSetSucceded As Boolean
                Dim iHoriz As Integer
                Dim iVert As Integer
                Dim iXstart As Integer = rect.X
                Dim iXend As Integer
                Dim iYstart As Integer = rect.Y
                Dim iWidth As Integer = rect.Width
                Dim iHeigth As Integer = rect.Height
                Dim iValueArrayWidth As Integer = aValues.GetLength(0)
                Dim iValuearrayHeigth As Integer = aValues.GetLength(1)
                ' When a single cell is selected, the target grows to the size of the pasted
                ' array, clipped at the grid edge. For example, a 3-wide array pasted at column 8
                ' of a 10-column grid gets width 10 - 8 = 2.
                If iWidth = 1 And iHeigth = 1 Then
                    If iValueArrayWidth > 1 Then
                        iWidth = iValueArrayWidth
                        If iXstart + iWidth > p_iNumColumns(CDataGrid.EIncludeMinimzed.Yes) Then
                            iWidth = p_iNumColumns(CDataGrid.EIncludeMinimzed.Yes) - iXstart
                        End If

                    End If
                    If iValuearrayHeigth > 1 Then
                        iHeigth = iValuearrayHeigth
                        If iYstart + iHeigth > p_iNumRows Then
                            iHeigth = p_iNumRows - iYstart
                        End If
                    End If
                End If
                iXend = iXstart + iWidth - 1
                Dim iYend As Integer = iYstart + iHeigth - 1
                Dim iValueArrayX As Integer = 0
                Dim iValueArrayY As Integer = 0
                bFieldSetSucceded = False
                Dim ServerErrorMSg As String = ""
                Dim sError As String = ""
                ' All field changes are gathered into one transaction and committed together at
                ' the end.
                Dim tran As CTransaction = m_store.Transaction_Open
                For iVert = iYstart To iYend
                    Dim rowI As CRow_Element = Me.p_RowEllement(iVert)
                    ' Rows that are not visible are skipped without advancing the source row, so
                    ' hidden rows do not use up pasted rows.
                    If rowI.p_bIsVisible Then ' No Real visibility test exists. HiddenFilterings only
                        iValueArrayX = 0
                        For iHoriz = iXstart To iXend
                            Dim colI As CColumn_Element = Me.p_colElement(iHoriz)
                            Dim eiid As CEIID = rowI.p_eiidRowHost
                            ' Only bound-child columns take values; other columns still advance
                            ' the source column index, so the pasted columns stay aligned with the
                            ' grid columns.
                            If colI.p_ViewItem_EV.p_ViewItemType = EViewItemType.ev_bound_child Then
                                Dim value As CValueString = aValues(iValueArrayX, iValueArrayY)
                                If value IsNot Nothing Then
                                    If ValueTypes = EValueTypes.Str Then
                                        ' 1 st Convert from string.
                                        sError = ""
                                        ' Text pastes turn the string into a typed value using the
                                        ' column's own text parser; any parse error in sError is
                                        ' not checked here.
                                        value.m_value = colI.GetValueFromText(m_store, value.m_sVal, sError)
                                    End If
                                    Dim ceBoundChild As CViewItem_Column_EV_Bound_Child = CType(colI.p_ViewItem_EV, CViewItem_Column_EV_Bound_Child)
                                    ' Read-only properties are left unchanged, and no transaction
                                    ' action is added for them.
                                    If (ceBoundChild.m_pdBound.p_Flags And calc.EPropDefFlags.OnlyRead) = 0 Then
                                        ' Else field is not settable
                                        Dim fieldImage As New CFieldImg(eiid.p_e.p_field(ceBoundChild.m_pdBound.p_id), EImgDepth.None, EImgStength.Stronge)
                                        bFieldSetSucceded = False
                                        ' Id the value is not of the propper type a weak field is used.
                                        If fieldImage.SetWithObject(value.m_value, IXTETO.Element.CFieldImg.EStrictness.High) Then
                                            tran.AddAction_ChangeFields(eiid, fieldImage)
                                            bFieldSetSucceded = True
                                        ElseIf ValueTypes = EValueTypes.Obj Then
                                            ' Only if not txt
                                            ' The value is not of the proper type.
                                            ' Try to make it weak
                                            Dim o_value As Object
                                            ' 1 st Convert from string.
                                            sError = ""
                                            o_value = colI.GetValueFromText(m_store, value.m_sVal, sError)
                                            If sError = "" Then
                                                If fieldImage.SetWithObject(o_value, IXTETO.Element.CFieldImg.EStrictness.Low) Then
                                                    tran.AddAction_ChangeFields(eiid, fieldImage)
                                                    bFieldSetSucceded = True
                                                End If
                                            End If
                                        End If
                                        ' If anythings failed Set empty(prev behavior compatible)
                                        If Not bFieldSetSucceded Then
                                            If fieldImage.SetWithNullValue() Then
                                                tran.AddAction_ChangeFields(eiid, fieldImage)
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                            iValueArrayX += 1
                            ' Source indices wrap around, so a smaller array is tiled across a
                            ' larger block. For example, a 2-wide array over 4 columns gives v0,
                            ' v1, v0, v1.
                            If iValueArrayX >= iValueArrayWidth Then iValueArrayX = 0
                        Next
                        iValueArrayY += 1
                        If iValueArrayY >= iValuearrayHeigth Then iValueArrayY = 0
                    End If
                Next
                ' If the commit fails, the transaction is abandoned, and the function returns
                ' False.
                Return m_store.Transaction_Commit_Att_Vali(tran, EVolume.Quiet, ServerErrorMSg, CStore.ECommitFailureResponse.AbandonTransaction).p_NRC = eNRC.OK
            End If
            Return True
        End Function
        Private Sub Cmd_Paste()
            Dim cols As Collection = GetSelectedRows()
            Dim colCol As Collection = GetSelectedCols()
            ' With no block, no columns and at most one row selected, a paste inserts new rows
            ' from the clipboard; otherwise the values are written into the selected cells.
            If Not p_bIsBlockSelected And colCol.Count = 0 And cols.Count <= 1 Then
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Cmd_InsertRowAtSelection_Validator(ECreationMode.ClipBoard, Nothing, Nothing)
            ElseIf p_bIsBlockSelected Or cols.Count > 0 Or colCol.Count > 0 Then
                ' A value array on the clipboard is preferred over plain text; it is applied as
                ' objects, while text is applied as strings to be parsed per column.
                If IsValueArrayOnClipboard() Then
                    Dim aValues(,) As CValueString = ReadValueArrayFromClipboar(p_db)
                    ' An array with no columns is ignored, so nothing is applied.
                    If aValues.GetLength(0) > 0 Then
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        ApplyValueArrayToSelectedBlockViaTransactions_val(aValues, EValueTypes.Obj)
                    End If
                ElseIf IsTextOnClipboard() Then
                    Dim aValues(,) As CValueString = ReadValueArrayFromTextOnClipboard(p_db)
                    If aValues.GetLength(0) > 0 Then
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        ApplyValueArrayToSelectedBlockViaTransactions_val(aValues, EValueTypes.Str)
                    End If
                End If
            End If
        End Sub
        Private Sub Cmd_Copy_Val()
            Dim cols As Collection = GetSelectedRows()
            Dim colCol As Collection = GetSelectedCols()
            ' A pseudo-selected block is copied as a rectangle of cells. Whole-row selections with
            ' no columns are copied as weak element images, and any other selection copies
            ' nothing.
            If p_bIsPseudoBlockSelected Then
                WriteRectToClipboard(GetPseudoSelectedBlock)
            ElseIf cols.Count > 0 And (colCol.Count = 0) Then
                MoveSellectedElementsToClipboard_Val(EImgStength.Week)
            End If
            ReviewCommandEnabling()
        End Sub
        Private Sub Cmd_Cutt_MightWrite()
            ' Cutting needs data write permission, which the store may ask the user to confirm.
            If m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then
                Dim cols As Collection = GetSelectedRows()
                If cols.Count > 0 Then
                    ' Records the selected rows by their local instance key before copying, so the
                    ' selection can be checked again afterwards.
                    Dim hResentSelection As New cHashTable
                    For Each re As CRow_Element In cols
                        hResentSelection.Add(re.p_eiidRowHost, re.p_eiidRowHost.p_sLocalInstKey)
                    Next
                    ' The copy uses strong images because the rows are about to be deleted.
                    If MoveSellectedElementsToClipboard_Val(EImgStength.Stronge) Then
                        ' Paranoid check. Make no del if selection changed.
                        cols = GetSelectedRows()
                        ' Rows are deleted only if the selection after the copy has the same count
                        ' and the same keys as before; any change cancels the deletion.
                        If cols.Count = hResentSelection.Count Then
                            Dim bSelecionChanged As Boolean = False
                            For Each re As CRow_Element In cols
                                If Not hResentSelection.ContainsKey(re.p_eiidRowHost.p_sLocalInstKey) Then
                                    bSelecionChanged = True
                                    Exit For
                                End If
                            Next
                            If Not bSelecionChanged Then
                                ' Only in this case should you delete the selected rows.
                                If MoveSelectedElementListToClipboard_try(EImgStength.Stronge) = ETryOpenResult.OK Then
                                    Cmd_DeleteSelectedElementRows_Validator()
                                End If
                            End If
                        End If
                    End If

                End If
                ReviewCommandEnabling()
            End If

        End Sub
        Private Sub Cmd_WriteElementToLocalDisk_Validator()
            If m_store.AffirmWritePermissions(EUserPermissions.none, CStore.EReviewWithUser.Yes) Then
                Dim cols As Collection = GetSelectedRows()
                ' Dumping to a local file works only with exactly one selected row that has a host
                ' element id.
                If cols.Count = 1 Then
                    Dim re As CRow_Element = cols.Item(1)
                    If re.p_eiidRowHost IsNot Nothing Then
                        Dim eiid As CEIID = re.p_eiidRowHost
                        m_store.Att_DumpElementToFile_Validator(eiid, CStore.ELocalityPolicy.ForceToWeek, FindForm, EVolume.Load)
                    End If
                End If
            End If

        End Sub


        Private Sub Cmd_SaveAsCSV()
            ExportAs("CSV(*.csv)|*.csv", ",")
        End Sub


        Private Sub Cmd_SaveAsTSV()
            ExportAs("Text(*.txt)|*.txt", vbTab)
        End Sub
        ''' <summary>
        ''' Asks the user for a path, renders every column and row into text with the given
        ''' separator, and writes it to the file. The path is remembered only after a successful
        ''' write.
        ''' </summary>
        Private Sub ExportAs(ByVal sFilter As String, ByVal sSeparator As String)
            Dim sPath As String = GetStandardFileNameFromUser(sFilter, "LastFilePath", EFileStreamType.Write, FindForm, "")

            If sPath <> "" Then
                Dim aValue(,) As CValueString
                Dim sText As String
                ' The rectangle spans the whole grid, from column 0 and row 0 over all p_zColumns
                ' and p_Rows.
                If MakeRectIntoValueArrayAndStringArray(New Rectangle(0, 0, Me.p_zColumns.Count, Me.p_Rows.Count), aValue, sText, sSeparator) Then
                    Dim bOK As Boolean = True
                    Try
                        ' Passing False for append replaces any existing file at that path.
                        My.Computer.FileSystem.WriteAllText(sPath, sText, False)
                    Catch ex As System.Exception
                        bOK = False
                        ' Write errors are reported to the user and stop the path from being
                        ' saved.
                        MyMsgBox(SafeExMsg(ex, "Internal Error."), MsgBoxStyle.OkOnly, "Error writing '" & sPath & "'", Nothing)
                    End Try
                    If bOK Then
                        SaveStandardFilePathToRegistry(sPath)
                    End If
                End If
            End If
        End Sub
        Private Sub Cmd_ReaplyFilters_Val()
            ReaplyFilters_Val()
        End Sub
        ''' <summary>
        ''' Hands browsing to the containing grid when there is one; a standalone grid raises its
        ''' own double-click-on-element event.
        ''' </summary>
        Friend Sub BrowseToRowsEiid(ByVal eiid As IXTETO.Element.CEIID)
            If m_egContainer IsNot Nothing Then
                m_egContainer.BrowseToRowsEiid(eiid)
            Else
                Me.OnEiidDblClicked(eiid)
            End If
        End Sub
        Friend Sub BrowseToRowsElement_val(ByVal iRow As Integer)
            ' Row indices with no row are ignored.
            If p_Row(iRow) IsNot Nothing Then
                BrowseToRowsEiid(p_RowEllement(iRow).p_eiidRowHost)
            End If
        End Sub
        Friend Sub Cmd_BrowseToSelectedElement_Validator()
            Dim row As IXTETO.Datagrid.CRow = Nothing
            Dim cols As Collection = GetSelectedRows()
            ' A single selected row is used first; failing that, a block selection one row high
            ' supplies its top row.
            If cols.Count = 1 Then
                row = cols.Item(1)
            Else
                ' single select in root:
                If p_rectSelectedBlock.Height = 1 And p_rectSelectedBlock.Width > 0 Then
                    row = p_Row(p_rectSelectedBlock.Top)
                End If
            End If
            If row IsNot Nothing Then
                BrowseToRowsElement_val(row.p_index)
            Else
                modUI_General.MyMsgBox("Before trying to browse to a row select it by clicking on its row header (darkened cell at the left hand side)", MsgBoxStyle.OkOnly, "No row is selected.", Nothing)
            End If
        End Sub
        Private Sub Cmd_AddLocationToLocations_Val()
            Dim cols As Collection = GetSelectedRows()
            If cols.Count = 1 Then
                Dim rowe As CRow_Element = cols.Item(1)
                m_store.AddLocationToLocationsMenu_Att_Val(rowe.p_eiidRowHost, FindForm)
            End If
        End Sub
        Private Sub Cmd_Request_Scratch()
            Dim cols As Collection = GetSelectedRows()
            If cols.Count = 1 Then
                Dim rowe As CRow_Element = cols.Item(1)
                Me.m_store.AddNewScratch(rowe.p_eiidRowHost)
            End If
        End Sub
        Private Sub Cmd_TogleColumnFilters()
            SetFeedBackFlag(FBrabeVikFeatureFlags.QuickFilter)
            ' Toggles the column filters on or off, then sets the toolbar button to the state the
            ' grid actually ended in.
            If Me.p_IsColumnFiltersDeployed Then
                Cmd_DissableColFilters_Validator(Me.m_store)
            Else
                Cmd_EnableColFilters_Validator(Me.m_store)
            End If
            m_CmdManager(EFlatListToolBarindex.ColumnFilters) = Me.p_IsColumnFiltersDeployed
        End Sub

        Private Sub Cmd_TogleRowHeaderText()
        End Sub

        Public Sub Cmd_Commit()
            ' Display updates and selection clearance are suspended so the selection survives the
            ' commit; they are resumed in reverse order.
            Dim iDisabled1 As Integer = SuspendDisplayUpdates()
            Dim iDisabled3 As Integer = SuspendSelectionClearance()
            Dim cols As Collection = GetSelectedRows()
            ' Acts only when whole rows are selected and no columns are selected, passing the host
            ' element ids of those rows to CElement.
            If p_iNumSelectedCols = 0 And cols.Count > 0 Then
                Dim colEiids As New Collection
                For Each rowE As CRow_Element In cols
                    colEiids.Add(rowE.p_eiidRowHost)
                Next
                CElement.DoCmd_CommitEiids_val(m_store, colEiids)
            End If
            InvalidateWholeDisplay()
            ResumeSelectionClearance(iDisabled3, EResumeAtZeroPolicy.IfMissed)
            ' Display updates resume with the Allways policy, while selection clearance resumes
            ' with IfMissed.
            ResumeDisplayUpdates(iDisabled1, EResumeAtZeroPolicy.Allways)
        End Sub

        ''' <summary>
        ''' Mirrors Cmd_Commit: it uses the same selection rule and the same suspend and resume
        ''' bracketing, but uncommits the selected rows' elements.
        ''' </summary>
        Public Sub Cmd_Uncommit()
            Dim iDisabled1 As Integer = SuspendDisplayUpdates()
            Dim iDisabled3 As Integer = SuspendSelectionClearance()
            Dim cols As Collection = GetSelectedRows()
            If p_iNumSelectedCols = 0 And cols.Count > 0 Then
                Dim colEiids As New Collection
                For Each rowE As CRow_Element In cols
                    colEiids.Add(rowE.p_eiidRowHost)
                Next
                CElement.DoCmd_UncommitEiids_val(m_store, colEiids)
            End If
            InvalidateWholeDisplay()
            ResumeSelectionClearance(iDisabled3, EResumeAtZeroPolicy.IfMissed)
            ResumeDisplayUpdates(iDisabled1, EResumeAtZeroPolicy.Allways)
        End Sub


    End Class

End Namespace
