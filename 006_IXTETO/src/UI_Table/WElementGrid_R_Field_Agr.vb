Imports ixteto.UI_General
Imports ixteto.general
Imports ixteto.Element
Imports ixteto.calc
Imports ixteto.GenericUI
Imports ixteto.Store
Imports ixteto.UI_Ref
Imports System.Windows.Forms
Imports ixteto.UI_NodeTree
Imports ixteto.UI_Page
Imports ixteto.Macro
Imports ixteto.Storage
Imports ixteto.Datagrid


Namespace UI_Table
    'There are two display patterns for this type of WTable WidgetElementGrid where a FieldDef is passed in.
    'the element is the root element. It is the elments used to fill the base of the table. For most field
    'typs it is the parent element who has one field. In the case of a field row, the root element is the
    'element on which recursion is to be performed.
    'One-field table - the element is parent and they are the ones bound to the table UI - a row is typically
    'one element on which only one field is visible.
    'Element based tables - uses defaultMainTable
    'In both cases the table should popluate itself with new elements (which are made by default for the story)
    'rather than new elements being context sensitive, selection based and the user choosing what type to make.
    Friend Class WElementGrid_R_Field_Agr
        Inherits WElementGrid_R_Field


        Public Overrides ReadOnly Property p_bCanAddRows() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Fields with a term helper fill their list automatically, so the button repopulates
        ''' instead of adding one row.
        ''' </summary>
        Public Overrides Function GetAddNewBtnText() As String
            Dim fd As CFieldDef = p_fdReal
            If fd IsNot Nothing AndAlso fd.p_termHelper IsNot Nothing Then
                Return "(Re)Populate"
            End If
            Return MyBase.GetAddNewBtnText()

        End Function

        ''' <summary>
        ''' Only items wrapping exactly a CEIID, not a subclass, add a reference. -999 is the index
        ''' drag-drop uses when the drop is not over a row.
        ''' </summary>
        Public Overrides Sub Event_RowListRefMenu_Clicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem)
            If IsType(e.m_SelectedItem, GetType(CRefDropDownItem)) Then
                Dim tr As CRefDropDownItem = CType(e.m_SelectedItem, CRefDropDownItem)
                If tr.m_obj.GetType Is GetType(CEIID) Then
                    m_store.AddRefToMetRefField_val(-999, CType(tr.m_obj, CEIID), Me.p_fieldRealHost, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Nothing happens without both a field definition and a host field. With a term helper the
        ''' list is filled automatically. Otherwise the reference menu is offered, and the base
        ''' add-row runs only when ShowMenu returns False.
        ''' </summary>
        Protected Overrides Sub Event_AddRowClicked()
            Dim b As Boolean = False
            If Not Me.p_fdReal Is Nothing And Not Me.p_fieldRealHost Is Nothing Then
                If p_fdReal.p_termHelper IsNot Nothing Then
                    If Me.p_fieldRealHost.p_bIsVallid Then
                        AutoPopulateRefList(Me.p_fieldRealHost)
                    End If
                Else
                    b = m_EiidRowListDropDown.ShowMenu(m_store, m_env, p_eiidRoot, Me.PointToScreen(c_btnAddNewRow.Location), p_sWinName + ".dropdown")
                    If Not b Then
                        MyBase.Event_AddRowClicked()
                    End If
                End If
            End If

        End Sub

        Friend Overrides Function UpdateDesign_try(ByVal ua As CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
            Dim openresult As ETryOpenResult = ETryOpenResult.OK
            If openresult = ETryOpenResult.OK Then
                openresult = MyBase.UpdateDesign_try(ua, Changed)
            End If
            If openresult = ETryOpenResult.OK Then
                ' The row format follows the bound field definition and is applied only after the
                ' base design update succeeds.
                SetTypedFormatFromBoundFieldDef_Row(p_fdReal)
            End If
            Return openresult
        End Function


        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
        End Sub

        Public Overrides ReadOnly Property p_etIndex() As CElementType
            Get
                ' Rows are indexed by the meta-ref element type, matching p_bIsMetaRefList.
                Return p_db.p_etMetRef
            End Get
        End Property


        Public Overrides ReadOnly Property p_bIsMetaRefList() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Sub New(ByVal store As CStore, ByVal fdList As CFieldDef, ByVal env As IEnv, ByVal objPageContainer As calc.IObj, ByVal dp As EStandardCmdManagerDisplayPolicy, ByVal DisplayStyle As EDisplayStyle, ByVal weight As EWeight)
            MyBase.New(store, fdList, env, objPageContainer, dp, DisplayStyle, weight)
            ' Without this the drag handlers below receive no drops.
            Me.AllowDrop = True
        End Sub

        Public Overrides Function MakeElementRow(ByVal eiid As CEIID) As CRow_Element
            Dim eg As New CRow_Element_ref(Me, eiid)
            Return eg
        End Function

        Public Overrides ReadOnly Property p_BtnRowCreationMode() As GenericUI.ECreationMode
            Get
                Return ECreationMode.Ref
            End Get
        End Property

        Public Overrides Function GetAlternateRowImgIndex(ByVal bShowHeaderText As Boolean) As Integer
            Return 19
        End Function


        Public Overrides Function GetRowImgIndex(ByVal bShowHeaderText As Boolean) As Integer
            Return 13
        End Function

        Protected Overrides Sub Event_DragOver(ByVal iRow As Integer, ByVal e As System.Windows.Forms.DragEventArgs)
            MyBase.Event_DragOver(iRow, e)
            ' Link is offered only when the descriptors come from this store's database and name
            ' an element type the data dictionary knows. During macro playback the database ID is
            ' not compared. Otherwise the effect set by the base is kept.
            If e.Data.GetDataPresent("EiidDescriptor", False) Then
                Dim eiiddescs As CEiidDescriptorList
                eiiddescs = CType(e.Data.GetData("EiidDescriptor", False), CEiidDescriptorList)
                If eiiddescs IsNot Nothing Then
                    Dim DatabaseOK As Boolean = True
                    If Macro.g_MacroManager.p_mode <> CMacroManager.EMode.Playback Then
                        DatabaseOK = eiiddescs.m_sDatabasePsudoGid = m_store.m_sDataBaseID
                    End If
                    If DatabaseOK Then
                        Dim ett As CElementType = m_store.p_dd.GetElementType(eiiddescs.m_uidElementType)
                        If ett IsNot Nothing Then
                            e.Effect = DragDropEffects.Link
                        End If
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub Event_DragDrop(ByVal iRow As Integer, ByVal e As System.Windows.Forms.DragEventArgs)
            MyBase.Event_DragDrop(iRow, e)
            Dim idxInsert As Integer = -999
            If iRow >= 0 Then idxInsert = iRow
            ' The drop is recorded as a macro act before the store changes. Its argument is the
            ' insert index, -999 when the drop is not over a row.
            g_MacroManager.AddActorAct(p_sWinName, "TableDragDrop", True, New CActArg_Int(idxInsert))
            SetExpectedRowAbove(idxInsert)
            m_store.DropShortcutsIntoMetRefField_val(idxInsert, e, Me.p_fieldRealHost, New Action_PostInitialElementCreation_PreSessionClosureHandler(AddressOf EventHandler_Action_PostInitialElementCreation_PreSessionClosure))

        End Sub


        Public Overrides Function GetRowFromGhostEiid(ByVal eiidGhost As CEIID) As CRow
            ' Rows are matched by reference, so an equal but distinct CEIID is not found. Every
            ' row must be a CRow_Element_ref for this loop's conversion to succeed.
            For Each row As CRow_Element_ref In p_Rows
                If row.p_eiidRowHost Is eiidGhost Then
                    Return row
                End If
            Next
            Return Nothing
        End Function

        Public Function IsEiidShortcutInList(ByVal eiid As CEIID) As Boolean
            Return Not GetRowFromGhostEiid(eiid) Is Nothing
        End Function

    End Class

End Namespace
