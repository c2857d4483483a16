' A paragraph clause that hosts a WSpinTable and passes rendering, printing, updates, naming,
' property edits and check states through to it. The constructor creates the spin table, lays it
' out top-down with visible column splits and gives it its term list. Later, Event_AddedToParent
' and Event_PageParentSet hand it the parent paragraph element as calculation context and as page
' host. Property-pane edits replace the marker, hint and term list, and MakeViewItem wraps the
' spin table for saving. Some members check c_Spin for Nothing, while others use it directly and
' rely on the constructor having created it.
Imports IXTETO.UI_IntegralDd

Namespace UI_Clause
    Friend Class CPara_Clause_SpinTable
        Inherits CPara_Clause
        ''' <summary>
        ''' Created in the constructor after the base constructor runs; its Event_SavableViewChange
        ''' is handled at the end of the class.
        ''' </summary>
        Friend WithEvents c_Spin As UI_Spin.WSpinTable
        Public Overrides Sub ClearHost()
            If Not c_Spin Is Nothing Then c_Spin.ClearHost()
        End Sub
        Public Overrides ReadOnly Property p_bMayHaveVerticalLayout() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides Sub SetViewEditMode(ByVal vem As UI_General.EViewEditMode)
            MyBase.SetViewEditMode(vem)
            ' The base clause is told first, and the mode is passed to the spin table unchanged.
            If Not c_Spin Is Nothing Then c_Spin.SetViewEditMode(vem)
        End Sub
        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            ' The Nothing check covers calls that arrive before the constructor has created
            ' c_Spin.
            If Not c_Spin Is Nothing Then c_Spin.p_font = Me.Font
        End Sub
        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.GeneraL.EOffset)
            MyBase.Rennder(g, offset)
            ' Same origin shift as the list clause: shift by Location, draw name and hint, let the
            ' spin table apply its own Location, then shift back by the same amount.
            If offset = general.EOffset.Location Then g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
            RenderNameAndHint(g, general.EOffset.None)
            c_Spin.Rennder(g, general.EOffset.Location)
            If offset = general.EOffset.Location Then g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
        End Sub
        Public Overrides ReadOnly Property p_sPropertyName() As String
            Get
                Return IXTETO.Element.modElement.MarkerToName(p_sLabel)
            End Get
        End Property
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As Calc.CUpdateArgs)
            'Called by CUL.. Is that necessary for Spin Table?
            MyBase.MarkNonGarbage(idGarbageCollectionCycle)
            ' The base clause is marked first, then the spin table.
            c_Spin.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub
        Friend Overrides Function PrintPage(ByVal PageContext As IXTETO.GeneraL.CPageContext, _
                ByVal PrintPos As IXTETO.GeneraL.CPrintPos) As IXTETO.GeneraL.EPrintPrepState
            ' The spin table is the printable content, followed by p_BottomGap.
            PrintPage = PrintPrintableContent(PageContext, PrintPos, c_Spin, p_BottomGap)
        End Function
        Friend Overrides Sub PrePrint(ByVal PrePrintCmd As IXTETO.GeneraL.EPrePrintCmd, _
                                      ByVal PrePrintDetail As IXTETO.GeneraL.CPrePrintDetail)
            c_Spin.PrePrint(PrePrintCmd, PrePrintDetail)
        End Sub
        Public Overrides ReadOnly Property p_bmiIcon() As Int32
            Get
                Return 16
            End Get
        End Property

        Friend Overrides Function MakeCheckState(ByVal PageStateBit As UI_Page.EPageStateBit) As TestScript.CCheckState
            MakeCheckState = MyBase.MakeCheckState(PageStateBit)
			' The spin table's state is nested under any base state that is not Nothing, whatever
			' bits PageStateBit holds.
			If Not MakeCheckState Is Nothing Then _
				MakeCheckState.AddSubState(c_Spin.MakeCheckState, 0)
        End Function
        Friend Sub ResetConditions()
            If Not c_Spin Is Nothing Then c_Spin.ResetConditions()
        End Sub
        '==============================User Attribut Property Pane==================================
        Public Overrides Function GetVip(ByVal env As Calc.IEnv) As CViewItemProperties
            Dim collUsedMarkers As Collection
            ' Markers already used in the parent paragraph are gathered for the current marker for
            ' the property pane.
            collUsedMarkers = p_ppe_Parent.MakeListOfUsedMarkers(p_sPropertyMarker)
            Return New CViewItemProperties_View(m_store, env, p_etContexxt, p_ppe_Parent, _
                  collUsedMarkers, p_sPropertyMarker, p_sHint, c_Spin.p_termList, UI_INTEGRALDD.EVisibleAs.Paragraph, Nothing)
        End Function
        Public Overrides ReadOnly Property p_PropertyType() As UI_INTEGRALDD.EPropertyType
            Get
                Return UI_INTEGRALDD.EPropertyType.SpinTable_View
            End Get
        End Property
        Public Overrides Function UpdateProperties_val(ByVal vip As UI_INTEGRALDD.CViewItemProperties) As general.EOpenResult
            p_sPropertyMarker = vip.p_sMarker
            p_sHint = vip.p_sHint
            ' The edited term replaces the spin table's term list directly; no reload is requested
            ' here.
            c_Spin.p_termList = vip.p_term
            Return general.EOpenResult.OK
        End Function
        Friend Overrides Sub OnCmdManagementChanged()
            MyBase.OnCmdManagementChanged()
			' A missing spin table goes to gStop instead of receiving the repository.
			If Not c_Spin Is Nothing Then
                c_Spin.SetCmdManamgerReposotory(Me.p_CmdMngr_Reposatory)
            Else
                general.modGeneral.gStop()
            End If
        End Sub
        Public Overrides Function Update_try(ByVal ua As Calc.CUpdateArgs) As general.ETryOpenResult
            Update_try = general.ETryOpenResult.OK
			' The spin table updates first; the base update runs only if the spin table returned
			' OK.
			Update_try = c_Spin.Update_try(ua)
			If Update_try = general.ETryOpenResult.OK Then _
					Update_try = MyBase.Update_try(ua)
		End Function
        '-------------------------------------------------------------------------------
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
			' The spin table's window name is this clause's name plus ".spin".
			c_Spin.SetWinName(sWinName + ".spin")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_Spin.ClearWinName()
        End Sub
        Friend Overrides Function DoSetHost_Try(ByVal ua As Calc.CUpdateArgs, ByVal SetHostMode As GenericUI.ESetHostMode) As general.ETryOpenResult

        End Function

        Friend Overrides ReadOnly Property p_ParaClauseType() As UI_Clause.EParaClause_Type
            Get
                Return EParaClause_Type.Table
            End Get
        End Property
        Public Overloads Sub SetView(ByVal vs As CViewItem_Clause_SpinTable)
            If Not c_Spin Is Nothing Then
				c_Spin.SetView(vs)
            End If
        End Sub
        Public Overrides Sub Event_AddedToParent()
            ' When the clause is added, the parent paragraph element becomes the spin table's
            ' calculation context.
            c_Spin.SetCalcContextObject(p_ppe_Parent)
        End Sub
        Public Overrides Sub Event_PageParentSet()
            ' The same parent element becomes the page host once the page parent is set.
            c_Spin.SetPageHost(p_ppe_parent)
        End Sub
        Public Sub New(ByVal store As Store.CStore, ByVal env As IXTETO.Calc.IEnv, ByVal odHost As IXTETO.Calc.IObjDef, ByVal sName As String, ByVal sHint As String, ByVal termList As IXTETO.Calc.CTerm, ByVal idPropDef As Int32, ByVal DisplayStyle As UI_General.EDisplayStyle)

			MyBase.New(store, idPropDef, DisplayStyle)
            ' The command manager display policy is Allways, unlike the WhenActive policy the soft
            ' list passes to its grid.
            c_Spin = New UI_Spin.WSpinTable(store, env, UI_General.EStandardCmdManagerDisplayPolicy.Allways, DisplayStyle)
			' The top-down layout keeps column splits visible.
			SetLayout_Control(c_Spin, EParaLayout.TopDown, UI_Page.EParaLayoutFlags.ColSplitsVisible)
			SetNameAndHint(sName, sHint)
			' The term list is set after the layout, name and hint are in place.
			c_Spin.p_termList = termList
		End Sub
		Friend Overrides Function MakeViewItem() As CViewItem_Clause
			' The view item keeps a reference to the spin table itself along with the property id.
			MakeViewItem = New CViewItem_Clause_SpinTable(m_store, Me, c_Spin, p_idPropDef)
		End Function
		Friend Overrides ReadOnly Property p_iPrefferedHeight() As Int32
			Get
				Return 100
			End Get
		End Property
		Friend Overrides Sub ReformatToPosition(ByVal iWidth As Int32)
			MyBase.ReformatToPosition(iWidth)
		End Sub

        Private Sub c_Spin_Event_SavableViewChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Spin.Event_SavableViewChange
            ' Forwarded only when a page parent exists.
            If Not (m_pageParent Is Nothing) Then m_pageParent.OnSavableViewChange()
        End Sub
    End Class
End Namespace
