Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports Xunit

''' <summary>
''' A row's flag and reference cells, as the grid builds and the user drives them.
''' </summary>
Public Class FieldValueTests
    ''' <summary>
    ''' Uids for the two element types added below; GetElementType later finds the types again by
    ''' these same values.
    ''' </summary>
    Private Const k_uidCustomer As Long = 7760001
    Private Const k_uidRow As Long = 7760002

    ''' <summary>
    ''' Adds a Customer type and a Row type with a Bool field "Done" and an AggReference field
    ''' "Customer", creates one element of each under the user object root, then drives a bound
    ''' reference control on that row.
    ''' </summary>
    <Fact>
    Public Sub FlagAndReferenceCellsStoreTheirValues()
        Dim sFolder As String = InitAppData()
        Dim wMain As New GenericUI.WMain
        GenericUI.[Global].g_wMain = wMain
        wMain.SuspendViewUpdate()
        Dim store As CStore = wMain.g_store
        store.ReviewRunningRights(Now)
        Assert.True(store.CreateNewDatabase_Att(New Storage.CGrandPath(sFolder, Storage.EStorage.Disk), "FieldDb", Nothing, EUserFeedBack.Quiet, "User1", EAutoLogonType.Silent))
        Dim sError As String = ""
        ' Design changes go onto an image of the dictionary and reach store.p_dd only once
        ' ChangeDataDesign_val returns OK, so the types cannot be looked up before then.
        Dim ddi As New CDataDictionaryImg(store.p_dd, store.m_dbs)
        Dim etiCustomer As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("Customer", k_uidCustomer))
        Dim etiRow As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("Row", k_uidRow))
        etiRow.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Done", calc.EDataType.Bool), 1))
        etiRow.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Customer", calc.EDataType.AggReference, etiCustomer), 2))
        ddi.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot).AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Customers", calc.EDataType.CompRefCol, etiCustomer), 98101))
        ddi.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot).AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Rows", calc.EDataType.CompRefCol, etiRow), 98102))
        Assert.Equal(EOpenResult.OK, store.m_dbs.ChangeDataDesign_val(ddi, CDataBase.EWithValidation.Yes, sError))
        ' The new elements exist for the reads below only if EndWriteSession returns True.
        Dim idSession As Integer = store.m_dbs.StartWriteSession(True)
        Dim eCustomer As CElement = store.p_eUserObjectRoot.CreateNewChildElement_AW(store.p_dd.GetElementType(k_uidCustomer), "Customers", -999)
        Dim eRow As CElement = store.p_eUserObjectRoot.CreateNewChildElement_AW(store.p_dd.GetElementType(k_uidRow), "Rows", -999)
        Assert.True(store.m_dbs.EndWriteSession(idSession))

        Dim etRow As CElementType = store.p_dd.GetElementType(k_uidRow)
        ' The same update args serve both SetHost_try and the later Update_try.
        Dim ua As New calc.CUpdateArgs(store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), calc.EUpdateFlags.Bind Or calc.EUpdateFlags.Calculate Or calc.EUpdateFlags.Initial)
        ' The later cast to CEditControl_BoundRef_AgrRef relies on this factory returning that
        ' type for an AggReference field.
        Dim ecRef As GenericUI.CEditControl_BoundRef = GenericUI.modGenericUI.MakeBindableEditControl(store, store, etRow.p_FieldDef("Customer"), "", BorderStyle.None, GenericUI.EEditContext.Col)
        Dim bRefEditFinished As Boolean = False
        ' Records whether EditFinished fires; it must still be False after focus moves to the
        ' drop-down button.
        AddHandler ecRef.EditFinished, Sub(sender As Object, e As UI_General.CEventArgs_EditFinished) bRefEditFinished = True
        ' The control sits on a shown form because a control that is not shown cannot take focus,
        ' and both focus checks would fail.
        Dim f As New Form
        ecRef.Width = 200
        f.Controls.Add(ecRef)
        f.Show()
        Assert.Equal(ETryOpenResult.OK, ecRef.SetHost_try(eRow.p_field("Customer"), ua))

        ' a flag is written as the cell editors write their values
        Assert.Equal(EOpenResult.OK, store.ChangeFieldViaTransaction_val(eRow.p_Eiid, etRow.p_FieldDef("Done"), True))
        Assert.True(eRow.p_fval_bool("Done"))

        ' the reference cell's edit lasts while its button has the focus, as Mono gives it on a click
        Assert.True(FocusOn(ecRef))
        ' Moves focus from the control itself to its drop-down button.
        Assert.True(ecRef.Controls.OfType(Of UI_General.CBtn_DropDown)().First().Focus())
        Assert.False(bRefEditFinished)

        ' a row picked for the reference is stored and shown whole
        CType(ecRef, UI_Ref.CEditControl_BoundRef_AgrRef).ListedRef_ActionHandler(eCustomer.p_Eiid)
        ' The stored value must be the customer's own Eiid object, not an equal copy.
        Assert.Same(eCustomer.p_Eiid, eRow.p_fval_AgrRef("Customer"))
        Assert.Equal(ETryOpenResult.OK, ecRef.Update_try(ua))
        Assert.Equal(eCustomer.p_Eiid.p_sReference, ecRef.p_sCheckStateText)
        ' Checks that the focus target is at least half a line of the control's font tall.
        Assert.True(ecRef.p_controlFocusTarget.Height > ecRef.Font.Height \ 2)
        f.Close()
        ' Disconnects quietly so no dialog blocks the end of the test.
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub
End Class
