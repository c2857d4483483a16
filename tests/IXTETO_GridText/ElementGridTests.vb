Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.UI_Clause
Imports IXTETO.UI_General
Imports IXTETO.Datagrid
Imports Xunit

''' <summary>
''' A table of rows shown in the element grid of a list sheet (WSheet_List, as the root table
''' shows it), over the table test rows the program makes itself (modTableTest).
''' </summary>
Public Class ElementGridTests

    Private Shared Function MakeUpdateArgs(ByVal store As CStore) As calc.CUpdateArgs
        Return New calc.CUpdateArgs(store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), calc.EUpdateFlags.Bind Or calc.EUpdateFlags.Calculate Or calc.EUpdateFlags.Initial)
    End Function

    ''' <summary>
    ''' A new database holding the 7 table test rows (AAAs), shown in a list sheet.
    ''' </summary>
    Private Shared Function MakeSheet(ByRef store As CStore) As WSheet_List
        Dim sFolder As String = InitAppData()
        Dim wMain As New GenericUI.WMain
        GenericUI.Global.g_wMain = wMain
        store = wMain.g_store
        store.ReviewRunningRights(Now)
        Assert.True(store.CreateNewDatabase_Att(New Storage.CGrandPath(sFolder, Storage.EStorage.Disk), "GridDb", Nothing, EUserFeedBack.Quiet, "Tester", EAutoLogonType.Silent))
        UI_Table.modTableTest.MakeTestTypes_Table_one(store)

        Dim sheet As New WSheet_List(store, 0, store.p_eUserObjectRoot.p_et.p_FieldDef("AAAs"), EDisplayStyle.Screen, EEditMode.Normal)
        Assert.Equal(ETryOpenResult.OK, sheet.SetRoot__try(store.p_eUserObjectRoot.p_Eiid, MakeUpdateArgs(store)))
        Assert.Equal(ETryOpenResult.OK, sheet.Update_try(MakeUpdateArgs(store)))
        Return sheet
    End Function

    Private Shared Function ColIndex(ByVal eg As CDataGrid, ByVal sLabel As String) As Integer
        For iCol As Integer = 0 To eg.p_iNumColumns() - 1
            If eg.GetColumnHeaderText(iCol) = sLabel Then Return iCol
        Next
        Return -1
    End Function

    Private Shared Function ColumnText(ByVal eg As CDataGrid, ByVal sLabel As String) As String
        Dim sText As String = ""
        For iRow As Integer = 0 To eg.p_iNumRows - 1
            sText &= CStr(eg.p_Cell(ColIndex(eg, sLabel), iRow).p_value) & ";"
        Next
        Return sText
    End Function

    ''' <summary>
    ''' What the sort button of a column header does when clicked.
    ''' </summary>
    Private Shared Sub ClickSort(ByVal eg As CDataGrid, ByVal sLabel As String)
        For Each ctl As Control In eg.Controls
            If ctl.GetType Is GetType(WGrid) Then
                Dim col As CColumn = CType(ctl, WGrid).p_col(ColIndex(eg, sLabel))
                col.m_ColEventRep.OnSortChanged(New CEventArgs_ColEvents(col))
            End If
        Next
    End Sub

    <Fact>
    Public Sub RowsShownEditedAndSorted()
        Dim store As CStore = Nothing
        Dim sheet As WSheet_List = MakeSheet(store)
        Dim eg As UI_Table.WElementGrid_R_Field = sheet.c_egPage
        Assert.Equal(7, eg.p_iNumRows)
        Assert.Equal("test string 1;test string 2;test string 3;test string 4;test string 5;test string 6;test string 7;", ColumnText(eg, "strTest"))

        ' a cell edit commits through the store, as the cell's edit control does; the grid then shows it
        Dim fdStr As Element.CFieldDef = store.p_eUserObjectRoot.p_et.p_FieldDef("AAAs").p_etRefType.p_FieldDef("strTest")
        Assert.Equal(EOpenResult.OK, store.ChangeFieldViaTransaction_val(eg.p_RowEllement(2).p_eiidRowHost, fdStr, "an edited string"))
        Assert.Equal(ETryOpenResult.OK, sheet.Update_try(MakeUpdateArgs(store)))
        Assert.Equal("test string 1;test string 2;an edited string;test string 4;test string 5;test string 6;test string 7;", ColumnText(eg, "strTest"))

        ClickSort(eg, "strTest")
        Assert.Equal("test string 7;test string 6;test string 5;test string 4;test string 2;test string 1;an edited string;", ColumnText(eg, "strTest"))
        ClickSort(eg, "strTest")
        Assert.Equal("an edited string;test string 1;test string 2;test string 4;test string 5;test string 6;test string 7;", ColumnText(eg, "strTest"))
    End Sub

    <Fact>
    Public Sub SortLevelsAndSelection()
        Dim store As CStore = Nothing
        Dim eg As UI_Table.WElementGrid_R_Field = MakeSheet(store).c_egPage

        eg.SetSelectedRows(1, 3, ERowSelectionAction.DoSelect, CDataGrid.ERedoSelectedRowList.Yes)
        Assert.Equal(3, eg.GetSelectedRows().Count)
        eg.SetSelectedRows(2, 2, ERowSelectionAction.DoInvert, CDataGrid.ERedoSelectedRowList.Yes)
        Assert.Equal(2, eg.GetSelectedRows().Count)

        ' the newest sort level is compared first; the older one orders rows it finds equal
        ClickSort(eg, "strTest")
        Assert.Equal(0, eg.GetSelectedRows().Count)
        ClickSort(eg, "strTest")
        ClickSort(eg, "boolTest")
        Assert.Equal("False;False;False;False;True;True;True;", ColumnText(eg, "boolTest"))
        Assert.Equal("test string 1;test string 3;test string 5;test string 7;test string 2;test string 4;test string 6;", ColumnText(eg, "strTest"))

        ' at most three sort levels are kept: the oldest goes
        ClickSort(eg, "intTest")
        ClickSort(eg, "floatTest")
        Dim sLevels As String = ""
        For Each sl As CSortLevel In eg.p_zSortLevels
            sLevels &= sl.m_spermanentidCol & ";"
        Next
        Assert.Equal(eg.p_Col(ColIndex(eg, "boolTest")).p_sidPermanent & ";" & eg.p_Col(ColIndex(eg, "intTest")).p_sidPermanent & ";" & eg.p_Col(ColIndex(eg, "floatTest")).p_sidPermanent & ";", sLevels)
    End Sub

    ''' <summary>
    ''' A list supplier set to another list field of the same, unchanged root reads its list anew.
    ''' </summary>
    <Fact>
    Public Sub AnotherListFieldOfTheSameRootIsReadAnew()
        Dim store As CStore = Nothing
        MakeSheet(store)
        Dim ls As New UI_Table.CListSupplier_Field(store, store)
        ls.SetFdList(store.p_eUserObjectRoot.p_et.p_FieldDef("AAAs"))
        ls.SetRootEiid(store.p_eiidUserObjectRoot, store.p_eiidUserObjectRoot)
        ls.Event_CacheUpdated(MakeUpdateArgs(store))
        Assert.False(ls.p_bCacheNeedsUpdate(Nothing))
        ls.SetFdList(store.p_eUserObjectRoot.p_et.p_FieldDef("BBBs"))
        Assert.True(ls.p_bCacheNeedsUpdate(Nothing))
    End Sub

    ''' <summary>
    ''' Adds a calculated column, as Add Column does, and updates the grid; False when the update
    ''' hangs.
    ''' </summary>
    Private Shared Function AddCalcColumnAndUpdate(ByVal store As CStore, ByVal sheet As WSheet_List, ByVal sMarker As String) As Boolean
        Dim eg As UI_Table.WElementGrid_R_Field = sheet.c_egPage
        Dim etA As Element.CElementType = store.p_eUserObjectRoot.p_et.p_FieldDef("AAAs").p_etRefType
        Dim cv As New UI_Table.CViewItem_Column_EV_term(store, 0, etA, -100 - eg.p_iNumColumns(), sMarker, "", New calc.CTermLiteral(store, 1), "")
        cv.SetEnvAndObjContext(store, eg.m_ObjDef_RowContext)
        eg.AddColWithoutUpdate(cv, eg.p_iNumColumns())
        Dim update As Task(Of ETryOpenResult) = Task.Run(Function() sheet.Update_try(MakeUpdateArgs(store)))
        Return update.Wait(20000) AndAlso update.Result = ETryOpenResult.OK
    End Function

    <Fact>
    Public Sub CalculatedColumnsNamedIdAreRenamedEachToANewName()
        Dim store As CStore = Nothing
        Dim sheet As WSheet_List = MakeSheet(store)
        ' Id is the rows' own property, so a calculated column of that name takes a number
        Assert.True(AddCalcColumnAndUpdate(store, sheet, "Id"))
        Assert.True(ColIndex(sheet.c_egPage, "Id0") >= 0)
        Assert.True(AddCalcColumnAndUpdate(store, sheet, "Id"))
        Assert.True(ColIndex(sheet.c_egPage, "Id0") >= 0)
        Assert.True(ColIndex(sheet.c_egPage, "Id1") >= 0)
    End Sub
End Class
