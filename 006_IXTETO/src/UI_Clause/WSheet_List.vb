' A sheet that shows the rows of one list field through a single element grid. The grid is a
' WElementGrid_R_Field_Agr when the field's table kind is RefList and a WElementGrid_R_Field_Comp
' otherwise. Most overrides call the base sheet first and then forward to the grid. The grid's
' calculation invalidation and double-click events are relayed upward. The sheet's own name and
' hint are hidden on screen, while the print copy shows the field name.
Imports ixteto.general
Imports IXTETO.UI_General
Imports ixteto.UI_Table
Imports IXTETO.Store
Imports IXTETO.GenericUI
Imports IXTETO.Reports
Imports IXTETO.Datagrid
Imports IXTETO.UI_Page
Imports IXTETO.Element
Imports ixteto.calc

Namespace UI_Clause

Friend Class WSheet_List

    Inherits WSheet


    ''' <summary>
    ''' Created once in the constructor and declared WithEvents so the handlers below receive its
    ''' events.
    ''' </summary>
    Friend WithEvents c_egPage As WElementGrid_R_Field

    ''' <summary>
    ''' Holds the last edit mode given to the sheet; it defaults to Normal and is replaced by the
    ''' constructor and by SetEditMode.
    ''' </summary>
    Private m_EditMode As ixteto.UI_General.EEditMode = ixteto.UI_General.EEditMode.Normal
    Friend Event Event_EiidDblClicked As UI_Table.EventType_EiidDblClicked

    ''' <summary>
    ''' The mode is always recorded, but it reaches the grid only when a grid exists.
    ''' </summary>
    Sub SetEditMode(ByVal EditMode As UI_General.EEditMode, ByVal ReformatNow As UI_General.EReformatNow)
        m_EditMode = EditMode
        If Not (c_egPage Is Nothing) Then
            c_egPage.SetEditMode(EditMode)
        End If
    End Sub
    ''' <summary>
    ''' Overridable so a derived sheet can intercept the event; the eiid is wrapped in new event
    ''' args.
    ''' </summary>
    Overridable Sub OnEiidDblClicked(ByVal eiid As CEIID)
        RaiseEvent Event_EiidDblClicked(Me, New UI_Table.CEventArgs_EiidDblClicked(eiid))
    End Sub
    ''' <summary>
    ''' Empties the grid's rows; the print copy relies on this so that its first update loads the
    ''' rows afresh.
    ''' </summary>
    Sub UnloadRows()
        If Not (c_egPage Is Nothing) Then
            c_egPage.Depopulate()
        End If
    End Sub
    Public Overrides ReadOnly Property p_ViewRegistryType() As ixteto.Store.CStore.EViewRegistryType
        Get
            Return Store.CStore.EViewRegistryType.Sheet_Table
        End Get
    End Property
    Public Overrides ReadOnly Property p_bIsSheetHintVisble As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property p_imgSheetIcon() As ixteto.UI_calc.EUICalcImgs
        Get
            Return UI_calc.EUICalcImgs.Member_SubList
        End Get
    End Property
    ''' <summary>
    ''' Returns the grid's real field name, or an empty string when there is no grid or no real
    ''' field.
    ''' </summary>
    Public Overrides ReadOnly Property p_sSheetName() As String
        Get
            If c_egPage IsNot Nothing AndAlso c_egPage.p_fdReal IsNot Nothing Then
                Return c_egPage.p_fdReal.p_sName
            Else
                Return ""
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property p_sSheetHint() As String
        Get
            Return "" ' with new design, sheet name -is- hint, page doesn't have separate hint.
        End Get
    End Property
    ''' <summary>
    ''' The base context is the field's referenced element type, so this sheet's views and object
    ''' definitions work against the type of the listed rows. The grid is created with the
    ''' WhenActive command display policy and Storage weight, and the same edit mode is applied to
    ''' both the sheet and the grid.
    ''' </summary>
    Sub New(ByVal store As CStore, ByVal idObjDef_LowestUsed As Long, ByVal fdList As CFieldDef, _
        ByVal DisplayStyle As EDisplayStyle, ByVal EditMode As EEditMode)
        MyBase.New(store, idObjDef_LowestUsed, fdList.p_etRefType, DisplayStyle)
        m_EditMode = EditMode

        If fdList.GetTableType = EKindOfTable.RefList Then
            c_egPage = New WElementGrid_R_Field_Agr(m_store, fdList, Me, Nothing, EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, EWeight.Storage)
        Else
            c_egPage = New WElementGrid_R_Field_Comp(m_store, fdList, Me, Nothing, EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, EWeight.Storage)
        End If
        c_egPage.SetEditMode(EditMode)

        Me.Controls.Add(c_egPage)
        Me.p_IsNameVisible = False
        Me.p_IsHintVisible = False
    End Sub
    ''' <summary>
    ''' The print copy is built from the grid's real field in Normal edit mode, and its name is
    ''' turned back on with the field name and an empty hint.
    ''' </summary>
    Protected Overloads Overrides Function MakeDuplicateForPrinting() As WSheet
        Dim result As New WSheet_List(m_store, -1, c_egPage.p_fdReal, EDisplayStyle.Print, EEditMode.Normal)
        ' It starts unloaded, as the screen table does before its view is set, so its first update
        ' filters and sorts the rows by the view it is given.
        result.UnloadRows()
        result.SetNameAndHint(c_egPage.p_fdReal.p_sName, "")
        result.p_IsNameVisible = True
        Return result
    End Function
    Public Overrides ReadOnly Property p_SheetType() As EViewType
        Get
            Return EViewType.List
        End Get
    End Property

    Private Sub c_Page_Event_CalculationInvalidated(ByVal sender As Object, ByVal e As CEventArgs_val) Handles c_egPage.Event_CalculationInvalidated
        Call MyBase.OnCalculationInvalidated_val(e)
    End Sub

    Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
        Me.c_egPage.MarkNonGarbage(idGarbageCollectionCycle)
    End Sub
    Friend Overrides Sub CmdManagerReposatoryChanged()
        Me.c_egPage.SetCmdManamgerReposotory(Me.m_CmdManager_Reposatory)
    End Sub
    ''' <summary>
    ''' The grid view is built for the sheet's context element type.
    ''' </summary>
    Public Overrides Function MakeView(ByVal vc As CViewCarrier) As CView
        Return New UI_Table.CView_Grid_Element(Me.m_store, Me, Me.m_etContext, vc)
    End Function
    ''' <summary>
    ''' All view components are applied to the grid, and the result is always reported as OK.
    ''' </summary>
    Protected Overrides Function DoSetView_try(ByVal v As CView) As ixteto.general.ETryOpenResult
        c_egPage.SetView(v, WElementGrid.EView_Components.All)
        Return ETryOpenResult.OK
    End Function

    Public Overrides Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean
        MyBase.Event_Closing(ReasonForClosure)
        Me.c_egPage.Event_Closing(ReasonForClosure)
        Return True
    End Function

    ''' <summary>
    ''' Three steps run in order: the base update, then the grid's design update, then all of its
    ''' values. Each step runs only if the one before returned OK, and the first failure is
    ''' returned.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As ixteto.general.ETryOpenResult
        Dim tor As ETryOpenResult
        tor = MyBase.Update_try(ua)
        If tor = ETryOpenResult.OK Then
            Dim chg As EChanged = EChanged.No
            tor = c_egPage.UpdateDesign_try(ua, chg)
        End If
        If tor = ETryOpenResult.OK Then
            tor = c_egPage.UpdateValues_Do_try(ua, EUpdate.All)
        End If
        Return tor
    End Function
    Public Overrides Sub DoRender(g As System.Drawing.Graphics, offset As general.EOffset)
        CType(Me.c_egPage, CDataGrid).Rennder(g, EOffset.Location)
    End Sub
    ''' <summary>
    ''' A page counts as printed only when the grid reports Visible.
    ''' </summary>
    Protected Overrides Function Do_PrintPage(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As Boolean
        Return Me.c_egPage.Print(PageContext, PrintPos) = EPrintPrepState.Visible
    End Function
    ''' <summary>
    ''' Sets the grid's root with slow elements withheld.
    ''' </summary>
    Protected Overrides Function DoSetRoot_Try(ByVal eiidRoot As CEIID, ByVal ua As CUpdateArgs) As ixteto.general.ETryOpenResult
        Return Me.c_egPage.SetRoot_try(eiidRoot, ESetHostMode.WithholdSlowElements, ua)
    End Function

    Protected Overrides Function DoGetView() As CView
        Return c_egPage.MakeViewElementGrid
    End Function
    Protected Overrides Function DoGetObjDef(idObjDef As Long) As IObjDef
        Dim result As IObjDef
        result = MyBase.DoGetObjDef(idObjDef) ' do my own search.
        If result Is Nothing Then
            Return c_egPage.FindObjDeffFromGrid(idObjDef) ' then set this grid looks in itself.
        End If
        Return result
    End Function
    Protected Overrides Function DoGetObjDef(ByVal sObjDef As String) As IObjDef
        gStop()
        Return Nothing
    End Function

    Public Overrides Sub Test_Validate(ByVal ua As CUpdateArgs)
        MyBase.Test_Validate(ua)
        c_egPage.Test_Validate(ua)
    End Sub

    ''' <summary>
    ''' Uses the same height formula as the instance sheet, grid top plus grid preferred height plus
    ''' bottom gap, and fixes Height to it only in Print style.
    ''' </summary>
    Friend Overrides Sub Reformat()
        Dim BodyResize As CNamed.EBodyResize = CNamed.EBodyResize.WidthAndHeight
        ReformatVerticalNameBodyHint(c_egPage, BodyResize)
        Me.m_iPreferredHeight = c_egPage.Top + c_egPage.p_iPreferredHeight + Me.p_BottomGap
        If Me.p_DisplayStyle = EDisplayStyle.Print Then
            Me.Height = m_iPreferredHeight
        End If

    End Sub
    Protected Overrides Sub PrePrint(PrePrintCmd As EPrePrintCmd, PrePrintDetail As CPrePrintDetail)
        c_egPage.PrePrint(PrePrintCmd, PrePrintDetail)
    End Sub
    ''' <summary>
    ''' The grid's root may be any IObj; only a CEIID counts as the host, and anything else gives
    ''' Nothing.
    ''' </summary>
    Friend Overrides ReadOnly Property p_eiidHost As CEIID
        Get
            Dim result As IObj = Me.c_egPage.p_eiidRoot
            If IsType(result, GetType(CEIID)) Then
                Return result
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Overrides Function p_bIsVallid() As Boolean
        If c_egPage.p_bIsVallid = False Then Return False
        Return MyBase.p_bIsVallid
    End Function
    ''' <summary>
    ''' The grid is named after the sheet with ".List" appended; for example, "Main" gives
    ''' "Main.List".
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_egPage.SetWinName(sWinName & ".List")
    End Sub
    Public Overrides Sub ClearWinName()
        If CType(Me, CMargined).p_sWinName Is Nothing Then Exit Sub  ' don't attempt to unset the name if it wasn't set in the first place.
        MyBase.ClearWinName()
        c_egPage.ClearWinName()
    End Sub
    ''' <summary>
    ''' The check state comes from the grid alone.
    ''' </summary>
    Public Overrides Function DoMakeChckeState() As TestScript.CCheckState
        Return c_egPage.MakeCheckState
    End Function

    ''' <summary>
    ''' Relays the grid's double-click upward as the sheet's own event, carrying the same eiid.
    ''' </summary>
    Private Sub c_Page_Event_EiidDblClicked(ByVal sender As Object, ByVal e As CEventArgs_EiidDblClicked) Handles c_egPage.Event_EiidDblClicked
        OnEiidDblClicked(e.m_eiid)
    End Sub

    Private Sub c_Page_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_egPage.Event_Navigate
        ' used to highlight the target eiid if it is not menu-bound, but I don't think the host is interested, so don't pass on this event.
    End Sub
End Class

End Namespace
