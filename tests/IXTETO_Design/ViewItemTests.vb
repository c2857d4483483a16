Imports System.Reflection
Imports IXTETO
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Tabbed
Imports Xunit

''' <summary>
''' Items of a row's view, in view design mode: Add View Item and Item Properties, as the view's
''' buttons run them.
''' </summary>
Partial Public Class DesignModeTests

    ''' <summary>
    ''' The row panel of a new table Jobs, with a new view Card shown in it.
    ''' </summary>
    Private Function OpenCardView(ByVal w As GenericUI.WMain) As WTabUp_Page_View
        Using AnswerDialogs()
            m_zAnswers = New Queue(Of String)({"Jobs"})
            Click(RootTabs(w).m_btnNewTable)
        End Using
        w.Cmd_SetEditMode(EEditMode.View)
        Dim tablet As WTablet_RootTable = Descendants(Of WTablet_RootTable)(w).First()
        Dim btn As CBtn = Descendants(Of CBtn)(tablet).First(Function(b) b.p_BitmapList Is modTabbed.g_bmlTabletExpander)
        For Each sHandler As String In {"OnMouseDown", "OnMouseUp"}
            GetType(CBtn).GetMethod(sHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(btn, {New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)})
        Next
        Using AnswerDialogs()
            m_zAnswers = New Queue(Of String)({"Card"})
            Click(Button(tablet.m_tabs, "Add View"))
        End Using
        m_zShown.Clear()
        Return Descendants(Of WTabUp_Page_View)(tablet.m_tabs).First()
    End Function

    ''' <summary>
    ''' Answers the view item dialog with Answer and OK, as the user does once the expression
    ''' editor has given its term; a message shown instead is recorded and closed.
    ''' </summary>
    Private Function AnswerItemDialog(ByVal Answer As Action(Of UI_IntegralDd.WPropertyDesign)) As Timer
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim f As WGenericDlg = Application.OpenForms.OfType(Of WGenericDlg)().LastOrDefault(Function(fo) fo.Visible AndAlso fo.Modal)
                               If f Is Nothing Then Exit Sub
                               If TypeOf f Is WGenericDlg_MsgBox Then
                                   m_zShown.AddRange(Descendants(Of Label)(f).Select(Function(l) l.Text))
                                   f.BeginInvoke(Sub() Descendants(Of Windows.Forms.Button)(f).First(Function(b) b.Visible).PerformClick())
                               ElseIf Answer IsNot Nothing Then
                                   Dim a As Action(Of UI_IntegralDd.WPropertyDesign) = Answer
                                   Answer = Nothing
                                   f.BeginInvoke(Sub()
                                                     a(Descendants(Of UI_IntegralDd.WPropertyDesign)(f).First())
                                                     f.DoOkClicked()
                                                 End Sub)
                               End If
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Gives the dialog's expression box the term sExp, parsed in the view as the expression
    ''' editor parses it.
    ''' </summary>
    Private Shared Sub SetTerm(ByVal pd As UI_IntegralDd.WPropertyDesign, ByVal tab As WTabUp_Page_View, ByVal sExp As String)
        Dim page As UI_Clause.WPage_Paras_Element = Descendants(Of UI_Clause.WPage_Paras_Element)(tab).First()
        Dim sError As String = ""
        Dim term As calc.CTerm = UI_calc.modUICalc.gMakeTermFromString(page.p_sheetParent, sExp, New calc.CDataType(calc.EDataType.Obj, page.p_id), Parser.ESyntaxType.Mathematical, sError, Nothing, New calc.CDataType(calc.EDataType.Any), page.p_id)
        Assert.Equal("", sError)
        CType(GetType(UI_IntegralDd.WPropertyDesign).GetProperty("c_TermEdit", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(pd), UI_calc.WDualExpEditor).SetTermAndFormatWithoutRecalc(term)
    End Sub

    ''' <summary>
    ''' Adds the item sName of the kind that Kind picks in the dialog, with the term sExp, through
    ''' the view's Add View Item button.
    ''' </summary>
    Private Sub AddItem(ByVal tab As WTabUp_Page_View, ByVal sName As String, ByVal Kind As Func(Of UI_IntegralDd.WPropertyDesign, CRadioButton), ByVal sExp As String)
        Using AnswerItemDialog(Sub(pd)
                                   pd.c_tbFieldMarker.Text = sName
                                   pd.c_tbFieldMarker.OnTextChangedConditionaly()
                                   Kind(pd).Checked = True
                                   SetTerm(pd, tab, sExp)
                               End Sub)
            Click(tab.m_btnAddParagraph)
        End Using
    End Sub

    <Fact>
    Public Sub ItemPropertiesOfACalculatedValueChangeItsExpression()
        Dim w As GenericUI.WMain = StartMain(EEditMode.StorageAndView)
        Dim tab As WTabUp_Page_View = OpenCardView(w)
        AddItem(tab, "Total", Function(pd) pd.c_rbCalcualtedValue, "2 + 3")
        Dim para As UI_Clause.CPara_Clause_SoftCalc = Descendants(Of UI_Clause.CPara_Clause_SoftCalc)(tab).Single()
        Assert.Equal("5", CType(para.p_controlPanel, UI_calc.CTermDisplay).p_text)
        Using AnswerItemDialog(Sub(pd)
                                   Assert.True(pd.c_rbCalcualtedValue.Checked)
                                   SetTerm(pd, tab, "2 * 3")
                               End Sub)
            Click(tab.m_btnViewItemProperties)
        End Using
        Assert.Empty(m_zShown)
        Assert.Equal("6", CType(para.p_controlPanel, UI_calc.CTermDisplay).p_text)
        CloseMain(w)
    End Sub

    ''' <summary>
    ''' A spin table, laid out under its name, autosized (the item menu's command) while the
    ''' view scrolls (each scroll lays the view out again).
    ''' </summary>
    <Fact>
    Public Sub AutosizedItemKeepsItsHeightWhileTheViewScrolls()
        Dim w As GenericUI.WMain = StartMain(EEditMode.StorageAndView)
        Dim tab As WTabUp_Page_View = OpenCardView(w)
        AddItem(tab, "Spin", Function(pd) pd.c_rbSpinTable, "Tables.Jobs")
        Dim page As UI_Clause.WPage_Paras_Element = Descendants(Of UI_Clause.WPage_Paras_Element)(tab).First()
        page.Cmd_ToggleAutosize()
        Dim para As UI_Clause.CPara_Clause_SpinTable = Descendants(Of UI_Clause.CPara_Clause_SpinTable)(tab).Single()
        Assert.True(para.p_bAutoSize)
        Dim iHeight As Integer = para.Height
        Dim scroll As CVScrollBar = CType(GetType(UI_Page.WParas).GetProperty("c_vscrl", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(page.p_paras), CVScrollBar)
        For i As Integer = 1 To 3
            scroll.Value = i
        Next
        Assert.Equal(iHeight, para.Height)
        CloseMain(w)
    End Sub
    ''' <summary>
    ''' A row shown in the view (as a double-click on it shows it) leaves garbage collection on.
    ''' </summary>
    <Fact>
    Public Sub RowShownInAViewLeavesGarbageCollectionOn()
        Dim w As GenericUI.WMain = StartMain(EEditMode.StorageAndView)
        OpenCardView(w)
        Dim tablet As WTablet_RootTable = Descendants(Of WTablet_RootTable)(w).First()
        Dim idSession As Integer = w.g_store.m_dbs.StartWriteSession(True)
        w.g_store.p_eUserObjectRoot.CreateNewChildElement_AW(tablet.p_fBoundTo.p_FieldDef.p_etAparantRefType, "Jobs", -999)
        Assert.True(w.g_store.m_dbs.EndWriteSession(idSession))
        w.g_store.OnUpdate_Val(ERecalculateInstruction.Refresh, Nothing)
        tablet.SetTheRightHandContext_val(Nothing, Descendants(Of UI_Table.WElementGrid)(tablet).First().p_RowEllement(0).p_eiidRowHost)
        Assert.False(w.g_store.p_bIsGarbageCollectionSuspended)
        CloseMain(w)
    End Sub

    ''' <summary>
    ''' The analysis table page: a new page lists a count's arguments, its summary button a
    ''' summary's, and a given count definition shows its own terms.
    ''' </summary>
    <Fact>
    Public Sub AnalysisTablePageListsTheArgumentsOfItsType()
        Dim w As GenericUI.WMain = StartMain(EEditMode.StorageAndView)
        Dim store As Store.CStore = w.g_store
        Dim page As New GenericUI.ViewManagement.WProps_Table(store, store.p_etUserObjectRoot, "Table", Nothing, Nothing)
        Assert.Equal(3, page.GetArgumentList().Count)
        Click(page.c_rbtnSummarize)
        Assert.Equal(5, page.GetArgumentList().Count)
        Dim std As New GenericUI.CSummaryTableDef With {.m_TableType = GenericUI.ViewManagement.ETableType.Count, .m_termHost = New calc.CTermThis(store, store.p_etUserObjectRoot.m_uid), .m_termList = New calc.CTermNull(store), .m_termFilterCond = New calc.CTermLiteral(store, True)}
        page = New GenericUI.ViewManagement.WProps_Table(store, store.p_etUserObjectRoot, "Table", std, Nothing)
        Dim zArgs As Collection = page.GetArgumentList()
        Assert.Equal({std.m_termHost, std.m_termList, std.m_termFilterCond}, zArgs.Cast(Of calc.CTerm)())
        CloseMain(w)
    End Sub
End Class
