Imports System.Drawing.Printing
Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.UI_Clause
Imports IXTETO.UI_General
Imports Xunit

''' <summary>
''' Print and Print Preview of a table, as the main window does them: the page settings that Page
''' Setup keeps, the sheet's print document, and the preview's print controller.
''' </summary>
Public Class PrintTests

    Private Shared Function MakeUpdateArgs(ByVal store As CStore) As calc.CUpdateArgs
        Return New calc.CUpdateArgs(store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), calc.EUpdateFlags.Bind Or calc.EUpdateFlags.Calculate Or calc.EUpdateFlags.Initial)
    End Function

    ''' <summary>
    ''' The table AAAs of a new disk database (modTableTest's seven rows), shown in a sheet.
    ''' </summary>
    Private Shared Function MakeTableSheet() As WSheet_List
        Dim sFolder As String = InitAppData()
        Dim wMain As New GenericUI.WMain
        GenericUI.Global.g_wMain = wMain
        Dim store As CStore = wMain.g_store
        store.ReviewRunningRights(Now)
        Assert.True(store.CreateNewDatabase_Att(New Storage.CGrandPath(sFolder, Storage.EStorage.Disk), "PrintDb", Nothing, EUserFeedBack.Quiet, "Tester", EAutoLogonType.Silent))
        UI_Table.modTableTest.MakeTestTypes_Table_one(store)
        Dim sheet As New WSheet_List(store, 0, store.p_eUserObjectRoot.p_et.p_FieldDef("AAAs"), EDisplayStyle.Screen, EEditMode.Normal)
        Assert.Equal(ETryOpenResult.OK, sheet.SetRoot__try(store.p_eUserObjectRoot.p_Eiid, MakeUpdateArgs(store)))
        Assert.Equal(ETryOpenResult.OK, sheet.Update_try(MakeUpdateArgs(store)))
        Return sheet
    End Function

    <Fact>
    Public Sub PreviewShowsEveryRowOnOnePage()
        Dim sheet As WSheet_List = MakeTableSheet()

        ' a 10 mm left margin, as Page Setup leaves it
        Dim doc As New PrintDocument
        doc.DefaultPageSettings.Margins.Left = 39
        Dim shtPrint As WSheet_List = CType(sheet.MakeDocumentForPrinting(doc, CInt(GetPrintableArea(doc.DefaultPageSettings).Width)), WSheet_List)
        Dim iPages As Integer = 0
        AddHandler doc.PrintPage, Sub(sender, e)
                                      iPages += 1
                                      ' a page that never ends the print is stopped here
                                      If iPages = 3 Then e.HasMorePages = False
                                  End Sub
        Dim pc As New PreviewPrintController
        doc.PrintController = pc
        doc.Print()

        Assert.Equal(1, iPages)
        Dim eg As UI_Table.WElementGrid_R_Field = shtPrint.c_egPage
        Assert.Equal(7, eg.p_iNumRows)
        For Each row As Datagrid.CRow In eg.p_Rows
            Assert.True(row.p_bIsVisible)
        Next
        For iCol As Integer = 0 To eg.p_iNumColumns - 1
            Assert.Equal(sheet.c_egPage.GetColumnHeaderText(iCol), eg.GetColumnHeaderText(iCol))
        Next
    End Sub

    ''' <summary>
    ''' The print copy lists the rows in the order of the sort on screen.
    ''' </summary>
    <Fact>
    Public Sub PrintCopyFollowsTheSortOnScreen()
        Dim sheet As WSheet_List = MakeTableSheet()
        ' sorted on intTest with its column's sort button (descending first)
        Dim col As Datagrid.CColumn = sheet.c_egPage.Controls.OfType(Of Datagrid.WGrid)().First(Function(c) c.GetType Is GetType(Datagrid.WGrid)).p_col(7)
        col.m_ColEventRep.OnSortChanged(New Datagrid.CEventArgs_ColEvents(col))
        Assert.Equal("400000;300000;200000;100000;0;-100000;-200000;", Rows(sheet.c_egPage))

        Dim doc As New PrintDocument
        Dim shtPrint As WSheet_List = CType(sheet.MakeDocumentForPrinting(doc, CInt(GetPrintableArea(doc.DefaultPageSettings).Width)), WSheet_List)
        Assert.Equal(Rows(sheet.c_egPage), Rows(shtPrint.c_egPage))
    End Sub

    ' intTest of each row, in the grid's order
    Private Shared Function Rows(ByVal eg As Datagrid.CDataGrid) As String
        Dim sText As String = ""
        For iRow As Integer = 0 To eg.p_iNumRows - 1
            sText &= CStr(eg.p_Cell(7, iRow).p_value) & ";"
        Next
        Return sText
    End Function

    ''' <summary>
    ''' The page header is laid out word by word: each word is followed by its spaces.
    ''' </summary>
    <Fact>
    Public Sub LaidOutTextKeepsItsSpaces()
        Dim g As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        Dim f As New Font("Microsoft Sans Serif", 8.25!)
        Dim tl As New CTextLayout
        tl.SetText("one two three four five six", g, f, f.Height, 1000)
        Assert.InRange(tl.p_iPreferedWidth, CInt(g.MeasureString("one two three four five six", f).Width) - 2, CInt(g.MeasureString("one two three four five six", f).Width) + 2)
    End Sub
End Class
