Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_Table
Imports IXTETO.UI_Commands
Imports IXTETO.Datagrid
Imports Xunit

''' <summary>
''' A root table in the main window, used through its commands as the menus and keys run them,
''' after connecting from the System menu as a user does.
''' </summary>
Public Class TableGridTests
    Private Const k_uidRow As Long = 7740001
    Private m_w As GenericUI.WMain
    Private m_sFolder As String
    Private m_sFileName As String

    ''' <summary>
    ''' Continues the evaluation, confirms the program's own dialogs and types m_sFileName into a
    ''' file dialog.
    ''' </summary>
    Private Function AnswerDialogs() As Timer
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If TypeOf f Is WActivationOptionsDlg Then
                                       f.BeginInvoke(New Action(AddressOf CType(f, WActivationOptionsDlg).c_btnContinue.PerformClick))
                                   ElseIf TypeOf f Is UI_General.WGenericDlg AndAlso f.Visible Then
                                       CType(f, UI_General.WGenericDlg).DoOkClicked()
                                   ElseIf f.Modal AndAlso f.AcceptButton IsNot Nothing AndAlso f.Visible Then
                                       FindDescendants(f).OfType(Of ComboBox).First(Function(cb) cb.DropDownStyle = ComboBoxStyle.DropDown).Text = m_sFileName
                                       f.AcceptButton.PerformClick()
                                   Else
                                       Continue For
                                   End If
                                   Exit For
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Makes database Fruit with the table Fruits (Name, Qty) holding Apple 3, Banana 5 and
    ''' Cherry 7, and connects to it.
    ''' </summary>
    Private Function Connect() As WElementGrid
        m_sFolder = modTestApp.InitAppData()
        m_w = New GenericUI.WMain
        m_w.Show()
        Dim store As CStore = m_w.g_store
        Assert.True(store.CreateNewDatabase_Att(New Storage.CGrandPath(m_sFolder & "/", Storage.EStorage.Disk), "Fruit", Nothing, EUserFeedBack.Quiet, Environment.UserName, EAutoLogonType.Silent))
        Dim ddi As New CDataDictionaryImg(store.p_dd, store.m_dbs)
        Dim etiRow As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("Fruit", k_uidRow))
        etiRow.p_bIsCommitable = True
        etiRow.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Name", calc.EDataType.Str, 32), 1))
        etiRow.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Qty", calc.EDataType.Int), 2))
        AddTable(ddi, "Fruits", 98001, {"Apple=3", "Banana=5", "Cherry=7"})
        Return Reconnect()
    End Function

    ''' <summary>
    ''' Adds the table sTable of Fruit rows, each given as "Name=Qty", with the design ddi.
    ''' </summary>
    Private Sub AddTable(ByVal ddi As CDataDictionaryImg, ByVal sTable As String, ByVal fid As Integer, ByVal zRows As String())
        Dim store As CStore = m_w.g_store
        Dim sError As String = ""
        ddi.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot).AddFieldDefImg(New CFieldDefImg(New CFieldDescImg(sTable, calc.EDataType.CompRefCol, ddi.p_ElementTypeDefImg(k_uidRow)), fid))
        Assert.Equal(EOpenResult.OK, store.m_dbs.ChangeDataDesign_val(ddi, CDataBase.EWithValidation.Yes, sError))
        Dim idSession As Integer = store.m_dbs.StartWriteSession(True)
        For Each sRow As String In zRows
            Dim eRow As CElement = store.p_eUserObjectRoot.CreateNewChildElement_AW(store.p_dd.GetElementType(k_uidRow), sTable, -999)
            eRow.p_fval_str("Name") = sRow.Split("="c)(0)
            eRow.p_fval_int64("Qty") = CLng(sRow.Split("="c)(1))
        Next
        Assert.True(store.m_dbs.EndWriteSession(idSession))
    End Sub

    ''' <summary>
    ''' Disconnects and connects again from the System menu, and gives focus to the table.
    ''' </summary>
    Private Function Reconnect() As WElementGrid
        m_w.DoCommand_Val("System", CInt(GenericUI.WMain.ECmdsSystem.cinc_DisconnectFromDatabase), Nothing)
        m_sFileName = m_sFolder & "/Fruit/Fruit.rhs"
        m_w.DoCommand_Val("System", CInt(GenericUI.WMain.ECmdsSystem.cinc_ConnectToDisk), Nothing)
        Dim eg As WElementGrid = FindDescendants(m_w).OfType(Of WElementGrid)().First()
        Assert.True(FocusOn(eg))
        Return eg
    End Function

    ''' <summary>
    ''' Disconnects before closing, so that the next start does not reconnect.
    ''' </summary>
    Private Sub CloseMain()
        m_w.DoCommand_Val("System", CInt(GenericUI.WMain.ECmdsSystem.cinc_DisconnectFromDatabase), Nothing)
        m_w.Close()
    End Sub

    ''' <summary>
    ''' Runs a command as its menu item does; False when it is disabled.
    ''' </summary>
    Private Shared Function Run(ByVal eg As WElementGrid, ByVal sManager As String, ByVal idCmd As Integer) As Boolean
        Return eg.m_CmdManager_Reposatory.GetCmdManager(sManager).p_cmd(idCmd).Execute(ERecordAct.No)
    End Function

    ''' <summary>
    ''' The rows as shown, each as its cells in column order, e.g. "Apple 3;Banana 5;".
    ''' </summary>
    Private Shared Function Rows(ByVal eg As CDataGrid) As String
        Dim sText As String = ""
        For iRow As Integer = 0 To eg.p_iNumRows - 1
            If eg.p_Row(iRow).p_bIsVisible Then
                For iCol As Integer = 0 To eg.p_iNumColumns() - 1
                    sText &= IIf(iCol > 0, " ", "") & CStr(eg.p_Cell(iCol, iRow).p_value)
                Next
                sText &= ";"
            End If
        Next
        Return sText
    End Function

    ''' <summary>
    ''' Selects row iRow as a click on its row header does.
    ''' </summary>
    Private Shared Sub SelectRow(ByVal eg As WElementGrid, ByVal iRow As Integer)
        eg.ClearSelections()
        eg.SetSelectedRows(iRow, iRow, ERowSelectionAction.DoSelect, CDataGrid.ERedoSelectedRowList.Yes)
        eg.OnSelectionChanged(New CEventArgs_Selectable)
    End Sub

    Private Sub SetQty(ByVal eg As WElementGrid, ByVal iRow As Integer, ByVal iQty As Integer)
        Dim fd As CFieldDef = m_w.g_store.p_dd.GetElementType(k_uidRow).p_FieldDef("Qty")
        Assert.Equal(EOpenResult.OK, m_w.g_store.ChangeFieldViaTransaction_val(eg.p_RowEllement(iRow).p_eiidRowHost, fd, iQty))
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub RowsAreInsertedAtTheSelectionKeptThereDeletedAndFrozen()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            SelectRow(eg, 1)
            Assert.True(Run(eg, "ElementManageemnt", 3))
            Assert.Equal("Apple 3; 0;Banana 5;Cherry 7;", Rows(eg))
            eg = Reconnect()
            Assert.Equal("Apple 3; 0;Banana 5;Cherry 7;", Rows(eg))
            SelectRow(eg, 1)
            Assert.True(Run(eg, "ElementManageemnt", 0))
            Assert.Equal("Apple 3;Banana 5;Cherry 7;", Rows(eg))
            ' Freeze Row(s) and Un-Freeze Row(s) on the selected row.
            SelectRow(eg, 0)
            Assert.True(Run(eg, "ElementManageemnt", 1))
            Assert.True(eg.p_RowEllement(0).p_eiidRowHost.p_e(EElementFlags.FieldsCommitted))
            SelectRow(eg, 0)
            Assert.True(Run(eg, "ElementManageemnt", 2))
            Assert.False(eg.p_RowEllement(0).p_eiidRowHost.p_e(EElementFlags.FieldsCommitted))
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub NewTableDialogMakesARowTypeThatCanBeFrozen()
        Using AnswerDialogs()
            Connect()
        End Using
        Dim store As CStore = m_w.g_store
        Dim etRoot As CElementType = store.p_dd.GetElementType(modNodes.k_uidEt_UserObjectRoot)
        ' The dialog of the New Table button; Can be Frozen shows under its Advanced button.
        Dim vip As New UI_IntegralDd.CViewItemProperties_Storage(store, etRoot, etRoot.MakeListOfUsedMarkers(""), UI_IntegralDd.EVisibleAs.Tab, Nothing)
        Using dlg As New UI_IntegralDd.WGenericDlg_EPContainer_ViewItem(store, store, vip, "NewDataField", UI_IntegralDd.WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Create)
            Dim pd As UI_IntegralDd.WPropertyDesign = FindDescendants(dlg).OfType(Of UI_IntegralDd.WPropertyDesign)().First()
            ' Mono leaves a window made before its parent out of that parent, so the box must
            ' have none yet, or Advanced would show it nowhere.
            Assert.False(pd.c_cbCommittableRow.IsHandleCreated)
            pd.c_tbFieldMarker.Text = "Nuts"
            pd.c_tbFieldMarker.OnTextChangedConditionaly()
            pd.c_cbCommittableRow.p_checked = True
            Assert.Equal(EOpenResult.OK, vip.ApplyFieldDefPropertyChangesToDataDictionary_Val(EErrorDisplayedToUser.No))
        End Using
        Assert.True(store.p_dd.GetElementType("Nuts").p_bCommitable)
        Using AnswerDialogs()
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub ColumnDialogShowsItsTitleAndHint()
        Using AnswerDialogs()
            Connect()
        End Using
        Dim store As CStore = m_w.g_store
        Dim etRoot As CElementType = store.p_dd.GetElementType(modNodes.k_uidEt_UserObjectRoot)
        Dim vip As New UI_IntegralDd.CViewItemProperties_Storage(store, etRoot, etRoot.MakeListOfUsedMarkers(""), UI_IntegralDd.EVisibleAs.Tab, Nothing)
        Using dlg As New UI_IntegralDd.WGenericDlg_EPContainer_ViewItem(store, store, vip, "ColumnEdit", UI_IntegralDd.WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Edit)
            Assert.Equal("Column.", dlg.Text)
            Assert.Equal("These properties define a column.", FindDescendants(dlg).OfType(Of UI_General.WOkCancel)().First().p_Hint)
        End Using
        Using AnswerDialogs()
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub SummaryRowDialogShowsItsConditionAndName()
        Using AnswerDialogs()
            Connect()
        End Using
        Dim store As CStore = m_w.g_store
        ' The dialog of a spin table's Add Row, for a summary row counting Fruit rows: each page
        ' takes the dialog's width.
        Using dlg As New UI_Spin.WGenericDlg_EPContainer_New_NHC_SpinCondition(store, store, store.p_dd.GetElementType(k_uidRow))
            For Each sPage As String In {"Condition", "NameAndHint"}
                Assert.True(dlg.GetPropertiesParagraph(sPage).Width > 200, sPage)
            Next
            ' No label has made its window before its parent (see the test above): an error
            ' label shown later would appear nowhere.
            Assert.DoesNotContain(FindDescendants(dlg).OfType(Of WLabel)(), Function(l) l.IsHandleCreated)
        End Using
        Using AnswerDialogs()
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub ColumnCommandsActOnTheSelectedColumnAndTheSavedOrderComesBack()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            eg.SetSelectedCol(eg.p_Col(0).p_sidPermanent)
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.MoveColumnDown))
            Assert.Equal("3 Apple;5 Banana;7 Cherry;", Rows(eg))
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.FreezeCol))
            Assert.True(eg.p_Col(0).m_bFrozen And eg.p_Col(1).m_bFrozen)
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.UnfreezeCol))
            Assert.False(eg.p_Col(0).m_bFrozen)
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ColumnMinimized))
            Assert.True(eg.p_Col(1).p_bIsMinized)
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.MaximizeAll))
            Assert.False(eg.p_Col(1).p_bIsMinized)
            ' Save Table Settings, then the next connect shows the columns in the saved order.
            Dim tablet As UI_Tabbed.WTablet_RootTable = FindDescendants(m_w).OfType(Of UI_Tabbed.WTablet_RootTable)().First()
            Assert.Equal(EOpenResult.OK, tablet.WriteTabletViewToDb_val(Reports.EGlobality.Global))
            eg = Reconnect()
            Assert.Equal("Qty", eg.GetColumnHeaderText(0))
            Assert.Equal("3 Apple;5 Banana;7 Cherry;", Rows(eg))
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub ValuesShowInTheirOrderAfterReconnectingWithSavedSettings()
        Using AnswerDialogs()
            Connect()
            ' The settings kept when the table closed are applied at this connect.
            Dim eg As WElementGrid = Reconnect()
            Assert.Equal("Apple 3;Banana 5;Cherry 7;", Rows(eg))
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub SortIsReappliedAndClearedFiltersAreReapplied()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            Assert.False(Run(eg, "ElementGrid", EFlatListToolBarindex.ReapplySortOrder))
            ' Sorted by Qty with its sort button (descending first), a changed value is put in
            ' place by Reapply Sort Order.
            Dim col As CColumn = eg.Controls.OfType(Of WGrid)().First(Function(c) c.GetType Is GetType(WGrid)).p_col(1)
            col.m_ColEventRep.OnSortChanged(New CEventArgs_ColEvents(col))
            Assert.Equal("Cherry 7;Banana 5;Apple 3;", Rows(eg))
            SetQty(eg, 2, 9)
            SelectRow(eg, 0)
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ReapplySortOrder))
            Assert.Equal("Apple 9;Cherry 7;Banana 5;", Rows(eg))
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ClearSorts))
            Assert.Equal(0, eg.p_zSortLevels.Count)
            Assert.False(Run(eg, "ElementGrid", EFlatListToolBarindex.ReapplySortOrder))
            ' A typed "greater than 6" filter on Qty, reapplied after a value changes.
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ColumnFilters))
            Dim store As CStore = m_w.g_store
            eg.p_Col(1).SetFilter(New calc.CTermCalc(store, New calc.CTermPassThru(store), calc.EMathsOp.GrThan, New calc.CTermLiteral(store, 6)), ">6")
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ReapplyFilters))
            Assert.Equal("Apple 9;Cherry 7;", Rows(eg))
            SetQty(eg, 1, 1)
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ReapplyFilters))
            Assert.Equal("Apple 9;", Rows(eg))
            CloseMain()
        End Using
    End Sub

    ''' <summary>
    ''' A table not shown at connect shows its saved sort (Qty, then Name, both descending) and
    ''' filter (Name &gt; "B") in its rows when its tab is first clicked, and prints them so.
    ''' </summary>
    <Fact>
    Public Sub ATableFirstShownAfterReconnectingShowsAndPrintsItsSavedSortAndFilter()
        Using AnswerDialogs()
            Connect()
            Dim store As CStore = m_w.g_store
            AddTable(New CDataDictionaryImg(store.p_dd, store.m_dbs), "Nuts", 98002, {"Pecan=2", "Almond=5", "Walnut=2", "Cashew=5", "Brazil=2"})
            Dim ShowNuts = Function() As WElementGrid
                               Dim root As UI_Tabbed.WTabs_Updatable_Bound_Root = FindDescendants(m_w).OfType(Of UI_Tabbed.WTabs_Updatable_Bound_Root)().First()
                               root.SelectTab(root.GetTabByName("Nuts"))
                               Dim egNuts As WElementGrid = FindDescendants(root.p_SelectedTab.p_control).OfType(Of WElementGrid)().First()
                               Assert.True(FocusOn(egNuts))
                               Return egNuts
                           End Function
            Dim eg As WElementGrid = ShowNuts()
            Dim wg As WGrid = eg.Controls.OfType(Of WGrid)().First(Function(c) c.GetType Is GetType(WGrid))
            ' the sort buttons of Name and then Qty: the last clicked sorts first
            For Each iCol As Integer In {0, 1}
                wg.p_col(iCol).m_ColEventRep.OnSortChanged(New CEventArgs_ColEvents(wg.p_col(iCol)))
            Next
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ColumnFilters))
            eg.p_Col(0).SetFilter(New calc.CTermCalc(store, New calc.CTermPassThru(store), calc.EMathsOp.GrThan, New calc.CTermLiteral(store, "B")), ">B")
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.ReapplyFilters))
            Assert.Equal("Cashew 5;Walnut 2;Pecan 2;Brazil 2;", Rows(eg))
            Reconnect()
            Assert.Equal("Cashew 5;Walnut 2;Pecan 2;Brazil 2;", Rows(ShowNuts()))
            Dim shtPrint As UI_Clause.WSheet_List = CType(m_w.c_DbMain.MakeDocumentForPrinting(New Drawing.Printing.PrintDocument, 800), UI_Clause.WSheet_List)
            Assert.Equal("Cashew 5;Walnut 2;Pecan 2;Brazil 2;", Rows(shtPrint.c_egPage))
            CloseMain()
        End Using
    End Sub

    ''' <summary>
    ''' The table's sheet drawn at its place inside another drawing, as a print draws it, leaves
    ''' that drawing's origin where it found it.
    ''' </summary>
    <Fact>
    Public Sub SheetDrawnAtItsPlaceLeavesTheOriginWhereItWas()
        Using AnswerDialogs()
            Connect()
            Dim sheet As UI_Clause.WSheet_List = CType(m_w.c_DbMain.MakeDocumentForPrinting(New Drawing.Printing.PrintDocument, 800), UI_Clause.WSheet_List)
            sheet.Location = New Point(5, 7)
            Using bmp As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(bmp)
                sheet.Rennder(g, EOffset.Location)
                Assert.True(g.Transform.IsIdentity)
            End Using
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub ColumnFiltersButtonClickedWithTheMouseDeploysTheFilters()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            ' A press and release on the button, as Mono's message loop delivers them to the bar.
            Dim tb As ToolBar = CType(eg.m_CmdManager_Reposatory.GetCmdManager("ElementGrid").GetToolBar(), ToolBar)
            Dim r As Rectangle = tb.Buttons.Cast(Of ToolBarButton)().First(Function(b) b.ToolTipText = "Column Filters").Rectangle
            For Each iMsg As Integer In {&H201, &H202} ' WM_LBUTTONDOWN, WM_LBUTTONUP at the button's centre
                GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tb, {Message.Create(tb.Handle, iMsg, New IntPtr(1), New IntPtr((r.Y + r.Height \ 2) << 16 Or (r.X + r.Width \ 2)))})
            Next
            Assert.True(eg.p_IsColumnFiltersDeployed)
            Assert.True(eg.ContainsFocus)
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub SelectAllCopyPasteUndoAndRedo()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.SelectAllRows))
            Assert.Equal(3, eg.GetSelectedRows().Count)
            SelectRow(eg, 0)
            Assert.True(Run(eg, "Edit", CCmdMgr_Edit.ECmd.Copy))
            SelectRow(eg, 2)
            Assert.True(Run(eg, "Edit", CCmdMgr_Edit.ECmd.Paste))
            Assert.Equal("Apple 3;Banana 5;Apple 3;Cherry 7;", Rows(eg))
            Assert.True(Run(eg, "ActionQue", 0))
            Assert.Equal("Apple 3;Banana 5;Cherry 7;", Rows(eg))
            Assert.True(Run(eg, "ActionQue", 1))
            Assert.Equal("Apple 3;Banana 5;Apple 3;Cherry 7;", Rows(eg))
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub PastedRowsShowInTheirCopiedOrder()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            eg.ClearSelections()
            eg.SetSelectedRows(0, 2, ERowSelectionAction.DoSelect, CDataGrid.ERedoSelectedRowList.Yes)
            eg.OnSelectionChanged(New CEventArgs_Selectable)
            Assert.True(Run(eg, "Edit", CCmdMgr_Edit.ECmd.Copy))
            SelectRow(eg, 2)
            Assert.True(Run(eg, "Edit", CCmdMgr_Edit.ECmd.Paste))
            Assert.Equal("Apple 3;Banana 5;Apple 3;Banana 5;Cherry 7;Cherry 7;", Rows(eg))
            eg = Reconnect()
            Assert.Equal("Apple 3;Banana 5;Apple 3;Banana 5;Cherry 7;Cherry 7;", Rows(eg))
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub SaveTableAsCsvAndTabDelimitedWritesTheRows()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            ' The save dialog opens where the last saved file was; here the test's folder.
            m_sFileName = m_sFolder & "/Fruits.csv"
            SaveSetting("IXTETO", "general", "LastFilePath", m_sFileName)
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.SaveAsCSV))
            Assert.Equal("Apple,3" & vbCrLf & "Banana,5" & vbCrLf & "Cherry,7", IO.File.ReadAllText(m_sFileName))
            m_sFileName = m_sFolder & "/Fruits.txt"
            Assert.True(Run(eg, "ElementGrid", EFlatListToolBarindex.SaveAsTSV))
            Assert.Equal("Apple" & vbTab & "3" & vbCrLf & "Banana" & vbTab & "5" & vbCrLf & "Cherry" & vbTab & "7", IO.File.ReadAllText(m_sFileName))
            CloseMain()
        End Using
    End Sub

    <Fact>
    Public Sub CellTypedAfterCollectingTheGarbageIsKept()
        Using AnswerDialogs()
            Dim eg As WElementGrid = Connect()
            ' Tools > Collect the Garbage, then Apple's Qty is typed and the edit moves down.
            m_w.DoCommand_Val("Tools", CInt(GenericUI.WMain.ECmdsTools.GarbageCollect), Nothing)
            eg.StartCellEdit(1, 0)
            Dim tb As UI_General.CText = FindDescendants(eg).OfType(Of UI_General.CText)().First()
            tb.Text = "4"
            eg.StartCellEdit(1, 1)
            Assert.Equal("Apple 4;Banana 5;Cherry 7;", Rows(eg))
            eg = Reconnect()
            Assert.Equal("Apple 4;Banana 5;Cherry 7;", Rows(eg))
            CloseMain()
        End Using
    End Sub

    ''' <summary>
    ''' Saved table settings holding those of a sub-table whose row type is no longer in the
    ''' design still load the settings written after them.
    ''' </summary>
    <Fact>
    Public Sub SettingsSavedAfterASubTableOfARemovedTypeLoad()
        Using AnswerDialogs()
            Connect()
        End Using
        Dim store As CStore = m_w.g_store
        Dim v As New CView_Grid_Element(store, store.p_dd.GetElementType(k_uidRow))
        v.m_zSubTableViews.Add(New CView_Grid_Element(store, New CElementType With {.m_uid = 7740099}))
        v.m_idPermanentRightMostFrozenCol = 2
        v.m_bBackAdder = True
        Dim ms As New IO.MemoryStream
        v.WriteToBw(New IO.BinaryWriter(ms))
        ms.Position = 0
        Dim vLoaded As New CView_Grid_Element(store, store, Nothing, New IO.BinaryReader(ms))
        Assert.Equal(2, vLoaded.m_idPermanentRightMostFrozenCol)
        Assert.True(vLoaded.m_bBackAdder)
        Using AnswerDialogs()
            CloseMain()
        End Using
    End Sub

    ''' <summary>
    ''' A row of a calculated table is kept once, however often its list gives it.
    ''' </summary>
    <Fact>
    Public Sub RowIndexHoldsEachRowOnce()
        Dim zEiids As CEIID() = {New CEIID, New CEIID, New CEIID}
        Array.Sort(zEiids, Function(a, b) String.CompareOrdinal(a.p_sLocalInstKey, b.p_sLocalInstKey))
        Dim index As New CEiidIndex
        For Each i As Integer In {0, 2, 1, 1}
            index.Add(zEiids(i))
        Next
        Assert.Equal(3, index.Count)
    End Sub
End Class
