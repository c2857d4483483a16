' A list paragraph bound to a calculation property definition and shown as a calculated element
' grid. The constructor builds the grid with a term supplier for the bound property, then hands it
' to the list base through Event_GridSet and InstallEgMain. Design updates first check that the
' property still asks to be shown as a table. If it does not, the paragraph asks its parent to
' expect a different bound paragraph for that property id and reports Invallid. Name and hint
' edits go to the integral-DD module against the bound calc property, and the grid's savable view
' changes are forwarded to the page.
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.general
Namespace UI_Clause
  Friend Class CPara_Clause_List_BoundCalc
    Inherits CPara_Clause_List

    ''' <summary>
    ''' WithEvents, so c_main_Event_SavableViewChange receives the grid's savable view changes.
    ''' </summary>
    Protected WithEvents c_main As IXTETO.UI_Table.WElementGrid_R_Calc
    ''' <summary>
    ''' Bound calculation property, set once in the constructor and read by naming, validity, design
    ''' updates and view item creation.
    ''' </summary>
    Private m_cpBound As IXTETO.Element.CCalculationPropertyDef

    Public Overrides ReadOnly Property p_sPropertyName() As String
      Get
        If Not Me.m_cpBound Is Nothing Then
          Return Me.m_cpBound.p_sName
        End If
        IXTETO.general.modGeneral.gStop()
        Return ""
      End Get
    End Property

    Public Overrides ReadOnly Property p_bIsShowableAsTableFromBinding() As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Rows of the list are hosted by the host element id reached through the parent.
    ''' </summary>
    Friend Overrides ReadOnly Property p_objListHost() As IXTETO.calc.IObj
      Get
        Return Me.p_eiidHost
      End Get
    End Property

    Public Overrides ReadOnly Property p_egMain() As IXTETO.UI_Table.WElementGrid_R
      Get
        Return Me.c_main
      End Get
    End Property

    Public Overrides ReadOnly Property p_ToolTipDesc() As IXTETO.general.CToolTipDesc
      Get
        Return New IXTETO.general.CToolTipDesc("", "Table")
      End Get
    End Property

    Public Overrides ReadOnly Property p_sName() As String
      Get
        If Not Me.m_cpBound Is Nothing Then
          Return Me.m_cpBound.p_sName
        End If
        Return ""
      End Get
    End Property

    Public Overrides ReadOnly Property p_bmiIcon() As Integer
      Get
        Return 2
      End Get
    End Property

    Public ReadOnly Property p_cpBound() As IXTETO.Element.CCalculationPropertyDef
      Get
        Return Me.m_cpBound
      End Get
    End Property

    ''' <summary>
    ''' Valid only when the base check passes and, if a calc property is bound, it is itself valid
    ''' and still flagged to display as a table.
    ''' </summary>
    Friend Overrides Function p_bIsVallid(ByVal RequireParent As ERequireParent) As Boolean
      If Not MyBase.p_bIsVallid(RequireParent) Then
        Return False
      End If
      If Not Me.m_cpBound Is Nothing Then
        If Not Me.m_cpBound.p_bIsVallid Then
          Return False
        End If
        If Not Me.m_cpBound.p_bDisplayAsTable Then
          Return False
        End If
      End If
      Return True
    End Function

    ''' <summary>
    ''' When the bound property no longer displays as a table, the parent is told to expect another
    ''' paragraph for its id, with a condition tied to this paragraph and automatic clearance. The
    ''' result is Invallid and Changed is Yes. Otherwise validity is checked and the marker and hint
    ''' are synced.
    ''' </summary>
    Public Overrides Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As IXTETO.general.ETryOpenResult
      Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      If Not Me.m_cpBound Is Nothing AndAlso Not Me.m_cpBound.p_bDisplayAsTable Then
        Me.p_ppe_Parent.RegisterExpectedBoundParagraph("", Me.m_cpBound.p_id, New IXTETO.UI_Page.CParaCondition(Me), WPage_Paras_Element.EClearance.Automatic)
        tor = general.ETryOpenResult.Invallid
        Changed = IXTETO.UI_Page.EChanged.Yes
      End If
      If tor = IXTETO.general.ETryOpenResult.OK AndAlso Not Me.p_bIsVallid Then
        tor = general.ETryOpenResult.Invallid
      End If
      If tor = IXTETO.general.ETryOpenResult.OK Then
        Me.EnsureNameMatchesHardBoundTarget()
      End If
      ' The base design update runs only when nothing has been flagged as changed, including a
      ' Changed of Yes passed in by the caller.
      If tor = IXTETO.general.ETryOpenResult.OK And Changed = IXTETO.UI_Page.EChanged.No Then
        Return MyBase.UpdateDesign_try(ua, Changed)
      End If
      Return tor
    End Function

    ''' <summary>
    ''' An invalid paragraph returns Invallid without calling the base update.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
      Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      If tor = IXTETO.general.ETryOpenResult.OK AndAlso Not Me.p_bIsVallid Then
        tor = general.ETryOpenResult.Invallid
      End If
      If tor = IXTETO.general.ETryOpenResult.OK Then
        tor = MyBase.Update_try(ua)
      End If
      Return tor
    End Function

    ''' <summary>
    ''' Name and hint handling all need a parent, for its environment and the context element type.
    ''' </summary>
    Protected Overrides Function Event_ValidatingName(ByVal sName As String, ByVal e As System.ComponentModel.CancelEventArgs) As Boolean
      Return IXTETO.UI_IntegralDd.mod_IntegralDD.ValidateFieldMarkerChange(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_cpBound, sName, e)
    End Function

    Protected Overrides Function Event_NameValidated_val(ByVal sName As String) As IXTETO.general.EOpenResult
      Return IXTETO.UI_IntegralDd.mod_IntegralDD.ApplyFieldMarkerChange_val(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_cpBound, sName)
    End Function
    Protected Overrides Function Event_HintValidated_val(ByVal sHint As String) As IXTETO.general.EOpenResult
      Return IXTETO.UI_IntegralDd.mod_IntegralDD.ApplyFieldHintChange_val(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_cpBound, sHint)
    End Function
    Public Overrides Function GetVip(ByVal env As IXTETO.calc.IEnv) As IXTETO.UI_IntegralDd.CViewItemProperties
      Return Nothing
    End Function

    Public Overrides ReadOnly Property p_PropertyType() As IXTETO.UI_IntegralDd.EPropertyType
      Get
        Return IXTETO.UI_IntegralDd.EPropertyType.FieldDef
      End Get
    End Property
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As IXTETO.calc.IEnv, ByVal etRoot As IXTETO.Element.CElementType, ByVal objContext As IXTETO.calc.IObj, ByVal sName As String, ByVal sHint As String, ByVal cpBound As IXTETO.Element.CCalculationPropertyDef, ByVal termFilter As IXTETO.calc.CTerm, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
      MyBase.New(store, env, etRoot, objContext, sName, sHint, cpBound.p_id, termFilter, DisplayStyle)
      m_cpBound = cpBound
      If Not cpBound Is Nothing Then
        Dim tspd As New IXTETO.UI_Table.CTermSupplier_PropDef(etRoot, cpBound)

        Me.c_main = New IXTETO.UI_Table.WElementGrid_R_Calc(store, tspd, env, objContext, IXTETO.UI_General.EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, IXTETO.UI_General.EWeight.View)
      Else
        Me.c_main = New IXTETO.UI_Table.WElementGrid_R_Calc(store, env, objContext, IXTETO.UI_General.EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, IXTETO.UI_General.EWeight.View)
      End If
      Event_GridSet(Me.c_main)
      Me.InstallEgMain()
    End Sub




    ''' <summary>
    ''' Grid view changes that can be saved are passed to the page, and ignored while no page parent
    ''' is set.
    ''' </summary>
    Private Sub c_main_Event_SavableViewChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_main.Event_SavableViewChange
      If Not Me.m_pageParent Is Nothing Then
        Me.m_pageParent.OnSavableViewChange()
      End If
    End Sub

    ''' <summary>
    ''' Because the calc property is the hard-bound child, EnsureNameMatchesHardBoundTarget copies
    ''' its marker and hint onto this paragraph.
    ''' </summary>
    Public Overrides ReadOnly Property p_pdHardBoundChild() As IXTETO.calc.IPropDef
      Get
        Return Me.m_cpBound
      End Get
    End Property

    Public Overrides ReadOnly Property p_bIsHard() As Boolean
      Get
        Return True
      End Get
    End Property

    Friend Overrides ReadOnly Property p_ParaClauseType() As EParaClause_Type
      Get
        Return EParaClause_Type.ToughList
      End Get
    End Property

    ''' <summary>
    ''' Asserts that the grid is valid, takes a view element from it, and wraps it with the bound
    ''' calc property and this paragraph's id as a simple bound child view item.
    ''' </summary>
    Friend Overrides Function MakeViewItem() As CViewItem_Clause
      IXTETO.general.modGeneral.gAssert(Me.c_main.p_bIsVallid, "")
      Dim eg As IXTETO.UI_Table.CView_Grid_Element = Me.c_main.MakeViewElementGrid
      Return New CViewItem_Clause_Simple_Bound_Child(Me.m_store, Me.p_etContexxt, Me, Me.m_cpBound, "simple", Me.p_idPropDef, eg)
    End Function


  End Class
End Namespace
