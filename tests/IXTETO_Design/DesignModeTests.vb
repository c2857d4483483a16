Imports System.Reflection
Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_General
Imports IXTETO.UI_Tabbed
Imports Xunit

''' <summary>
''' Design mode in the shown main window on a new database: the root tabs' buttons, the dialogs
''' they open and the messages shown over those dialogs, answered as a user would.
''' </summary>
Public Class DesignModeTests
    ''' <summary>
    ''' One answer for each dialog in turn: the name typed into a name dialog, or the button
    ''' pressed in a message box.
    ''' </summary>
    Private m_zAnswers As New Queue(Of String)
    Private m_zShown As New List(Of String)

    Private Shared Function Descendants(Of T As Control)(ByVal c As Control) As List(Of T)
        Return FindDescendants(c).OfType(Of T)().ToList()
    End Function

    ''' <summary>
    ''' A mouse click on one of the program's own buttons raises its Click.
    ''' </summary>
    Private Shared Sub Click(ByVal c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Answers the dialog on top. The answer is posted, so that a dialog it opens in turn is
    ''' answered by a later tick.
    ''' </summary>
    Private Function AnswerDialogs() As Timer
        Dim t As New Timer With {.Interval = 100}
        Dim bPending As Boolean = False
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(fo) fo.Visible AndAlso (TypeOf fo Is WActivationOptionsDlg OrElse (TypeOf fo Is WGenericDlg AndAlso fo.Modal)))
                               If f Is Nothing OrElse bPending Then Exit Sub
                               Dim DoAnswer As Action
                               If TypeOf f Is WActivationOptionsDlg Then
                                   DoAnswer = Sub() CType(f.Controls.Find("c_btnContinue", True)(0), Button).PerformClick()
                               Else
                                   Dim ctlName() As Control = f.Controls.Find("c_tbFieldName", True)
                                   Dim tb As Control = If(ctlName.Length > 0, ctlName(0), Descendants(Of CTextBox)(f).FirstOrDefault())
                                   Dim sAnswer As String = m_zAnswers.Dequeue()
                                   If TypeOf f Is WGenericDlg_MsgBox OrElse tb Is Nothing Then
                                       m_zShown.AddRange(Descendants(Of Label)(f).Select(Function(l) l.Text))
                                       DoAnswer = Sub() Descendants(Of Button)(f).First(Function(b) b.Text = sAnswer).PerformClick()
                                   Else
                                       ' The page sits inside the dialog's tab, so its fields show.
                                       For Each page As UI_Page.WProps In Descendants(Of UI_Page.WProps)(f)
                                           m_zShown.Add("page inside " & (page.Top >= 0 AndAlso page.Bottom <= page.Parent.Height).ToString)
                                       Next
                                       ' Typed: the text goes to the box inside the program's text box.
                                       Descendants(Of TextBoxBase)(tb).First().Text = sAnswer
                                       DoAnswer = Sub() CType(f, WGenericDlg).DoOkClicked()
                                   End If
                               End If
                               bPending = True
                               f.BeginInvoke(Sub()
                                                 bPending = False
                                                 DoAnswer()
                                             End Sub)
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' The main window shown past the evaluation dialog, connected to a new database as its
    ''' creator, in the given edit mode.
    ''' </summary>
    Private Function StartMain(ByVal EditMode As EEditMode) As GenericUI.WMain
        Dim sFolder As String = modTestApp.InitAppData()
        Dim w As New GenericUI.WMain
        Using AnswerDialogs()
            w.Show()
        End Using
        w.g_store.ReviewRunningRights(Now)
        Assert.True(w.g_store.CreateNewDatabase_Att(New Storage.CGrandPath(sFolder, Storage.EStorage.Disk), "DesignDb", Nothing, EUserFeedBack.Quiet, "Designer", EAutoLogonType.Silent))
        w.Cmd_SetEditMode(EditMode)
        Return w
    End Function

    ''' <summary>
    ''' Logs off, not saving a changed view.
    ''' </summary>
    Private Sub CloseMain(ByVal w As GenericUI.WMain)
        Using AnswerDialogs()
            m_zAnswers = New Queue(Of String)({"No"})
            w.g_store.LogOffAndDisconect_val(EVolume.Quiet)
        End Using
        w.Close()
    End Sub

    Private Shared Function RootTabs(ByVal w As GenericUI.WMain) As WTabs_Updatable_Bound_Root
        Return Descendants(Of WTabs_Updatable_Bound_Root)(w).First()
    End Function

    Private Shared Function Button(ByVal c As Control, ByVal sText As String) As UI_Page.CTriButton
        Return Descendants(Of UI_Page.CTriButton)(c).First(Function(b) b.Text = sText)
    End Function

    <Fact>
    Public Sub NewTable_Renamed_DeletedOnlyOnYes()
        Dim w As GenericUI.WMain = StartMain(EEditMode.StorageAndView)
        Dim root As WTabs_Updatable_Bound_Root = RootTabs(w)
        Assert.True(root.m_btnNewTable.Visible)
        Using AnswerDialogs()
            m_zAnswers = New Queue(Of String)({"", "OK", "Jobs"})
            Click(root.m_btnNewTable)
            Assert.Contains("No name has been entered for the field.", m_zShown)
            Assert.Contains("page inside True", m_zShown)
            Assert.DoesNotContain("page inside False", m_zShown)
            Dim tab As WTab = root.GetTabByName("Jobs")
            Dim iWidth As Integer = tab.p_width

            ' A longer name widens the tab at once.
            m_zAnswers = New Queue(Of String)({"Jobs to do"})
            Click(Button(w, "Table Properties"))
            Assert.Equal("Jobs to do", tab.p_sTitle)
            Assert.True(tab.p_width > iWidth)

            ' A table added beside it keeps its name on its tab while that tab is not shown.
            m_zAnswers = New Queue(Of String)({"Tasks"})
            Click(root.m_btnNewTable)
            Assert.NotNull(root.GetTabByName("Tasks"))
            root.SelectTab(tab)

            m_zAnswers = New Queue(Of String)({"No"})
            Click(Button(w, "Delete Table"))
            Assert.NotNull(root.GetTabByName("Jobs to do"))
            m_zAnswers = New Queue(Of String)({"Yes", "Yes"})
            Click(Button(w, "Delete Table"))
            Assert.Null(root.GetTabByName("Jobs to do"))
        End Using
        CloseMain(w)
    End Sub

    <Fact>
    Public Sub ViewDesignMode_ShowsAddViewOnly_AndAddsAView()
        Dim w As GenericUI.WMain = StartMain(EEditMode.Normal)
        Dim root As WTabs_Updatable_Bound_Root = RootTabs(w)
        Assert.False(root.m_btnNewTable.Visible)
        Assert.False(Button(root, "Add View").Visible)
        w.Cmd_SetEditMode(EEditMode.View)
        Assert.False(root.m_btnNewTable.Visible)
        Assert.True(Button(root, "Add View").Visible)
        Using AnswerDialogs()
            m_zAnswers = New Queue(Of String)({"", "OK", "Overview"})
            Click(Button(root, "Add View"))
        End Using
        Assert.Contains("You must specify a name for the view", m_zShown)
        Assert.NotNull(root.FindTabByViewName("Overview"))
        CloseMain(w)
    End Sub

    ''' <summary>
    ''' A table's closed row expander lies inside its parent and draws on its whole face; pressed,
    ''' it opens the row panel, whose own Add View shows in view design mode.
    ''' </summary>
    <Fact>
    Public Sub RowExpander_Shown_OpensRowPanel()
        Dim w As GenericUI.WMain = StartMain(EEditMode.StorageAndView)
        Using AnswerDialogs()
            m_zAnswers = New Queue(Of String)({"Jobs"})
            Click(RootTabs(w).m_btnNewTable)
        End Using
        w.Cmd_SetEditMode(EEditMode.View)
        Dim tablet As WTablet_RootTable = Descendants(Of WTablet_RootTable)(w).First()
        Dim btn As CBtn = Descendants(Of CBtn)(tablet).First(Function(b) b.p_BitmapList Is modTabbed.g_bmlTabletExpander)
        Assert.True(btn.Visible AndAlso btn.Left >= 0 AndAlso btn.Right <= btn.Parent.Width)
        Assert.Equal(btn.ClientRectangle, btn.DisplayRectangle)
        Assert.Null(tablet.m_tabs)
        For Each sHandler As String In {"OnMouseDown", "OnMouseUp"}
            GetType(CBtn).GetMethod(sHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(btn, {New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)})
        Next
        Assert.True(Button(tablet.m_tabs, "Add View").Visible)
        CloseMain(w)
    End Sub

    ''' <summary>
    ''' The table a reference field looks its rows up in, in a design whose job rows hold lists of
    ''' their own rows: none for a type that no table holds, the table Jobs for a job.
    ''' </summary>
    <Fact>
    Public Sub LookupTableOfAReferenceInADesignOfRowsHoldingTheirOwnRows()
        Dim w As GenericUI.WMain = StartMain(EEditMode.StorageAndView)
        Dim ddi As New UI_DataDesign.CDataDictionaryImg(w.g_store.p_dd, w.g_store.m_dbs)
        Dim etiJob As UI_DataDesign.CElementTypeImg = ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("Job", 7740001))
        etiJob.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("SubJobs", calc.EDataType.CompRefCol, etiJob), 1))
        ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("Client", 7740002)).AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Name", calc.EDataType.Str, 32), 1))
        ddi.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot).AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Jobs", calc.EDataType.CompRefCol, etiJob), 98001))
        Dim sError As String = ""
        Assert.Equal(EOpenResult.OK, w.g_store.m_dbs.ChangeDataDesign_val(ddi, CDataBase.EWithValidation.Yes, sError))
        Assert.Null(w.g_store.p_etUserObjectRoot.FindPathToFirstCompositeTableOf(7740002))
        Assert.Equal("Jobs", CType(w.g_store.p_etUserObjectRoot.FindPathToFirstCompositeTableOf(7740001)(1), CFieldDef).m_sName)
        CloseMain(w)
    End Sub

    ''' <summary>
    ''' Tab in an expression box is heard by a host that knows the box as an editable control.
    ''' </summary>
    <Fact>
    Public Sub ExpressionBoxTellsItsEditableHostOfATab()
        Dim te As New UI_calc.CTermEdit(Nothing, Nothing, Nothing, BorderStyle.None)
        Dim zNav As New List(Of ENavType)
        AddHandler CType(te, IEditable).Event_Navigate, Sub(sender, e) zNav.Add(e.m_NavType)
        Dim tb As CText = Descendants(Of CText)(te).First()
        GetType(CText).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tb, New Object() {New Message, Keys.Tab})
        Assert.Equal(ENavType.Tab, Assert.Single(zNav))
    End Sub
End Class
