' A concrete list clause for a soft, view-only calculated table whose grid is a
' WElementGrid_R_Calc. The constructor builds the grid, registers it with the base class through
' Event_GridSet and installs it; from then on p_egMain returns it, and the base list clause routes
' its work to it. Property-pane edits come back through UpdateProperties_val, which gives the grid
' a new literal term supplier and list definition. MakeViewItem records the grid's terms, format
' and view for saving. The parent paragraph element serves both as the list's host object and as
' the source of markers already in use.
Imports IXTETO.UI_Table
Imports IXTETO.UI_IntegralDd

Namespace UI_Clause
	Friend Class CPara_Clause_List_SoftCalc
		Inherits CPara_Clause_List
		''' <summary>
		''' Shadows the base c_main with the calculating grid type; the constructor also copies this
		''' grid into the base field, so both fields refer to the same grid.
		''' </summary>
		Protected WithEvents c_main As WElementGrid_R_Calc
		'===============================================================================
		Public Overrides ReadOnly Property p_sPropertyName() As String
			Get
				'Should be p_fdHardBoundChild.p_sName but may be too late to fix.
				Return IXTETO.Element.modElement.MarkerToName(p_sLabel)
			End Get
		End Property
		Friend Overrides ReadOnly Property p_objListHost() As IXTETO.Calc.IObj
			Get
				' The grid is rooted at the parent paragraph element.
				Return p_ppe_Parent
			End Get
		End Property
		Public Overrides ReadOnly Property p_egMain() As WElementGrid_R
			Get
				Return c_main
			End Get
		End Property
		Public Overrides ReadOnly Property p_bmiIcon() As Int32
			Get
				Return 3
			End Get
		End Property
		Friend Overrides ReadOnly Property p_Flags() As Calc.EPropDefFlags
			Get
				p_Flags = MyBase.p_Flags
				' BackAdder is added to the base flags only when the grid exists and has a back
				' adder.
				If Not c_main Is Nothing AndAlso c_main.p_bBackAdder Then _
					p_Flags = p_Flags Or Calc.EPropDefFlags.BackAdder
			End Get
		End Property
		Public Overrides ReadOnly Property p_sName() As String
			Get
				' Soft lists take their name from the label-derived property name, not from a
				' hard-bound child as the base class does.
				Return p_sPropertyName
			End Get
		End Property

        Public Overrides ReadOnly Property p_ToolTipDesc() As general.CToolTipDesc
            Get
                Return New general.CToolTipDesc("", _
                  "Soft Table - this view only")
            End Get
        End Property
		Friend Overrides Sub OnLabelChanged()
			MyBase.OnLabelChanged()
			' A label change counts as a savable view change, and the label becomes the property
			' marker, so p_sPropertyName follows it.
			If Not m_pageParent Is Nothing Then m_pageParent.OnSavableViewChange()
			p_sPropertyMarker = p_sLabel
		End Sub
		Public Overrides Function UpdateDesign_try(ByVal ua As Calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As general.ETryOpenResult
			UpdateDesign_try = general.ETryOpenResult.OK
			' Adds nothing of its own; the base list clause runs the grid-first design update.
			If UpdateDesign_try = general.ETryOpenResult.OK Then UpdateDesign_try = MyBase.UpdateDesign_try(ua, Changed)
		End Function
		Public Overrides Function Update_try(ByVal ua As Calc.CUpdateArgs) As general.ETryOpenResult
			Update_try = general.ETryOpenResult.OK
			Update_try = MyBase.Update_try(ua)
		End Function

		Public Overrides ReadOnly Property p_sTypedFormat() As String
			Get
				' "LT" for a plain list and "LTA" when the grid has a back adder; c_main must
				' already exist.
				p_sTypedFormat = "LT"
                If c_main.p_bBackAdder Then p_sTypedFormat &= "A"
			End Get
		End Property

        Public Overrides Function GetVip(ByVal env As Calc.IEnv) As CViewItemProperties
            ' Markers already used in the parent are gathered for the current marker, and the
            ' grid's term list is passed along with this clause's marker, hint and typed format.
            Return New CViewItemProperties_View(m_store, env, p_etContexxt, p_ppe_Parent, p_ppe_Parent.MakeListOfUsedMarkers(p_sPropertyMarker), _
                  p_sPropertyMarker, p_sHint, p_sTypedFormat, Me, c_main.p_termList, UI_INTEGRALDD.EVisibleAs.Paragraph, Me)
        End Function
        Public Overrides ReadOnly Property p_PropertyType() As UI_INTEGRALDD.EPropertyType
            Get
                Return UI_INTEGRALDD.EPropertyType.view_Calc_table
            End Get
        End Property
        Public Overrides Function UpdateProperties_val(ByVal vip As CViewItemProperties) As general.EOpenResult
            ' Marker and hint are applied first; the grid then gets a new literal term supplier
            ' built from the edited list definition and reloads that definition, resetting only if
            ' it differs.
            p_sPropertyMarker = vip.p_sMarker
            p_sHint = vip.p_sHint
            c_main.ReloadWithNewTermSupplier( _
              New CTermSupplier_Litteral(vip.p_Eld.p_odRoot, vip.p_Eld.p_termList, vip.p_Eld.p_bBackAdder))
            c_main.ReloadWithNewExpListDef(vip.p_Eld, WElementGrid_R_Calc.EReset.IfDifferent)
            Return general.EOpenResult.OK
        End Function

		Public Sub New(ByVal store As Store.CStore, ByVal env As IXTETO.Calc.IEnv, ByVal etRoot As IXTETO.Calc.IObjDef, ByVal objContext As IXTETO.Calc.IObj, ByVal sName As String, ByVal sHint As String, ByVal idPropDef As Int32, ByVal eld As UI_Table.CListDef_Term, ByVal termFilter As Calc.CTerm, ByVal DisplayStyle As UI_General.EDisplayStyle)
			MyBase.New(store, env, etRoot, objContext, sName, sHint, idPropDef, termFilter, DisplayStyle)
			' With a list definition, the grid starts from a literal term supplier built from its
			' root, terms and back-adder flag; otherwise the grid constructor without a supplier
			' is used.
			If Not eld Is Nothing Then
                Dim tsl As New CTermSupplier_Litteral(eld.p_odRoot, eld.p_termList, eld.p_bBackAdder)
                c_main = New WElementGrid_R_Calc(store, _
              tsl, _
            env, objContext, UI_General.EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, IXTETO.UI_General.EWeight.View)
            Else
                c_main = New WElementGrid_R_Calc(store, env, objContext, UI_General.EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, IXTETO.UI_General.EWeight.View)
            End If
            c_main.m_weight = IXTETO.UI_General.EWeight.View

            ' Order matters: the grid must exist before Event_GridSet hands it to the base class,
            ' and InstallEgMain reads it through p_egMain.
            Event_GridSet(c_main)
            InstallEgMain()
        End Sub
        Public Overrides ReadOnly Property p_bIsHard() As Boolean
            Get
                Return False
            End Get
        End Property
        Friend Overrides ReadOnly Property p_ParaClauseType() As EParaClause_Type
            Get
                Return EParaClause_Type.SoftList
            End Get
        End Property
        Friend Overrides Function MakeViewItem() As CViewItem_Clause
            ' The grid must be valid before its view is captured.
            IXTETO.general.modGeneral.gAssert(c_main.p_bIsVallid(), "")
            Dim view_result As UI_Table.CView_Grid_Element = c_main.MakeViewElementGrid
            ' The saved item records the grid's terms, the typed format, the property id, the
            ' captured view and the back-adder flag.
            Return New CViewItem_Clause_Simple_Term(MyBase.m_store, p_etContexxt, Me, c_main.p_termList, p_sTypedFormat, p_idPropDef, view_result, c_main.p_bBackAdder)

        End Function
	End Class

End Namespace
