' Base class for page paragraphs ("clauses") that sit inside a WPage_Paras_Element and also serve
' as property definitions through IPropDef. The logical parent is set with SetContextPageParent,
' and most context is reached through it: the host element id, the environment, the context menu
' and the element type. DoTearDown clears that parent. Focus changes drive a furniture-selected
' flag, which notifies the parent. Setting the host runs SetHost_val, then SetHost_try, then the
' subclass's DoSetHost_Try, with one retry inside a freshly opened read session when the first try
' reports no readable session. Printing hands the body to an IPrintable and then draws the name,
' hint and icon at the paragraph's top.
Namespace UI_Clause
  Friend MustInherit Class CPara_Clause
    Inherits IXTETO.UI_Page.CPara
    Implements IXTETO.calc.IPropDef

    ''' <summary>
    ''' Logical parent element, assigned only by SetContextPageParent and cleared in DoTearDown; it
    ''' is Nothing until then, and every parent-derived property below checks for that except
    ''' p_etContexxt.
    ''' </summary>
    Public ReadOnly Property p_ppeParent() As WPage_Paras_Element
      Get
        Return m_ppeParent
      End Get
    End Property

    Private m_ppeParent As WPage_Paras_Element
    ''' <summary>
    ''' Identifier given to the constructor and exposed unchanged as both p_idPropDef and
    ''' IPropDef.p_id.
    ''' </summary>
    Private m_idPropDef As Integer = 0

    ''' <summary>
    ''' Runs the base teardown first, then drops the parent link and disposes the whole edit control
    ''' tree. After this, host, environment and context-menu lookups through the parent yield
    ''' Nothing.
    ''' </summary>
    Public Overrides Sub DoTearDown()
      MyBase.DoTearDown()
      m_ppeParent = Nothing
      If Not c_controlEdit Is Nothing Then
        IXTETO.general.modGenerlPublic.TearDownAndDispose_ControlTree(c_controlEdit)
        c_controlEdit = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Showing or hiding the hint changes the space the paragraph needs, so a resize check follows
    ''' every visibility change.
    ''' </summary>
    Public Overrides Sub OnHintVisibilityChanged()
      MyBase.OnHintVisibilityChanged()
      Event_MightNeedResize()
    End Sub
    ''' <summary>
    ''' After base handling, the double-click is passed to the parent element together with this
    ''' paragraph; it is ignored when no parent has been set.
    ''' </summary>
    Protected Overrides Sub Event_Name_DoubleClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      MyBase.Event_Name_DoubleClicked(sender, e)
      If Not m_ppeParent Is Nothing Then
        m_ppeParent.Event_ParaNameDoubleClicked(Me)
      End If
    End Sub


    Public Overridable Sub SetViewEditMode(ByVal vem As IXTETO.UI_General.EViewEditMode)
      'NOP
    End Sub
    Public Overridable Sub Depopulate()
      'NOP
    End Sub
    ''' <summary>
    ''' Each concrete clause must supply these. DoSetHost_Try is reached only through SetHost_try,
    ''' which raises Event_HostHasBeenSet_base when the result is OK.
    ''' </summary>
    Public MustOverride ReadOnly Property p_sPropertyName() As String
    Friend MustOverride ReadOnly Property p_ParaClauseType() As EParaClause_Type
    Public MustOverride Sub ClearHost()
    Friend MustOverride Function DoSetHost_Try(ByVal ua As IXTETO.calc.CUpdateArgs, ByVal SetHostMode As IXTETO.GenericUI.ESetHostMode) As IXTETO.general.ETryOpenResult
    ''' <summary>
    ''' The marker is stored as the paragraph label: reading returns p_sLabel and writing goes
    ''' through SetLabel, so the marker and the visible label are always the same string. p_sMarker
    ''' exposes the same value to IPropDef.
    ''' </summary>
    Public Property p_sPropertyMarker() As String
      Get
        Return p_sLabel
      End Get
      Set(ByVal value As String)
        SetLabel(value)
      End Set
    End Property

    Public Overridable ReadOnly Property p_bIsShowableAsTableFromBinding() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overridable Sub EnsureFormat()
      'NOP
    End Sub


    ''' <summary>
    ''' Takes the layout's data control as the edit control, or clears it when cData is Nothing.
    ''' p_bSubEntered, p_bIsLocallyEntered and DoTearDown all depend on this field.
    ''' </summary>
    Friend Overrides Sub SetLayout_Control(ByVal cData As IXTETO.UI_General.IHeightControled, ByVal layout As EParaLayout, ByVal ParaLayoutFlags As UI_Page.EParaLayoutFlags)
      MyBase.SetLayout_Control(cData, layout, ParaLayoutFlags)
      If Not cData Is Nothing Then
        p_controlEdit = cData.p_control
      Else
        p_controlEdit = Nothing
      End If
    End Sub

    Public Property p_controlEdit() As Control
      Get
        Return c_controlEdit
      End Get
      Set(ByVal value As Control)
        c_controlEdit = value
      End Set
    End Property
    Private c_controlEdit As Control

    ''' <summary>
    ''' True when focus is inside the paragraph but not inside the edit control, meaning it is on
    ''' the paragraph's own furniture such as the name or hint. Without an edit control this is
    ''' plain ContainsFocus.
    ''' </summary>
    Public ReadOnly Property p_bIsLocallyEntered() As Boolean
      Get
        If Not c_controlEdit Is Nothing Then
          Return ContainsFocus And Not c_controlEdit.ContainsFocus
        End If
        Return ContainsFocus
      End Get
    End Property
    ''' <summary>
    ''' Copies the marker and hint from the hard-bound property definition onto this paragraph. Each
    ''' value is written only when it differs, so unchanged values never go through SetLabel or the
    ''' hint setter. Without a hard-bound child nothing happens.
    ''' </summary>
    Protected Sub EnsureNameMatchesHardBoundTarget()
      If Not p_pdHardBoundChild Is Nothing Then
        If p_sPropertyMarker <> p_pdHardBoundChild.p_sMarker Then
          p_sPropertyMarker = p_pdHardBoundChild.p_sMarker
        End If
        ' The hint is compared and written through the CNamed member, not through this class's
        ' IPropDef p_sHint.
        If DirectCast(Me, IXTETO.UI_Page.CNamed).p_sHint <> p_pdHardBoundChild.p_sHint Then
          DirectCast(Me, IXTETO.UI_Page.CNamed).p_sHint = p_pdHardBoundChild.p_sHint
        End If
      End If
    End Sub

    Public Shadows Property Height() As Integer
      Get
        Return MyBase.Height
      End Get
      Set(ByVal value As Integer)
        MyBase.Height = value
      End Set
    End Property


    ''' <summary>
    ''' By default there is no bound field. p_pdHardBoundChild returns this value unless it is
    ''' overridden itself.
    ''' </summary>
    Public Overridable ReadOnly Property p_fdHardBoundChild() As IXTETO.Element.CFieldDef
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Parent changes refresh the context menu from the logical parent set by SetContextPageParent,
    ''' not from the WinForms Parent. The menu is cleared while no logical parent is known.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
      MyBase.OnParentChanged(e)
      If p_ppe_Parent Is Nothing Then
        p_ContextMenuStrip = Nothing
      Else
        p_ContextMenuStrip = p_ppe_Parent.p_ContextMenuStrip
      End If
    End Sub

    Public Overridable Sub Event_FurniatureSelected()
      If Not p_ppe_Parent Is Nothing Then
        p_ppe_Parent.Event_ClauseFurniatureSelected()
      End If
    End Sub
    Public Overridable Sub Event_FurniatureDeSelected()
      If Not p_ppe_Parent Is Nothing Then
        p_ppe_Parent.Event_ClauseFurniatureDeSelected()
      End If
    End Sub
    ''' <summary>
    ''' True only when an edit control exists and holds the focus.
    ''' </summary>
    Public ReadOnly Property p_bSubEntered() As Boolean
      Get
        Return (Not c_controlEdit Is Nothing) AndAlso _
          c_controlEdit.ContainsFocus
      End Get
    End Property
    ''' <summary>
    ''' True when the paragraph is selected and focus is either outside it or inside the edit
    ''' control, but not on its own furniture.
    ''' </summary>
    Public ReadOnly Property p_bSelectedButNotSubEntered() As Boolean
      Get
        Return p_IsSellected And Not p_bIsLocallyEntered
      End Get
    End Property

    Private m_bFurniatureSelected As Boolean = False
    ''' <summary>
    ''' The setter notifies only on a real change, so repeated focus events for the same state do
    ''' not reach the parent twice. OnGotFocus and OnLostFocus drive it.
    ''' </summary>
    Protected Property p_bFurniatureSelected() As Boolean
      Get
        Return m_bFurniatureSelected
      End Get
      Set(ByVal value As Boolean)
        If value <> m_bFurniatureSelected Then
          m_bFurniatureSelected = value
          If m_bFurniatureSelected Then
            Event_FurniatureSelected()
          Else
            Event_FurniatureDeSelected()
          End If
        End If
      End Set
    End Property

    Public Overridable Function GetVip(ByVal env As IXTETO.calc.IEnv) As IXTETO.UI_IntegralDd.CViewItemProperties
      Return Nothing
    End Function


    Public Overridable ReadOnly Property p_PropertyType() As IXTETO.UI_IntegralDd.EPropertyType
      Get
        Return IXTETO.UI_IntegralDd.EPropertyType.None
      End Get
    End Property
    Public Overridable Function UpdateProperties_val(ByVal vip As IXTETO.UI_IntegralDd.CViewItemProperties) As IXTETO.general.EOpenResult
      Return IXTETO.general.EOpenResult.OK
    End Function


    Public Overridable ReadOnly Property p_sTypedFormat() As String Implements IXTETO.calc.IPropDef.p_sTypedFormat
      Get
        Return ""
      End Get
    End Property

    Public Overridable ReadOnly Property p_bIsHard() As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' By default this is the field definition from p_fdHardBoundChild;
    ''' EnsureNameMatchesHardBoundTarget copies its marker and hint.
    ''' </summary>
    Public Overridable ReadOnly Property p_pdHardBoundChild() As IXTETO.calc.IPropDef
      Get
        Return p_fdHardBoundChild
      End Get
    End Property
    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)

      MyBase.OnDoubleClick(e)
    End Sub
    ''' <summary>
    ''' Shifts the graphics origin right by this paragraph's X, prints the body below the label area
    ''' with the bottom gutter held back, then shifts back. On the first sub-paragraph (m_iSubPara
    ''' 0) the start offset clears the hint label (side-by-side layout or visible vertical hint) or
    ''' else the name label, plus 4; for example, a hint bottom of 30 gives 34. Later sub-paragraphs
    ''' start at 0.
    ''' </summary>
    Protected Function PrintPrintableContent(ByVal PageContext As general.CPageContext, ByVal PrintPos As general.CPrintPos, ByVal printable As IXTETO.general.IPrintable, ByVal iBottomGutter As Integer) As IXTETO.general.EPrintPrepState
      PageContext.m_graphics.TranslateTransform(Me.Location.X, 0, Drawing2D.MatrixOrder.Prepend)
      Dim bIncludeInPage As Boolean
      Dim bIsVisible As Boolean
      ' The transform is captured before the body moves the print position, so the name and hint
      ' can later be drawn at the paragraph's top.
      Dim oXform As System.Drawing.Drawing2D.Matrix = PageContext.m_graphics.Transform
      Dim iY0 As Integer = 0
      If PrintPos.m_iSubPara = 0 Then
        If m_layout = EParaLayout.SideBySide Or p_bIsHintVisibleInVerticalFormat Then
          iY0 = c_lblHint.Bottom + 4
        ElseIf p_bIsNameShowing Then
          iY0 = c_lblName.Bottom + 4
        Else
          iY0 = 4
        End If
      End If
      bIncludeInPage = (PrintPos.m_iSubPara = 0)
      bIsVisible = False

      PageContext.MoveNextPrintY(iY0)
      ' The gutter is taken off the remaining height before printing so the body cannot use the
      ' room needed for the bottom line; it is given back after.
      PageContext.AlterPrintHeightRemaining(-iBottomGutter)
      Dim ePrintVisibility As IXTETO.general.EPrintPrepState = _
        printable.Print(PageContext, PrintPos)
      Select Case ePrintVisibility
        Case IXTETO.general.EPrintPrepState.Visible
          bIsVisible = True
        ' LastVisible falls through with bIsVisible still False: no bottom line is drawn, but name
        ' and hint still print on the first sub-paragraph.
        Case IXTETO.general.EPrintPrepState.LastVisible
        Case IXTETO.general.EPrintPrepState.OffPage
          ' OffPage returns at once, so nothing else is drawn here.
          bIncludeInPage = False
          Return IXTETO.general.EPrintPrepState.OffPage
      End Select
      PageContext.AlterPrintHeightRemaining(iBottomGutter)
      PageContext.MoveNextPrintY(iBottomGutter)
      If bIsVisible Then
        PrintBottomLine(PageContext)
      End If
      ' Name, hint and icon appear only on the page holding the first sub-paragraph. They are
      ' drawn with the saved top transform, then the current transform is put back.
      If bIncludeInPage Then
        Dim oXform0 As System.Drawing.Drawing2D.Matrix = PageContext.m_graphics.Transform
        PageContext.m_graphics.Transform = oXform
        RenderNameAndHint(PageContext.m_graphics, IXTETO.general.EOffset.None)
        DrawIcon(PageContext.m_graphics)
        PageContext.m_graphics.Transform = oXform0
      End If
      PageContext.m_graphics.TranslateTransform(-Me.Location.X, 0, Drawing2D.MatrixOrder.Prepend)
      Return ePrintVisibility
    End Function


    Friend Overridable ReadOnly Property p_Flags() As calc.EPropDefFlags Implements calc.IPropDef.p_Flags
      Get
        Return IXTETO.calc.EPropDefFlags.OnlyRead
      End Get
    End Property


    ''' <summary>
    ''' With ERequireParent.Yes, the paragraph is valid when there is no host or the host is
    ''' occupied. For any other value the function reaches its end and returns the Boolean default,
    ''' False.
    ''' </summary>
    Friend Overridable Function p_bIsVallid(ByVal RequireParent As ERequireParent) As Boolean
      If RequireParent = ERequireParent.Yes Then
        Return p_eiidHost Is Nothing OrElse p_eiidHost.p_bIsOccupied
      End If
    End Function
    ''' <summary>
    ''' The IPropDef form always checks with ERequireParent.Yes.
    ''' </summary>
    Public Function p_bIsVallid() As Boolean Implements IXTETO.calc.IPropDef.p_bIsVallid
      Return p_bIsVallid(ERequireParent.Yes)
    End Function
    Friend Overridable Sub Event_HostHasBeenSet_base()
    End Sub

    ''' <summary>
    ''' Reads the parent's element type without a Nothing check, so a parent must be set before this
    ''' is used.
    ''' </summary>
    Protected ReadOnly Property p_etContexxt() As IXTETO.Element.CElementType
      Get
        Return p_ppe_Parent.m_etContext
      End Get
    End Property

    Public Overloads Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
    End Sub

    Friend ReadOnly Property p_idPropDef() As Integer
      Get
        Return m_idPropDef
      End Get
    End Property
    ''' <summary>
    ''' Returns "" when the marker is acceptable, or else an error message. The marker is first
    ''' turned into a name, then checked by the base rules, then by the calc label rules with no
    ''' spaces allowed, then for uniqueness among the page's clause paragraphs, ignoring case.
    ''' </summary>
    Public Overrides Function IsLabelValid(ByVal sMarker As String) As String
      Dim sName As String = IXTETO.Element.modElement.MarkerToName(sMarker)
      Dim s As String = MyBase.IsLabelValid(sName)
      If s = "" Then
        Dim sName2 As String = sName
        ' The comparisons below use sName2 as it stands after this call.
        s = IXTETO.calc.modCalc.IsValidLabel(m_store, sName2, IXTETO.general.modGeneral.EAllowSpaces.No, "label")
        If s = "" Then
          ' Re-entering this paragraph's own current name, in any case, skips the uniqueness scan.
          ' For example, "total" against another paragraph named "Total" fails with the duplicate
          ' message.
          If sName2.ToLower <> Me.p_sPropertyName.ToLower Then
            For Each p As CPara_Clause In Me.m_pageParent.p_zParas
              If p IsNot Me AndAlso sName2.ToLower = p.p_sPropertyName.ToLower Then
                s = "Name is already used on this page."
                Exit For
              End If
            Next
          End If
        End If
      End If
      Return s
    End Function
    ''' <summary>
    ''' Names the selected bound field rep: its plain name when it has no m_rcld, otherwise its
    ''' display path built with "_" and "_R". "Id" becomes "Record". Returns Nothing when fb or its
    ''' selection is missing.
    ''' </summary>
    Protected Overridable Function GetAutoName(ByVal fb As IXTETO.GenericUI.ViewManagement.WProps_BoundField) As String
      If Not fb Is Nothing AndAlso Not fb.m_bfrSelected Is Nothing Then
        Dim sName As String = ""
        If fb.m_bfrSelected.m_rcld Is Nothing Then
          sName = fb.m_bfrSelected.m_sName(IXTETO.GenericUI.ViewManagement.CBoundFieldRep.EWithAdornemnts.No)
        Else
          sName = fb.m_bfrSelected.m_rcld.p_sDisplayPath("_", "_R")
        End If
        If sName = "Id" Then
          sName = "Record"
        End If
        Return sName
      End If
      Return Nothing
    End Function
    Public Overridable Sub Event_PageParentSet()
    End Sub

    ''' <summary>
    ''' The parent is stored before Event_PageParentSet runs, so overrides can already use
    ''' parent-derived properties.
    ''' </summary>
    Public Sub SetContextPageParent(ByVal ppeParent As WPage_Paras_Element)
      m_ppeParent = ppeParent
      Event_PageParentSet()
    End Sub

    Protected ReadOnly Property p_ppe_Parent() As WPage_Paras_Element
      Get
        Return m_ppeParent
      End Get
    End Property


    Protected ReadOnly Property p_odPageContext() As calc.IObjDef
      Get
        Return Me.p_ppe_Parent
      End Get
    End Property
    Protected ReadOnly Property p_objPageContext() As calc.IObj
      Get
        Return Me.p_ppe_Parent
      End Get
    End Property
    Protected ReadOnly Property p_Env() As calc.IEnv
      Get
        If Not Me.p_ppe_Parent Is Nothing Then
          Return Me.p_ppe_Parent.p_env
        End If
        Return Nothing
      End Get
    End Property
    Friend Overridable Function GetObjDef(ByVal idObjDef As Long) As calc.IObjDef
      Return Nothing
    End Function
    Friend Overridable ReadOnly Property p_Obj() As calc.IObj
      Get
        Return Nothing
      End Get
    End Property
    Public Overridable Function GetPropertyValue_try(ByRef value As Object, ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
      IXTETO.general.modGeneral.gStop()
    End Function
    Friend Overridable ReadOnly Property p_PropDefRepresemtation() As IXTETO.calc.IPropDef
      Get
        Return Nothing
      End Get
    End Property


    Friend Overridable ReadOnly Property p_ObjDef() As IXTETO.calc.IObjDef
      Get
        Return Nothing
      End Get
    End Property

    Public Overridable ReadOnly Property p_imgindIcon() As Integer Implements IXTETO.calc.IPropDef.p_imgindIcon
      Get
        Return 1
      End Get
    End Property
    Public Overridable Function MakeDataType() As IXTETO.calc.CDataType Implements IXTETO.calc.IPropDef.MakeDataType
      IXTETO.general.modGeneral.gStop()
      Return Nothing
    End Function
    Public Overridable ReadOnly Property p_dt() As IXTETO.calc.EDataType Implements IXTETO.calc.IPropDef.p_dt
      Get
        IXTETO.general.modGeneral.gStop()
      End Get
    End Property
    Public Overridable ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef Implements IXTETO.calc.IPropDef.p_RefObjDef
      Get
        IXTETO.general.modGeneral.gStop()
        Return Nothing
      End Get
    End Property

    Public Overridable ReadOnly Property p_type() As IXTETO.calc.EPropType Implements IXTETO.calc.IPropDef.p_type
      Get
        IXTETO.general.modGeneral.gStop()
      End Get
    End Property

    Public Overridable ReadOnly Property p_sName() As String Implements IXTETO.calc.IPropDef.p_sName
      Get
        Return Me.p_sPropertyName
      End Get
    End Property

    Public ReadOnly Property p_id() As Integer Implements IXTETO.calc.IPropDef.p_id
      Get
        Return Me.m_idPropDef
      End Get
    End Property

    ''' <summary>
    ''' With no host nothing is attempted and OK is returned. Otherwise it tries once; if that fails
    ''' only for lack of a readable session, it opens one, loads the host element, and retries once.
    ''' Failing to end the session turns the result into Disconnected. The try result is converted
    ''' with TorToEor.
    ''' </summary>
    Friend Function SetHost_val(ByVal SetHostMode As IXTETO.GenericUI.ESetHostMode) As IXTETO.general.EOpenResult
      Dim ua As IXTETO.calc.CUpdateArgs
      Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      If Me.p_eiidHost Is Nothing Then
      Else
        ua = New IXTETO.calc.CUpdateArgs(Me.p_db.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes), IXTETO.calc.EUpdateFlags.none, Nothing)
        tor = Me.SetHost_try(ua, SetHostMode)
        If tor = IXTETO.general.ETryOpenResult.NoReadableSession Then
          Dim idSession As Integer = Me.m_store.m_dbs.StartReadSessionNow
          tor = IXTETO.general.modSession.idSessionToTor(idSession)
          If tor = IXTETO.general.ETryOpenResult.OK Then
            tor = Me.p_eiidHost.EnsureLoaded_try(IXTETO.Storage.ECacheOlderSiblngs.No, Nothing, Nothing)
            If tor = IXTETO.general.ETryOpenResult.OK Then
              ' Fresh update args are made for the retry, so it uses an update cycle id taken
              ' after the host was loaded.
              ua = New IXTETO.calc.CUpdateArgs(Me.p_db.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes), IXTETO.calc.EUpdateFlags.none, Nothing)
              tor = Me.SetHost_try(ua, SetHostMode)
            End If
          End If
          ' EndReadSession_att is called on this path whether the start, load or retry succeeded
          ' or not.
          If Not Me.m_store.m_dbs.EndReadSession_att(idSession) Then
            tor = IXTETO.general.ETryOpenResult.Disconnected
          End If
        End If
      End If
      Return IXTETO.general.modGeneral.TorToEor(tor)
    End Function
    Friend Function SetHost_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByVal SetHostMode As IXTETO.GenericUI.ESetHostMode) As IXTETO.general.ETryOpenResult
      Dim tor As IXTETO.general.ETryOpenResult = DoSetHost_Try(ua, SetHostMode)
      If Not tor = IXTETO.general.ETryOpenResult.OK Then
      Else
        Event_HostHasBeenSet_base()
      End If
      Return tor
    End Function
    Public Overridable ReadOnly Property p_bMayHaveVerticalLayout() As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' The overridable p_bMayHaveVerticalLayout runs here, during base construction, so a subclass
    ''' override answers before that subclass's own constructor body has run.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal idPropDef As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
      MyBase.New(store, 1.4, FontStyle.Bold)
      p_bHideTopHintWhenEmpty = p_bMayHaveVerticalLayout
      Me.p_NameLabeling = IXTETO.UI_Page.ENameLabeling.SpacedLabel
      m_idPropDef = idPropDef
      Me.SetAllMargins(4)
    End Sub
    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
      MyBase.OnEnter(e)

    End Sub
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
      MyBase.OnGotFocus(e)
      p_bFurniatureSelected = True

    End Sub
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
      MyBase.OnLostFocus(e)
      p_bFurniatureSelected = False
    End Sub
    ''' <summary>
    ''' A host that exists but is not occupied makes the paragraph invalid, whatever the base
    ''' reports.
    ''' </summary>
    Friend Overrides ReadOnly Property p_IsVallid() As Boolean
      Get
        If Not Me.p_eiidHost Is Nothing AndAlso Not p_eiidHost.p_bIsOccupied Then
          Return False
        End If
        Return MyBase.p_IsVallid
      End Get
    End Property

    ''' <summary>
    ''' The host comes from the logical parent, so it is Nothing until SetContextPageParent has run.
    ''' </summary>
    Friend ReadOnly Property p_eiidHost() As IXTETO.Element.CEIID
      Get
        If Me.p_ppe_Parent Is Nothing Then
          Return Nothing
        End If
        Return Me.p_ppe_Parent.p_eiidHost
      End Get
    End Property

    Friend Overridable Function MakeViewItem() As CViewItem_Clause
      IXTETO.general.modGeneral.gStop()
      Return Nothing
    End Function
    Public Property p_sHint() As String Implements IXTETO.calc.IPropDef.p_sHint
      Get
        Return MyBase.p_sHint
      End Get
      Set(ByVal value As String)
        MyBase.p_sHint = value
      End Set
    End Property

    Friend Overridable ReadOnly Property p_term() As IXTETO.calc.CTerm Implements IXTETO.calc.IPropDef.p_term
      Get
        Return Nothing
      End Get
    End Property

    Public ReadOnly Property p_sMarker() As String Implements IXTETO.calc.IPropDef.p_sMarker
      Get
        Return Me.p_sPropertyMarker
      End Get
    End Property


  End Class
End Namespace
