' A base class for paragraph clauses that show a list of objects in an element grid and hand
' nearly all paragraph work to that grid. A subclass supplies the grid through p_egMain and the
' list's host object through p_objListHost. The subclass must pass the same grid to Event_GridSet
' and then call InstallEgMain, which parents the grid, lays it out and adds it as a child control.
' After that, host binding, design and value updates, validation, printing, rendering, test naming
' and check states all go through the grid. The grid's events are turned into store recalculation,
' navigation and page notifications.
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_Table
Imports IXTETO.Calc
Imports IXTETO.general
Imports IXTETO.UI_Clause
Imports TestScript

Namespace UI_Clause

	Friend MustInherit Class CPara_Clause_List
		Inherits CPara_Clause

		''' <summary>
		''' Set only by Event_GridSet and refers to the same grid as p_egMain; the Handles clauses
		''' below listen to this field, and members that test it for Nothing may run before a
		''' subclass has set it.
		''' </summary>
		Private WithEvents c_main As WElementGrid
		''' <summary>
		''' Most members here use this without a Nothing check, so the subclass must have created
		''' its grid before any of them runs.
		''' </summary>
		Public MustOverride ReadOnly Property p_egMain() As WElementGrid_R
		''' <summary>
		''' The object that DoSetHost_Try passes to the grid as its root.
		''' </summary>
		Friend MustOverride ReadOnly Property p_objListHost() As Calc.IObj
		Public Overrides Sub ClearHost()
			If Not c_main Is Nothing Then _
				c_main.ClearHost()
		End Sub
		Public Overrides ReadOnly Property p_bMayHaveVerticalLayout() As Boolean
            Get
                Return True
            End Get
		End Property
        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            ' Uses c_main directly, so it assumes Event_GridSet has already run.
            c_main.p_font = Font
        End Sub
        Public Overrides Sub SetViewEditMode(ByVal vem As UI_General.EViewEditMode)

            If Not c_main Is Nothing Then
                ' EViewEditMode.No selects the grid's Normal edit mode; every other value puts the
                ' grid into View mode.
                If vem = EViewEditMode.No Then
                    c_main.SetEditMode(EEditMode.Normal)
                Else
                    c_main.SetEditMode(EEditMode.View)
                End If

            End If
        End Sub
        Public Overrides Sub Depopulate()
            MyBase.Depopulate()
            If Not c_main Is Nothing Then c_main.Depopulate()
        End Sub
		''' <summary>
		''' Must run after the grid exists, since p_egMain is read here: this clause becomes the
		''' grid's named parent, the grid gets a top-down layout with no flags, and it is added to
		''' Controls.
		''' </summary>
		Public Overloads Sub InstallEgMain()
			p_egMain.m_named_Parent = Me
			SetLayout_Control(p_egMain, EParaLayout.TopDown, EParaLayoutFlags.None)
			Controls.Add(p_egMain)
		End Sub
        ''' <summary>
        ''' Stores the subclass's grid in c_main, so the WithEvents handlers here receive its events
        ''' and ClearHost, Depopulate and font changes reach it.
        ''' </summary>
        Protected Sub Event_GridSet(ByVal eg As UI_Table.WElementGrid)
            c_main = eg
        End Sub
        Public Function AddSublist_Val() As general.EOpenResult

        End Function
		Public Overrides Function UpdateDesign_try(ByVal ua As Calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As general.ETryOpenResult
			UpdateDesign_try = general.ETryOpenResult.OK
            ' The grid's result replaces the initial OK; the base design update runs only when the
            ' grid returned OK and reported no change, so a design change in the grid skips the
            ' base update.
            UpdateDesign_try = p_egMain.UpdateDesign_try(ua, Changed)
            If UpdateDesign_try = general.ETryOpenResult.OK And Changed = EChanged.No Then _
                    UpdateDesign_try = MyBase.UpdateDesign_try(ua, Changed)
        End Function
		Public Overrides Function Update_try(ByVal ua As Calc.CUpdateArgs) As general.ETryOpenResult
            ' Values come only from the grid; the base Update_try is not called.
            Update_try = p_egMain.UpdateValues_try(ua)
        End Function
        '-------------------------------------------------------------------------------
        Public Overrides Sub Event_Selected()
            MyBase.Event_Selected()
            ' Selecting passes False to the grid's bottom-button dimness and deselecting passes
            ' True, so the grid sees True only while the clause is not selected.
            p_egMain.SetBottomButtonDimnes(False)
        End Sub
        Public Overrides Sub Event_DeSelected()
            MyBase.Event_DeSelected()
            p_egMain.SetBottomButtonDimnes(True)
        End Sub
        Friend Overrides Function MakeCheckState(ByVal PageStateBit As UI_Page.EPageStateBit) As TestScript.CCheckState
            MakeCheckState = MyBase.MakeCheckState(PageStateBit)
            ' The grid's state is nested as a sub-state only when the ParaValues bit is set in
            ' PageStateBit; for any other bits only the base state is returned.
            If (PageStateBit And EPageStateBit.ParaValues) <> 0 Then _
                MakeCheckState.AddSubState(p_egMain.MakeCheckState, 0)
        End Function
        '===PRINTING IMPLEMENTATION ===================================================
        Friend Overrides Function PrintPage(ByVal PageContext As general.CPageContext, _
                ByVal PrintPos As general.CPrintPos) As general.EPrintPrepState
            ' The grid is the printable content, followed by p_BottomGap.
            PrintPage = PrintPrintableContent(PageContext, PrintPos, p_egMain, p_BottomGap)
        End Function
        Friend Overrides Sub PrePrint(ByVal PrePrintCmd As general.EPrePrintCmd, _
                                      ByVal PrePrintDetail As general.CPrePrintDetail)
            p_egMain.PrePrint(PrePrintCmd, PrePrintDetail)
        End Sub
        '===UI Table Test ============================================================
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' The grid's window name is this clause's name plus ".c_main"; for example,
            ' "page.list" gives "page.list.c_main".
            p_egMain.SetWinName(sWinName + ".c_main")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            p_egMain.ClearWinName()
        End Sub
        Friend Overrides ReadOnly Property p_controlPanel() As System.Windows.Forms.Control
            Get
                Return p_egMain
            End Get
        End Property
        Friend Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
            Get
                Return p_egMain.p_controlFocusTarget
            End Get
        End Property
		Friend Overrides ReadOnly Property p_bIsParaCmdAlowed() As Boolean
			Get
				' Paragraph commands are allowed while the grid is not entered; once it is
				' entered, the grid's own flag decides.
				Return Not p_egMain.p_bIsEntered OrElse p_egMain.p_bIsParaCmdAlowed
			End Get
        End Property
        Public Overrides Sub Test_Validate(ByVal ua As Calc.CUpdateArgs)
            ' The grid is validated before the base clause.
            p_egMain.Test_Validate(ua)
            MyBase.Test_Validate(ua)
        End Sub
        Friend Overrides Function p_bIsVallid(ByVal RequireParent As ERequireParent) As Boolean
            If Not p_egMain.p_bIsVallid() Then Return False
            Return MyBase.p_bIsVallid(RequireParent)
        End Function
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As Calc.CUpdateArgs)
            ' Only the grid is marked; the base MarkNonGarbage is not called.
            p_egMain.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub

        Friend Overrides Function GetObjDef(ByVal idObjDef As Int64) As IXTETO.Calc.IObjDef
            GetObjDef = p_egMain.FindObjDeffFromGrid(idObjDef)
        End Function
        Public Overrides Function GetPropertyValue_try(ByRef valRet As Object, ByVal ua As IXTETO.Calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
            Dim objList As IXTETO.Calc.ZObj
            ' valRet is set only when the grid returns its filtered row list with OK; on any other
            ' result the caller's value is left as it was.
            GetPropertyValue_try = p_egMain.GetFilteredListOfRows_try(ua, objList)
            If GetPropertyValue_try = IXTETO.general.ETryOpenResult.OK Then valRet = objList
        End Function
		Public Overrides ReadOnly Property p_imgindIcon() As Int32
			Get
				Return 3
			End Get
		End Property
		Public Overrides Function MakeDataType() As Calc.CDataType
			' The collection type carries the id of the grid's row definition, so
			' p_egMain.p_ObjDefRow must already be set.
			Return New Calc.CDataType(EDataType.ObjCollection, p_egMain.p_ObjDefRow.p_id)
		End Function
		Public Overrides ReadOnly Property p_dt() As Calc.EDataType
			Get
				Return EDataType.ObjCollection
			End Get
		End Property
		Public Overrides ReadOnly Property p_RefObjDef() As IXTETO.Calc.IObjDef
			Get
				Return p_egMain.p_ObjDefRow
			End Get
		End Property

        Public Overrides ReadOnly Property p_type() As Calc.EPropType
            Get
                Return EPropType.CompList
            End Get
        End Property
		Public Overrides ReadOnly Property p_sName() As String
			Get
				Return p_fdHardBoundChild.p_sName
			End Get
		End Property
        Friend Overrides ReadOnly Property p_PropDefRepresemtation() As Calc.IPropDef
            Get
                ' The clause itself serves as the property definition it represents.
                Return Me
            End Get
        End Property
		Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.GeneraL.EOffset)
			MyBase.Rennder(g, offset)
			' When asked to render at its Location, the origin is shifted by Location and shifted
			' back by the same amount at the end, so the caller's transform comes back unchanged;
			' name and hint draw at the shifted origin, and the grid applies its own Location
			' inside it.
			If offset = general.EOffset.Location Then g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
			RenderNameAndHint(g, general.EOffset.None)
			p_egMain.Rennder(g, general.EOffset.Location)
			If offset = general.EOffset.Location Then g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
		End Sub

		Public Function SetView_try(ByVal viewlist As UI_Table.CView_Grid_Element) As general.ETryOpenResult
			' Always reports OK; the view is applied to all grid components.
			SetView_try = general.ETryOpenResult.OK
			p_egMain.SetView(viewlist, UI_Table.WElementGrid.EView_Components.All)
		End Function
        Public Sub New(ByVal store As Store.CStore, ByVal env As IXTETO.Calc.IEnv, ByVal odRoot As IXTETO.Calc.IObjDef, ByVal objContext As IXTETO.Calc.IObj, ByVal sName As String, ByVal sHint As String, ByVal idPropDef As Int32, ByVal termFilter As IXTETO.Calc.CTerm, ByVal DisplayStyle As UI_General.EDisplayStyle)
            MyBase.New(store, idPropDef, DisplayStyle)
            gAssert(Not env Is Nothing, "")
            Me.SetNameAndHint(sName, sHint)
            ' Starting height is 175; no grid is created or installed here, so the subclass
            ' constructor must build the grid and then call Event_GridSet and InstallEgMain.
            Me.Height = 175
        End Sub
        Public Overridable ReadOnly Property p_sTotalViewKey() As String
            Get 'This code should be moved to the ModuleCalc..
                ' The key is the host's type record id, a colon and this clause's id; for example,
                ' type record "T" with id 12 gives "T:12". Without a host it returns an empty
                ' string.
                If Not p_eiidHost Is Nothing Then Return p_eiidHost.p_sTypeRecId + ":" + p_id.ToString
                Return ""
            End Get
        End Property
        Friend Overrides Function DoSetHost_Try(ByVal ua As Calc.CUpdateArgs, ByVal SetHostMode As GenericUI.ESetHostMode) As general.ETryOpenResult
            gAssert(p_egMain.p_Rows.Count >= 0, "")

            DoSetHost_Try = general.ETryOpenResult.OK
            ' With a host, the grid is rooted at p_objListHost using the given mode; without one,
            ' the result is GeneralFailure and the grid is not touched.
            If Not p_eiidHost Is Nothing Then DoSetHost_Try = p_egMain.SetRoot_try(p_objListHost, SetHostMode, ua) Else DoSetHost_Try = ETryOpenResult.GeneralFailure
        End Function
        Friend Overrides Sub OnCmdManagementChanged()
            ' Only the grid receives the repository; the base handler is not called.
            p_egMain.SetCmdManamgerReposotory(p_CmdMngr_Reposatory)
        End Sub
        Private Sub c_main_Event_FilterConditionsMightHaveChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_main.Event_FilterConditionsMightHaveChanged
            ' Any possible filter change asks the store to recalculate according to the user's
            ' policy, passing False.
            m_store.RecalculateAccordingToUserPolicy_val(False)
        End Sub

        Private Sub c_main_Event_Navigate(ByVal sender As Object, ByVal e As UI_General.CEventArgs_Navigate) Handles c_main.Event_Navigate
            ' Navigation coming from the grid is tagged as coming from the edit control before
            ' this clause raises it.
            e.m_NavSource = ENavSource.EditControl
            OnNavigate(e)
        End Sub

        Private Sub c_main_Event_SavableViewChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_main.Event_SavableViewChange
            ' Ignored when the clause has no page parent.
            If Not m_pageParent Is Nothing Then m_pageParent.OnSavableViewChange()
        End Sub
    End Class
End Namespace
