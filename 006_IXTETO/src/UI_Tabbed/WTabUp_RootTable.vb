' Tab page that hosts one table grid (m_tablet) bound to a field of an element type, with
' storage-mode buttons above it. Most overrides delegate to the tablet and chain with the base
' class: key handling, check state, printing, change checks, updates, garbage marking and pre-save
' actions. The edit mode decides whether the buttons show and how large the top margin is, and
' Reformat applies that margin before placing the tablet. On reveal the store is asked to refresh,
' and on hide the grid is depopulated. The constructor creates the tablet and buttons only if the
' bound element type and field definition both resolve.
Namespace UI_Tabbed
Partial Friend Class WTabUp_RootTable
    Inherits WTabUp

#Region " Windows Form Designer generated code "

    Friend WithEvents m_btnTableProperties As IXTETO.UI_Page.CTriButton
    Friend WithEvents m_btnDeleteTable As IXTETO.UI_Page.CTriButton
    Friend WithEvents m_btnSaveTabletView As IXTETO.UI_Page.CTriButton
#End Region

    ''' <summary>
    ''' The base class gets the key first, and the tablet only sees keys the base did not consume;
    ''' with no tablet the key is reported as unhandled.
    ''' </summary>
    Friend Overrides Function ProcessCmdKey_FromForm(ByVal key As System.Windows.Forms.Keys) As Boolean
        If MyBase.ProcessCmdKey_FromForm(key) Then
            Return True
        ElseIf m_tablet IsNot Nothing Then
            Return m_tablet.ProcessDialogKey_FromForm(key)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when no tablet was created, which happens when the constructor could not
    ''' resolve the bound field.
    ''' </summary>
    Friend Overrides Function GetCheckState() As TestScript.CCheckState
        If m_tablet IsNot Nothing Then
            Return m_tablet.MakeCheckState()
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Child names are derived by suffixing the page name, e.g. "Page1" gives
    ''' "Page1.btnDeleteTable" and "Page1.tablet"; ClearWinName clears the same set of children.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        m_btnTableProperties.SetWinName(sWinName & ".btnTableProperties")
        m_btnDeleteTable.SetWinName(sWinName & ".btnDeleteTable")
        m_btnSaveTabletView.SetWinName(sWinName & ".btnSaveTabletView")
        m_tablet.SetWinName(sWinName & ".tablet")
    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        m_btnTableProperties.ClearWinName()
        m_btnDeleteTable.ClearWinName()
        m_btnSaveTabletView.ClearWinName()
        m_tablet.ClearWinName()
    End Sub

    Public Overrides Sub ClearHost()
    End Sub


    ''' <summary>
    ''' Visibility depends entirely on the tablet, so a page without a tablet is never shown.
    ''' </summary>
    Friend Function ShouldBeVisible() As Boolean
        Return m_tablet IsNot Nothing AndAlso m_tablet.ShouldBeVisible()
    End Function
    Friend Overrides Function MakeDocumentForPrinting(ByVal pd As System.Drawing.Printing.PrintDocument, ByVal iWidth As Integer) As Object
        If m_tablet IsNot Nothing Then
            Return m_tablet.MakeDocumentForPrinting(pd, iWidth)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Order matters: ReviewButtonStatus sets p_iTopMargin before PositionInsideMargins uses it to
    ''' place the tablet below the buttons, and then the base layout runs.
    ''' </summary>
    Friend Overrides Sub Reformat()
        ReviewButtonStatus()
        PositionInsideMargins(m_tablet)
        MyBase.Reformat()
    End Sub

    ''' <summary>
    ''' The page is relaid out before the base handler raises SizeChanged to any listeners.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        Reformat()
        MyBase.OnSizeChanged(e)
    End Sub
    ''' <summary>
    ''' m_EditMode must be stored before Reformat, because ReviewButtonStatus reads it; the tablet
    ''' receives the same mode and reformat request.
    ''' </summary>
    Friend Overrides Sub SetEditMode(ByVal EditMode As IXTETO.UI_General.EEditMode, ByVal ReformatNow As IXTETO.UI_General.EReformatNow)
        MyBase.SetEditMode(EditMode, ReformatNow)
        m_EditMode = EditMode
        m_tablet.SetEditMode(EditMode, ReformatNow)
        If ReformatNow = UI_General.EReformatNow.Yes Then
            Reformat()
        End If
    End Sub


    ''' <summary>
    ''' Storage is a bit flag, so any mode that includes it shows the buttons; the top margin is
    ''' then the button height plus 3, e.g. a 20-pixel button gives 23.
    ''' </summary>
    Public Sub ReviewButtonStatus()
        If (m_EditMode And UI_General.EEditMode.Storage) <> 0 Then
            SetButtonVisibility(True)

            p_iTopMargin = m_btnTableProperties.Height + 3
        Else
            SetButtonVisibility(False)
            p_iTopMargin = 0
        End If
    End Sub

    ''' <summary>
    ''' The help button m_hbTables is shown or hidden together with the three storage buttons.
    ''' </summary>
    Public Sub SetButtonVisibility(ByVal bVisible As Boolean)
        m_btnTableProperties.Visible = bVisible
        m_btnDeleteTable.Visible = bVisible
        m_hbTables.Visible = bVisible
        m_btnSaveTabletView.Visible = bVisible
    End Sub

    ''' <summary>
    ''' The tablet is asked first, and the base class is consulted only when the tablet returns OK,
    ''' so a tablet refusal is returned unchanged.
    ''' </summary>
    Friend Overrides Function AboutToChange_val(ca As UI_Tabbed.CChangeArgs) As general.EOpenResult
        AboutToChange_val = m_tablet.AboutToChange_val(ca)
        If AboutToChange_val = general.EOpenResult.OK Then
            AboutToChange_val = MyBase.AboutToChange_val(ca)
        End If
    End Function

    ''' <summary>
    ''' The page may be shown before the revealed event only once the tablet's list control exists.
    ''' </summary>
    Friend Overrides ReadOnly Property p_bShowBeforeRevealedEvent As Boolean
        Get
            Return m_tablet.p_bIsListControlCreated
        End Get
    End Property
    ''' <summary>
    ''' Passes the command manager repository, which the base call has just set, down to the tablet.
    ''' </summary>
    Public Overrides Sub Event_CmrSet()
        MyBase.Event_CmrSet()
        m_tablet.SetCmdManamgerReposotory(m_cmr)
    End Sub

    ''' <summary>
    ''' The wait cursor is set before the base reveal work; if the store refresh returns False, the
    ''' tablet is cleared rather than left with its current rows.
    ''' </summary>
    Friend Overrides Sub Event_Revealed()
        Cursor.Current = Cursors.WaitCursor
        MyBase.Event_Revealed()

        If Not m_store.OnUpdate_Val(general.ERecalculateInstruction.Refresh, Nothing) Then
            If m_tablet IsNot Nothing Then m_tablet.clear()
        End If

    End Sub
    Friend Overrides Sub Event_Hidden()

        MyBase.Event_Hidden()
        'Depopulate will clear the datagrid FROM THE DISPLAY/VIEW ONLY.
        'These records will still be in the memory table.  This will save some viewstate.
        If m_tablet IsNot Nothing Then
            m_tablet.Depopulate()
        End If
    End Sub
    ''' <summary>
    ''' The edit mode starts as Normal and all margins as zero; the requested mode is applied only
    ''' at the end, once the buttons exist. If either the element type (looked up by edBoundTo's
    ''' uid) or the field definition (by fidBoundTo) is missing, the tablet and buttons stay
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal edBoundTo As CEiidDef, ByVal fidBoundTo As Integer, ByVal EditMode As IXTETO.UI_General.EEditMode)
        MyBase.New(store, env)

        m_EditMode = IXTETO.UI_General.EEditMode.Normal
        SetAllMargins(0)

        Dim et As Element.CElementType = DirectCast(m_store.p_dd.GetElementType(edBoundTo.m_uidEt), Element.CElementType)
        If et IsNot Nothing Then
            Dim fd As Element.CFieldDef = et.p_FieldDef(fidBoundTo)
            If fd IsNot Nothing Then

                m_tablet = New WTablet_RootTable(store, EditMode, fd)
                m_tablet.SetupBinding(edBoundTo, fidBoundTo)
                Me.Controls.Add(m_tablet)

                Dim iIndex As Integer = 0

                ' The buttons are added in this order (Delete, Properties, Save, then help), all
                ' sharing iIndex and anchored to the top.
                m_btnDeleteTable = New IXTETO.UI_Page.CTriButton("Delete Table", IXTETO.UI_General.modUI_General.g_fontButtons, IXTETO.UI_General.modUI_General.g_colorStorageButtons, 120, "Delete this table.", IXTETO.UI_General.modUI_General.g_ivgButtons)
                AddFlatButton(m_btnDeleteTable, iIndex, 0, IXTETO.UI_Page.EYOrigin.Top, Color.Black)
                m_btnTableProperties = New IXTETO.UI_Page.CTriButton("Table Properties", IXTETO.UI_General.modUI_General.g_fontButtons, IXTETO.UI_General.modUI_General.g_colorStorageButtons, 120, "Edit this table's properties.", IXTETO.UI_General.modUI_General.g_ivgButtons)
                AddFlatButton(m_btnTableProperties, iIndex, 0, IXTETO.UI_Page.EYOrigin.Top, Color.Black)

                m_btnSaveTabletView = New IXTETO.UI_Page.CTriButton("Save Table Settings", IXTETO.UI_General.modUI_General.g_fontButtons, IXTETO.UI_General.modUI_General.g_colorStorageButtons, 120, "Save the table settings to the database.", IXTETO.UI_General.modUI_General.g_ivgButtons)
                AddFlatButton(m_btnSaveTabletView, iIndex, 0, IXTETO.UI_Page.EYOrigin.Top, Color.Black)

                m_hbTables = New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdescTableButtons)
                AddButton(m_hbTables, iIndex, 1, IXTETO.UI_Page.EYOrigin.Top)

                SetBorder(0, System.Drawing.Color.Black)

                ' Applying the edit mode with an immediate reformat sets button visibility, the
                ' top margin and the tablet position.
                SetEditMode(EditMode, IXTETO.UI_General.EReformatNow.Yes)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starting at OK means a missing tablet defers straight to the base; otherwise the base update
    ''' runs only if the tablet's update returned OK.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        Update_try = general.ETryOpenResult.OK
        If Update_try = general.ETryOpenResult.OK Then
            If m_tablet IsNot Nothing Then Update_try = m_tablet.Update_try(ua)
        End If
        If Update_try = general.ETryOpenResult.OK Then
            Update_try = MyBase.Update_try(ua)
        End If
    End Function

    ''' <summary>
    ''' Only the tablet is marked; the base class is not called here.
    ''' </summary>
    Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
        If m_tablet IsNot Nothing Then m_tablet.MarkNonGarbage(idGarbageCollectionCycle)
    End Sub

    ''' <summary>
    ''' The context is the store's user-object root type, not a type taken from the bound field; it
    ''' is Nothing when there is no store.
    ''' </summary>
    Public ReadOnly Property p_etContext() As Element.CElementType
        Get
            If m_store IsNot Nothing Then
                Return m_store.p_etUserObjectRoot
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The field definition is reached through the tablet's bound field, so it is Nothing when
    ''' either of them is missing.
    ''' </summary>
    Public ReadOnly Property p_fdBoundTo() As Element.CFieldDef
        Get
            If p_fBound IsNot Nothing Then
                Return p_fBound.p_FieldDef
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Deletes the bound field definition from the user-object root type, passing
    ''' EDeleteCompTargetType.Yes and asking for a user warning.
    ''' </summary>
    Private Sub m_btnDeleteTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_btnDeleteTable.Click
        If (m_store IsNot Nothing And m_tablet IsNot Nothing) Then
            UI_IntegralDd.mod_IntegralDD.DeleteHardProperty_val(m_store, m_store.p_etUserObjectRoot, p_fdBoundTo, UI_IntegralDd.mod_IntegralDD.EDeleteCompTargetType.Yes, UI_IntegralDd.EWithUserWarning.Yes)
        End If
    End Sub

    Public ReadOnly Property p_fBound() As Element.CField
        Get
            If m_tablet IsNot Nothing Then
                Return m_tablet.p_fBoundTo
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' A tab double-click opens the table properties dialog only when Storage is set in the edit
    ''' mode; otherwise the user is told to change view mode.
    ''' </summary>
    Protected Overrides Sub Event_TabDoubleClicked()
        MyBase.Event_TabDoubleClicked()


        If (m_EditMode And UI_General.EEditMode.Storage) <> 0 Then
            EditTableProperties_val()
        Else
            UI_General.modUI_General.MyMsgBox("Change view mode before editing the structure.", , "The structure can not be edited in 'normal' view mode")
        End If
    End Sub

    ''' <summary>
    ''' Builds storage view-item properties for the bound field, using the markers already in use in
    ''' the context type, and shows them in an edit dialog. Changes reach the data dictionary only
    ''' when the dialog returns OK.
    ''' </summary>
    Public Sub EditTableProperties_val()
        Dim eOR As general.EOpenResult = general.EOpenResult.OK
        Dim eErrorDisplayedToUser As general.EErrorDisplayedToUser = general.EErrorDisplayedToUser.No
        Dim vip As UI_IntegralDd.CViewItemProperties_Storage
        Dim cMarkersInUse As Collection = p_etContext.MakeListOfUsedMarkers(Element.modElement.MarkerToName(p_fdBoundTo.p_sMarker))

        vip = New UI_IntegralDd.CViewItemProperties_Storage(m_store, m_store, p_etContext, p_etContext, cMarkersInUse, p_fdBoundTo, UI_IntegralDd.EVisibleAs.Tab, Nothing)
        If vip IsNot Nothing Then

            Dim dlg As New UI_IntegralDd.WGenericDlg_EPContainer_ViewItem(m_store, m_env, vip, "TableEdit", UI_IntegralDd.WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Edit)

            If dlg.GetResult(Nothing) = UI_General.EGenericDlgResult.OK Then
                eOR = vip.ApplyFieldDefPropertyChangesToDataDictionary_Val(eErrorDisplayedToUser)
            End If
            ' Because eOR starts as OK, a cancelled dialog never triggers this message, and
            ' neither does a failure that was already shown to the user.
            If eOR = general.EOpenResult.GeneralFailure And eErrorDisplayedToUser = general.EErrorDisplayedToUser.No Then
                UI_General.modUI_General.MyMsgBox("The database may have been altered on another machine!", , "Can not edit view item properties.")
            End If
        End If
    End Sub

    Private Sub m_btnTableProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_btnTableProperties.Click
        EditTableProperties_val()
    End Sub

    ''' <summary>
    ''' The tab's name is the bound field's marker, or an empty string when no field is bound.
    ''' </summary>
    Friend Overrides ReadOnly Property p_sName() As String
        Get
            If p_fdBoundTo IsNot Nothing Then
                Return p_fdBoundTo.p_sMarker
            Else
                Return ""
            End If
        End Get
    End Property

#Region " child ReadyToSaveTemplate "

    ''' <summary>
    ''' The base pre-save actions run first, and the tablet's run only if they succeed.
    ''' </summary>
    Public Overrides Function DoPreSaveTemplateActions_val() As general.EOpenResult
        DoPreSaveTemplateActions_val = MyBase.DoPreSaveTemplateActions_val()
        If DoPreSaveTemplateActions_val = general.EOpenResult.OK Then
            DoPreSaveTemplateActions_val = m_tablet.DoPreSaveTemplateActions_val()
        End If
    End Function

#End Region
    ''' <summary>
    ''' Writes the tablet view with global scope and confirms only on OK; a failure shows no message
    ''' here.
    ''' </summary>
    Private Sub m_btnSaveTabletView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_btnSaveTabletView.Click
        If m_tablet.WriteTabletViewToDb_val(Reports.EGlobality.[Global]) = general.EOpenResult.OK Then
            UI_General.modUI_General.MyMsgBox("Settings saved", , "Settings for '" & p_etContext.p_sName & "' have been saved to the database.")
        End If
    End Sub
End Class
End Namespace
