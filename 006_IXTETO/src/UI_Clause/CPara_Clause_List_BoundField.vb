' A list paragraph bound to a field definition and shown as an element grid. The constructor picks
' an aggregate grid when the field is a reference list and a composite grid otherwise, then
' installs it through the list base. The bound field is never stored: it is always read back from
' the grid's p_fdReal. Design updates copy the field's marker and hint onto the paragraph and flag
' Changed, and the base design update runs only when nothing changed. Name and hint edits go to
' the integral-DD module against that field.
Imports IXTETO.GenericUI.FieldViews

Namespace UI_Clause
  Friend Class CPara_Clause_List_BoundField
    Inherits CPara_Clause_List

    ''' <summary>
    ''' The grid, which also holds the bound field through p_fdReal.
    ''' </summary>
    Protected WithEvents c_main As IXTETO.UI_Table.WElementGrid_R_Field


    ''' <summary>
    ''' The property name is the bound field's name, taken from the grid.
    ''' </summary>
    Public Overrides ReadOnly Property p_sPropertyName() As String
      Get
        If Not Me.c_main Is Nothing AndAlso Not Me.c_main.p_fdReal Is Nothing Then
          Return Me.c_main.p_fdReal.p_sName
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

    ''' <summary>
    ''' Unlike p_sPropertyName, this does not check for a missing grid or field.
    ''' </summary>
    Public Overrides ReadOnly Property p_sName() As String
      Get
        Return Me.c_main.p_fdReal.p_sName
      End Get
    End Property

    Public Overrides ReadOnly Property p_bmiIcon() As Integer
      Get
        Return 12
      End Get
    End Property

    ''' <summary>
    ''' Reads the field from the grid on each call; p_fdHardBoundChild and the name and hint
    ''' handlers use it.
    ''' </summary>
    Public ReadOnly Property p_fdBound() As IXTETO.Element.CFieldDef
      Get
        Return Me.c_main.p_fdReal
      End Get
    End Property
    Public Overrides ReadOnly Property p_fdHardBoundChild() As IXTETO.Element.CFieldDef
      Get
        Return Me.p_fdBound
      End Get
    End Property

    ''' <summary>
    ''' Each difference between this paragraph and the field (marker from m_sMarker, and hint) is
    ''' copied over and sets Changed to Yes. For example, a label "Qty" under a field marked
    ''' "Quantity" becomes "Quantity", and the method returns OK without calling the base update.
    ''' </summary>
    Public Overrides Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As IXTETO.general.ETryOpenResult
      Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      If tor = IXTETO.general.ETryOpenResult.OK Then
        If Not Me.c_main Is Nothing Then
          If Not Me.c_main.p_fdReal Is Nothing Then
            Dim sMarkerBound As String = Me.c_main.p_fdReal.m_sMarker
            If Me.p_sPropertyMarker <> sMarkerBound Then
              Changed = IXTETO.UI_Page.EChanged.Yes
              Me.p_sPropertyMarker = sMarkerBound
            End If
            If DirectCast(Me, IXTETO.UI_Page.CNamed).p_sHint <> Me.c_main.p_fdReal.p_sHint Then
              Changed = IXTETO.UI_Page.EChanged.Yes
              DirectCast(Me, IXTETO.UI_Page.CNamed).p_sHint = Me.c_main.p_fdReal.p_sHint
            End If
          Else
            IXTETO.general.modGeneral.gStop()
          End If
        Else
          IXTETO.general.modGeneral.gStop()
        End If
      End If

      ' The base design update runs only when this pass and the caller left Changed at No.
      If tor = IXTETO.general.ETryOpenResult.OK And Changed = IXTETO.UI_Page.EChanged.No Then
        Return MyBase.UpdateDesign_try(ua, Changed)
      End If
      Return tor
    End Function

    ''' <summary>
    ''' Adds no check of its own; the result is the base update's result.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
      Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK


      If tor = IXTETO.general.ETryOpenResult.OK Then
        tor = MyBase.Update_try(ua)
      End If
      Return tor
    End Function


    ''' <summary>
    ''' Marker validation and the applied marker and hint changes need a parent, for its environment
    ''' and the context element type.
    ''' </summary>
    Protected Overrides Function Event_ValidatingName(ByVal sName As String, ByVal e As System.ComponentModel.CancelEventArgs) As Boolean
      Return IXTETO.UI_IntegralDd.mod_IntegralDD.ValidateFieldMarkerChange(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_fdBound, sName, e)
    End Function

    Protected Overrides Function Event_NameValidated_val(ByVal sName As String) As IXTETO.general.EOpenResult
      Return IXTETO.UI_IntegralDd.mod_IntegralDD.ApplyFieldMarkerChange_val(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_fdBound, sName)
    End Function
    Protected Overrides Function Event_HintValidated_val(ByVal sHint As String) As IXTETO.general.EOpenResult
      Return IXTETO.UI_IntegralDd.mod_IntegralDD.ApplyFieldHintChange_val(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_fdBound, sHint)
    End Function

    Public Overrides Function GetVip(ByVal env As IXTETO.calc.IEnv) As IXTETO.UI_IntegralDd.CViewItemProperties
      Return Nothing
    End Function

    Public Overrides ReadOnly Property p_PropertyType() As IXTETO.UI_IntegralDd.EPropertyType
      Get
        Return IXTETO.UI_IntegralDd.EPropertyType.FieldDef
      End Get
    End Property


    ''' <summary>
    ''' fdBound.p_id is read before anything else, and p_bIsRefList chooses between the aggregate
    ''' grid and the composite grid.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As IXTETO.calc.IEnv, ByVal etRoot As IXTETO.Element.CElementType, ByVal objContext As IXTETO.calc.IObj, ByVal sName As String, ByVal sHint As String, ByVal fdBound As IXTETO.Element.CFieldDef, ByVal termFilter As IXTETO.calc.CTerm, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
      MyBase.New(store, env, etRoot, objContext, sName, sHint, fdBound.p_id, termFilter, DisplayStyle)

      If fdBound.p_bIsRefList Then
        Me.c_main = New IXTETO.UI_Table.WElementGrid_R_Field_Agr(store, fdBound, env, objContext, IXTETO.UI_General.EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, IXTETO.UI_General.EWeight.View)
      Else
        Me.c_main = New IXTETO.UI_Table.WElementGrid_R_Field_Comp(store, fdBound, env, objContext, IXTETO.UI_General.EStandardCmdManagerDisplayPolicy.WhenActive, DisplayStyle, IXTETO.UI_General.EWeight.View)
      End If

      Event_GridSet(Me.c_main)
      Me.InstallEgMain()
    End Sub



    ''' <summary>
    ''' Returns the grid's field, or Nothing while there is no grid.
    ''' </summary>
    Public Overrides ReadOnly Property p_pdHardBoundChild() As IXTETO.calc.IPropDef
      Get
        If Not c_main Is Nothing Then
          Return c_main.p_fdReal
        End If
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property p_bIsHard() As Boolean
      Get
        Return True
      End Get
    End Property

    Friend Overrides ReadOnly Property p_ParaClauseType() As EParaClause_Type
      Get
        Return EParaClause_Type.HardList
      End Get
    End Property

    ''' <summary>
    ''' Asserts that the grid is valid, takes a view element from it, and builds a hard list view
    ''' item with this paragraph's id and the grid's field.
    ''' </summary>
    Friend Overrides Function MakeViewItem() As CViewItem_Clause
      IXTETO.general.modGeneral.gAssert(Me.c_main.p_bIsVallid, "")
      Dim eg As IXTETO.UI_Table.CView_Grid_Element = Me.c_main.MakeViewElementGrid
      Return New CViewItem_Clause_List_Hard(Me.m_store, Me.p_idPropDef, Me, Me.c_main.p_fdReal, eg)
    End Function


    ''' <summary>
    ''' Rows of the list are hosted by the host element id reached through the parent.
    ''' </summary>
    Friend Overrides ReadOnly Property p_objListHost() As IXTETO.calc.IObj
      Get
        Return Me.p_eiidHost
      End Get
    End Property

  End Class
End Namespace
