' Builds the filter page of the list wizard, where the user picks how list elements are filtered:
' all, a generated preset, a member/operator/value comparison, or a free boolean expression.
' SetTerm only records a filter. SetContexts, run when the list type or This object changes,
' rebuilds the preset and member drop-downs, resets the controls and then calls ApplyExistingTerm
' to show the recorded filter. Choosing a member fills the operator list, and choosing an operator
' fills the comparison candidates. GetTerm and GetDescriptors read the result back, and each user
' edit notifies the wizard through Event_EnablingInvallidated.
Imports System.Windows.Forms
Imports System.Collections.ObjectModel
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.Command
Imports IXTETO.general.modGeneral
Imports IXTETO.Backend.modApp

Namespace UI_calc
Friend Class WListWizard_Filter

#Region "Setup"
  ''' <summary>
  ''' Gives each child control a name made from this page's name plus a fixed suffix. The set of
  ''' controls here must match ClearWinName.
  ''' </summary>
  Public Overrides Sub SetWinName(ByVal sWinName As String)
    MyBase.SetWinName(sWinName)
    Me.c_lblTitle.SetWinName(sWinName & ".lblTitle")
    Me.c_gbExpression.SetWinName(sWinName & ".gbExpression")
    Me.c_rbAll.SetWinName(sWinName & ".rbAll")
    Me.c_rbExpression.SetWinName(sWinName & ".rbExpression")
    Me.c_rbComparison.SetWinName(sWinName & ".rbComparison")
    Me.GroupBox1.SetWinName(sWinName & ".GroupBox1")
    Me.GroupBox2.SetWinName(sWinName & ".GroupBox2")
    Me.GroupBox3.SetWinName(sWinName & ".GroupBox3")
    Me.c_rbPreset.SetWinName(sWinName & ".c_rbPreset")
    Me.g_gbPresets.SetWinName(sWinName & ".GroupBox4")
    Me.c_cbOp.SetWinName(sWinName & ".c_cbOp")
    Me.c_cbMember.SetWinName(sWinName & ".cbMember")
    Me.c_cbComparison.SetWinName(sWinName & ".c_cbComparison")
    Me.c_cbPresets.SetWinName(sWinName & ".c_cbPresets")
    Me.m_Exp.SetWinName(sWinName & ".Exp")
    Me.c_cbSorted.SetWinName(sWinName & ".cbSorted")
  End Sub

  ''' <summary>
  ''' Clears the same child controls that SetWinName named.
  ''' </summary>
  Public Overrides Sub ClearWinName()
    MyBase.ClearWinName()
    Me.c_lblTitle.ClearWinName()
    Me.c_gbExpression.ClearWinName()
    Me.c_rbAll.ClearWinName()
    Me.c_rbExpression.ClearWinName()
    Me.c_rbComparison.ClearWinName()
    Me.GroupBox1.ClearWinName()
    Me.GroupBox2.ClearWinName()
    Me.GroupBox3.ClearWinName()
    Me.c_rbPreset.ClearWinName()
    Me.g_gbPresets.ClearWinName()
    Me.c_cbOp.ClearWinName()
    Me.c_cbMember.ClearWinName()
    Me.c_cbComparison.ClearWinName()
    Me.c_cbPresets.ClearWinName()
    Me.m_Exp.ClearWinName()
    Me.c_cbSorted.ClearWinName()
  End Sub

#End Region

''' <summary>
''' These fields hold the filter passed to SetTerm until ApplyExistingTerm maps it onto the
''' controls. m_bExistingSet stays False until SetTerm runs, and the context id limits the filter to
''' the list type it was made for.
''' </summary>
Private m_bExistingSet As Boolean = False
Private m_idodExistingContext As Long = 0
Private m_pdExisting As IPropDef = Nothing
Private m_opExisting As EMathsOp = EMathsOp.None
Private m_termExisting As CTerm = Nothing
Private m_bExistingSorted As Boolean = False


''' <summary>
''' Gives Nothing while no list type has been set through SetContexts.
''' </summary>
Public ReadOnly Property p_odListType_Ghost() As IObjDef
  Get
    If Not m_odListType Is Nothing Then
      Return m_odListType.p_odGhost
    Else
      Return Nothing
    End If
  End Get
End Property

''' <summary>
''' Returns the filter as member, operator, right-hand term and sorted flag. opCompare is reset to
''' None first, so only comparison mode reports an operator. pdCompare is written only in comparison
''' mode with a member selected. In All mode termCompare is also left as the caller passed it.
''' Preset and comparison terms are cloned, but the expression term comes straight from the editor.
''' </summary>
Public Sub GetDescriptors(ByRef pdCompare As IPropDef, ByRef opCompare As EMathsOp, ByRef termCompare As CTerm, ByRef bSorted As Boolean)
  bSorted = Me.p_bSorted
  opCompare = EMathsOp.None
  If Me.c_rbPreset.p_Checked Then
    termCompare = Me.GetSelectedPresetTerm
    If Not termCompare Is Nothing Then termCompare = termCompare.Clone
  ElseIf Me.c_rbComparison.Checked Then
    If Not Me.p_pdSelectedComparisonMember Is Nothing Then pdCompare = Me.p_pdSelectedComparisonMember
    opCompare = Me.p_opSelectedComparison
    ' Only the right-hand side is returned here; GetTerm gives the whole member-op-right term
    ' instead.
    termCompare = Me.GetComparisonTerm_Right
    If Not termCompare Is Nothing Then termCompare = termCompare.Clone

  ElseIf Me.c_rbExpression.Checked Then
    termCompare = m_Exp.p_term
  End If

End Sub

''' <summary>
''' Restores the recorded filter only when SetTerm has run and its context id equals the current
''' list type's id. A Nothing term selects All. A term that fails to execute against the list
''' element type leaves the controls as ClearSettings left them. Without an operator, the term is
''' matched to a preset by syntax text, or else loaded into the expression editor.
''' </summary>
Public Sub ApplyExistingTerm()
  If Not m_odListType Is Nothing Then
    If m_bExistingSet And m_idodExistingContext = m_odListType.p_id Then
      Me.c_cbSorted.p_checked = m_bExistingSorted

      Dim op As EMathsOp = m_opExisting
      Dim term As CTerm = m_termExisting

      If term Is Nothing Then
        'Existing term is nothing
        Me.c_rbAll.Checked = True
        Return
      End If

      If Not term.IsOkToExecute(New CDataType(EDataType.Obj, m_odListType.p_id), "") Then
        'The existing term is not compatable, so its an empty value
        Return
      End If
      ' An operator of None means the stored term is a whole boolean condition rather than the
      ' right side of a member comparison.
      If op = EMathsOp.None Then
        For Each filt As CFilterPreset In Me.c_cbPresets.Items.Itterator
          If Not filt.m_term Is Nothing AndAlso filt.m_term.p_syntax = term.p_syntax Then
            Me.c_rbPreset.p_Checked = True
            Me.c_cbPresets.SelectedItem = filt
            Return
          End If
        Next
        Me.c_rbExpression.p_Checked = True
        m_Exp.SetTermAndFormatWithoutRecalc(term, "")
        Return
      Else
        ' Comparison mode is restored only if the list type still maps this member's id to the
        ' very same definition object. Otherwise no mode is changed.
        If Not m_pdExisting Is Nothing AndAlso m_odListType(m_pdExisting.p_id) Is m_pdExisting Then
          Me.c_rbComparison.p_Checked = True
          For Each pds As CPdSelection In Me.c_cbMember.Items.Itterator
            If Not pds.m_pd Is Nothing AndAlso pds.m_pd.p_id = m_pdExisting.p_id Then
              Me.c_cbMember.SelectedItem = pds
              Exit For
            End If
          Next
          ' The operator list and then the candidate list are rebuilt in this order, because the
          ' candidates depend on both the selected member and the selected operator.
          Call Me.SetupOpDropDown()
          Me.c_cbOp.SetOp(op)

          Call Me.SetupComparisonDropDown()
          Dim ActualElemnt As Boolean = False
          For Each terms As CTermSelection In Me.c_cbComparison.Items.Itterator
            If Not terms.m_term Is Nothing AndAlso terms.m_term.p_syntax = term.p_syntax Then
              Me.c_cbComparison.SelectedItem = terms
              ActualElemnt = True
              Exit For
            End If
          Next
          ' If the term is not among the generated candidates, its syntax is put in as free text,
          ' which GetComparisonTerm_Right parses again later.
          If Not ActualElemnt Then
            Me.c_cbComparison.Text = term.p_syntax
          End If
        End If
      End If
    End If
  End If

End Sub

''' <summary>
''' Only stores the values, without touching any control. They show up the next time
''' ApplyExistingTerm runs, and SetContexts calls it only when a context object has changed.
''' </summary>
Public Sub SetTerm(ByVal idodExistingContext As Long, ByVal pdExisting As IPropDef, ByVal op As EMathsOp, ByVal term As CTerm, ByVal bSorted As Boolean)

  m_pdExisting = pdExisting
  m_opExisting = op
  m_termExisting = term
  m_bExistingSet = True
  m_idodExistingContext = idodExistingContext
  m_bExistingSorted = bSorted

End Sub

''' <summary>
''' Skips the notification when the page was built without a wizard. The event handlers below call
''' m_wiz without this check.
''' </summary>
Public Sub InvalidateWizBtns()
  If Not m_wiz Is Nothing Then
    m_wiz.Event_EnablingInvallidated()
  End If
End Sub

''' <summary>
''' Returns the preset's own term, not a copy, so the item in the drop-down shares it.
''' GetDescriptors clones it before handing it out.
''' </summary>
Public Function GetSelectedPresetTerm() As CTerm
  If Not c_cbPresets.SelectedItem Is Nothing Then
    Return (CType(c_cbPresets.SelectedItem, CFilterPreset).m_term)
  Else
    Return Nothing
  End If
End Function

''' <summary>
''' Parses the comparison box text with the list element type as context. Any parse error reported
''' in sError turns the result into Nothing, which callers take to mean "not valid". Both
''' m_odListType and m_odThis must already be set, because their ids are read here.
''' </summary>
Public Function GetComparisonTerm_Right() As CTerm
  Dim zvars As New Collection
  Dim sError As String = ""
  Dim term As CTerm = gMakeTermFromString(m_env, c_cbComparison.Text, New CDataType(EDataType.Obj, m_odListType.p_id), Parser.ESyntaxType.Mathematical, sError, Nothing, New CDataType(EDataType.Bool), m_odThis.p_id)
  If sError <> "" Then term = Nothing
  Return term
End Function

''' <summary>
''' Builds "list element's selected member, selected operator, parsed right side". It returns
''' Nothing unless all three parts exist, which is what p_bIsShowingVallidValue uses to judge
''' comparison mode.
''' </summary>
Public Function GetComparisonPairTerm() As CTerm
  Dim term As CTerm = Nothing
  Dim tRight As CTerm = Me.GetComparisonTerm_Right()
  If Not Me.p_pdSelectedComparisonMember Is Nothing And _
  Not Me.p_opSelectedComparison = EMathsOp.None And Not tRight Is Nothing Then
    Return New CTermCalc(m_env, New CTermDotField(m_env, New CTermPassThru(m_env), m_odListType.p_id, Me.p_pdSelectedComparisonMember.p_id), Me.p_opSelectedComparison, tRight)
  End If
  Return term
End Function

''' <summary>
''' Reflects the sorted checkbox; filter mode does not affect it.
''' </summary>
Public ReadOnly Property p_bSorted() As Boolean
  Get
    Return c_cbSorted.p_checked
  End Get
End Property

''' <summary>
''' Tests the radio buttons in a fixed order and takes the first one checked. It gives None if none
''' is checked.
''' </summary>
Public ReadOnly Property p_FilterType() As EFilterType
  Get
    If Me.c_rbAll.Checked Then
      Return EFilterType.All
    ElseIf Me.c_rbPreset.Checked Then
      Return EFilterType.Preset
    ElseIf Me.c_rbComparison.Checked Then
      Return EFilterType.Comparison
    ElseIf Me.c_rbExpression.Checked Then
      Return EFilterType.Exp
    End If
    Return EFilterType.None
  End Get
End Property

''' <summary>
''' In All mode this returns a literal True term, so every element passes. A preset comes back
''' uncloned, and comparison mode returns the full pair term.
''' </summary>
Public Function GetTerm() As CTerm
  Select Case p_FilterType
    Case EFilterType.All
      Return New CTermLiteral(m_env, True)
    Case EFilterType.Preset
      Return GetSelectedPresetTerm()
    Case EFilterType.Comparison
      Return Me.GetComparisonPairTerm()
    Case EFilterType.Exp
      Return m_Exp.p_term
    Case Else
      Return Nothing
  End Select
End Function

''' <summary>
''' Set once by the constructor. m_env is used to build every term on this page.
''' </summary>
Private m_store As Store.CStore
Private m_env As IEnv
Private m_wiz As WGenericDlg_Wizard_ListExp

  ''' <summary>
  ''' Creates the expression editor after the designer controls, requires it to produce a Bool, and
  ''' docks it to fill the expression group box. Only member, operator and preset boxes are made
  ''' non-editable. The comparison box's text is what GetComparisonTerm_Right parses.
  ''' </summary>
  Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal wiz As WGenericDlg_Wizard_ListExp)
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call.
    m_store = store
    m_env = env
    m_wiz = wiz
    MyInitializeControls()
    m_Exp = New CTermEdit_StandardSetup(store, env, Nothing, BorderStyle.FixedSingle)
    m_Exp.Enabled = True
    m_Exp.p_dtRequired = New CDataType(EDataType.Bool)
    m_Exp.Dock = DockStyle.Fill
    Me.c_gbExpression.Controls.Add(m_Exp)
    Me.c_cbMember.p_bIsTextEditable = False
    Me.c_cbOp.p_bIsTextEditable = False
    Me.c_cbPresets.p_bIsTextEditable = False
    ReviewControlEnabling()
  End Sub

  ''' <summary>
  ''' Docks each custom combo box into its group box. It then adds help buttons 50 pixels to the
  ''' right of the expression box, each placed beside the control it explains. The sorted checkbox
  ''' and the title share the same help link.
  ''' </summary>
  Public Sub MyInitializeControls()
    Me.c_cbOp.Dock = DockStyle.Fill
    Me.c_cbOp.Location = New System.Drawing.Point(3, 18)
    Me.c_cbOp.Name = "c_cbOp"
    Me.c_cbOp.Size = New System.Drawing.Size(88, 24)
    Me.c_cbOp.TabIndex = 0
    GroupBox3.Controls.Add(Me.c_cbOp)

    Me.c_cbMember.Dock = DockStyle.Fill
    Me.c_cbMember.Location = New System.Drawing.Point(3, 18)
    Me.c_cbMember.Name = "c_cbMember"
    Me.c_cbMember.Size = New System.Drawing.Size(206, 24)
    Me.c_cbMember.TabIndex = 0
    Me.GroupBox1.Controls.Add(Me.c_cbMember)

    Me.c_cbComparison.Dock = DockStyle.Fill
    Me.c_cbComparison.Location = New System.Drawing.Point(3, 18)
    Me.c_cbComparison.Name = "c_cbComparison"
    Me.c_cbComparison.Size = New System.Drawing.Size(207, 24)
    Me.c_cbComparison.TabIndex = 1
    Me.GroupBox2.Controls.Add(Me.c_cbComparison)

    Me.c_cbPresets.Dock = DockStyle.Fill
    Me.c_cbPresets.Location = New System.Drawing.Point(3, 18)
    Me.c_cbPresets.Name = "c_cbPresets"
    Me.c_cbPresets.Size = New System.Drawing.Size(531, 23)
    Me.c_cbPresets.TabIndex = 0
    Me.g_gbPresets.Controls.Add(Me.c_cbPresets)

    Me.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdescListWizard_Filter_title, Me.c_gbExpression.Right + 50, c_cbSorted, UI_Help.EPosFlags.None))
    Me.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdescListWizard_Filter_title, Me.c_gbExpression.Right + 50, c_lblTitle, UI_Help.EPosFlags.None))
    Me.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdescListWizard_Filter_All, Me.c_gbExpression.Right + 50, Me.c_rbAll, UI_Help.EPosFlags.None))
    Me.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdescListWizard_Filter_Preset, Me.c_gbExpression.Right + 50, Me.c_rbPreset, UI_Help.EPosFlags.None))
    Me.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdescListWizard_Filter_Compare, Me.c_gbExpression.Right + 50, Me.c_rbComparison, UI_Help.EPosFlags.None))
    Me.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdescListWizard_Filter_Expression, Me.c_gbExpression.Right + 50, Me.c_rbExpression, UI_Help.EPosFlags.None))
  End Sub

  ''' <summary>
  ''' Resets the selections to All mode and unsorted. It does not clear the expression editor or the
  ''' filter stored by SetTerm.
  ''' </summary>
  Public Sub ClearSettings()
    Me.c_cbComparison.SelectedItem = Nothing : Me.c_cbComparison.Text = Nothing
    Me.c_cbMember.SelectedItem = Nothing : Me.c_cbMember.Text = ""
    Me.c_cbOp.SelectedItem = Nothing : Me.c_cbOp.Text = ""
    Me.c_cbPresets.SelectedItem = Nothing : Me.c_cbPresets.Text = ""
    Me.c_rbAll.p_Checked = True
    Me.c_cbSorted.p_checked = False
  End Sub

  ''' <summary>
  ''' The contexts are compared by reference, so calling again with the same objects does nothing.
  ''' The drop-downs are rebuilt before ClearSettings and ApplyExistingTerm, so the stored filter is
  ''' matched against fresh items.
  ''' </summary>
  Private m_odThis As IObjDef
  Private m_odListType As IObjDef
  Public Sub SetContexts(ByVal odListType As IObjDef, ByVal odThis As IObjDef)
    If Not m_odThis Is odThis Or Not m_odListType Is odListType Then
      m_odThis = odThis
      m_odListType = odListType
      m_Exp.p_odThis = odThis
      m_Exp.p_odContext = odListType
      SetupPresets()
      SetupMemberDropDown()
      ClearSettings()
      ApplyExistingTerm()
      ReviewControlEnabling()
    End If
  End Sub

  ''' <summary>
  ''' Returns the visible members of od whose calc type equals dt's calc type. For object
  ''' references, the target's ghost id must also equal dt's element type, unless that type is 0,
  ''' which accepts any target. For example, Obj with element type 0 gives every visible
  ''' object-reference member. "RowAbove" and Hidden members are skipped, and zpdObj, when given,
  ''' gets the same items.
  ''' </summary>
  Public Function GetObjMembers(ByVal od As IObjDef, ByVal dt As CDataType, Optional ByVal zpdObj As Collection(Of IPropDef) = Nothing) As Collection(Of IPropDef)
    Dim zpd As New Collection(Of IPropDef)
    Dim odt As IPropDef
    For Each odt In od.p_zPropDefs
      If modCalc.ToCalcType(odt.p_dt) = modCalc.ToCalcType(dt.m_dt) Then
        Dim b1 As Boolean = True
        If Not odt.p_RefObjDef Is Nothing Then
          b1 = (odt.p_RefObjDef.p_odGhost.p_id = dt.p_uidElementType Or dt.p_uidElementType = 0)
        End If
        If b1 Then
          If odt.p_sName <> "RowAbove" And (odt.p_Flags And EPropDefFlags.Hidden) = 0 Then
            zpd.Add(odt)
            If Not zpdObj Is Nothing Then
              zpdObj.Add(odt)
            End If
          End If
        End If
      End If
    Next
    Return zpd
  End Function

  ''' <summary>
  ''' For each member of odContext that references the same ghost type as pdMember's target, adds
  ''' the preset "element.pdMember = tContext.member". It is only reached from DoPresetStuff after
  ''' GetGhost of pdMember's target is known to be non-null.
  ''' </summary>
  Public Sub DoSubPresetStuff(ByVal pdMember As IPropDef, ByVal tContext As CTerm, ByVal odContext As IObjDef)
    'Replicating a bug that existed prior to the list wizard remake (in fact a combine of two bugs)

    Dim odRightContext As IObjDef = modCalc.GetGhost(pdMember.p_RefObjDef)
    Dim zpdContext As Collection(Of IPropDef) = Me.GetObjMembers(odContext, New CDataType(EDataType.Obj, odRightContext.p_id), Nothing)
    Dim pd2 As IPropDef

    For Each pd2 In zpdContext
      If Not Me.IsPdAHomeRef(pd2) Then
        Dim tPreset_right As New CTermCalc(m_env, New CTermDotField(m_env, New CTermPassThru(m_env), m_odListType.p_id, pdMember.p_id), EMathsOp.Equal, New CTermDotField(m_env, tContext, odContext.p_id, pd2.p_id))
        c_cbPresets.Items.Add(New CFilterPreset(tPreset_right))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Adds presets from two levels only. First come the direct members of odRightContext, then the
  ''' members of each object-reference member of odRightContext, reached through
  ''' tRightContext.member. Nothing deeper is visited.
  ''' </summary>
  Public Sub DoPresetStuff(ByVal pdMember As IPropDef, ByVal tRightContext As CTerm, ByVal odRightContext As IObjDef)
    'tRightContext  represents the thing we are comparing to  (the right hand side of the equation)
    'odRightContext is the object that we are comparing to

    'This only applies to items referenced within the list in members that are object refs
    Dim odRightGhost As IObjDef = modCalc.GetGhost(pdMember.p_RefObjDef)
    If Not odRightGhost Is Nothing Then
      Dim pd As IPropDef
      DoSubPresetStuff(pdMember, tRightContext, odRightContext)

      'doing a recursive step which reviews all of the sub members of the right hand term
      Dim zpdRightContext As Collection(Of IPropDef) = Me.GetObjMembers(odRightContext, New CDataType(EDataType.Obj, 0), Nothing)
      For Each pd In zpdRightContext
        Dim odRightRecursiveGhost As IObjDef = pd.p_RefObjDef
        If Not odRightRecursiveGhost Is Nothing Then
          Dim tSubRightContext As New CTermDotField(m_env, tRightContext, odRightContext.p_id, pd.p_id)
          DoSubPresetStuff(pdMember, tSubRightContext, odRightRecursiveGhost)
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Empties the presets and rebuilds them from every object-reference member of the list type that
  ''' isn't a home reference. The list stays empty unless both contexts are set. For example, if the
  ''' list type has a member whose target ghost is This's ghost, the preset "member = This" is
  ''' offered.
  ''' </summary>
  Public Sub SetupPresets()
    c_cbPresets.Items.Clear()
    If Not m_odThis Is Nothing And Not m_odListType Is Nothing Then
      Dim zpdMember As Collection(Of IPropDef) = Me.GetObjMembers(m_odListType, New CDataType(EDataType.Obj, 0), Nothing)
      Dim pdView As IPropDef = m_env.GetEnvProp("View")
      Dim odThisContext As IObjDef
      If Not pdView Is Nothing Then odThisContext = pdView.p_RefObjDef

      For Each pdMember As IPropDef In zpdMember
        If Not Me.IsPdAHomeRef(pdMember) Then
          ' Compares the ghosts, not the definitions themselves, so both sides are reduced to the
          ' same form first.
          If modCalc.GetGhost(pdMember.p_RefObjDef) Is modCalc.GetGhost(m_odThis) Then
            Dim tp As New CTermCalc(m_env, New CTermDotField(m_env, New CTermPassThru(m_env), m_odListType.p_id, pdMember.p_id), EMathsOp.Equal, New CTermThis(m_env, m_odThis.p_id))
            c_cbPresets.Items.Add(New CFilterPreset(tp))
          End If
          If Not odThisContext Is Nothing Then
            Me.DoPresetStuff(pdMember, New CTermEnvValue(m_env, pdView), odThisContext)
          End If
          ' Skips the This pass when This is the View's object, because the View pass above
          ' already produced those presets.
          If m_odThis Is odThisContext Then
            'Do nothing
          Else
            Me.DoPresetStuff(pdMember, New CTermThis(m_env, m_odThis.p_id), m_odThis)
          End If
        End If
      Next

    End If
  End Sub

  ''' <summary>
  ''' Lists every member except list-typed ones, home references and Hidden ones. This rule differs
  ''' from GetNonListMembers, which also drops Invisible, WriteOnly and ResultParamOnly members.
  ''' </summary>
  Public Sub SetupMemberDropDown()
    c_cbMember.Items.Clear()
    If Not m_odListType Is Nothing Then
      For Each pd As IPropDef In m_odListType.p_zPropDefs
        If modCalc.ToCalcType(pd.p_dt) <> modCalc.ECalcDataType.ObjList And modCalc.ToCalcType(pd.p_dt) <> modCalc.ECalcDataType.ValueList Then
          If Not Me.IsPdAHomeRef(pd) Then
            If (pd.p_Flags And EPropDefFlags.Hidden) = 0 Then
              c_cbMember.Items.Add(New CPdSelection(pd))
            End If
          End If
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Turns each section on only while its radio is checked, and chains the comparison boxes. The
  ''' operator needs a member, and the comparison value needs an operator.
  ''' </summary>
  Public Sub ReviewControlEnabling()
    g_gbPresets.Enabled = c_rbPreset.Checked
    c_gbExpression.Enabled = c_rbExpression.Checked
    c_tlpComparison.Enabled = c_rbComparison.Checked
    c_cbOp.Enabled = Not Me.p_pdSelectedComparisonMember Is Nothing
    c_cbComparison.Enabled = Not Me.p_opSelectedComparison = EMathsOp.None
  End Sub

  ''' <summary>
  ''' A new member invalidates the operator and value, so the operator list is rebuilt and both
  ''' selections are cleared. Candidates come back only when an operator is chosen.
  ''' </summary>
  Private Sub c_cbMember_SelectedValueChanged1(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbMember.SelectedValueChanged
    Call Me.SetupOpDropDown()
    Me.c_cbComparison.Items.Clear()
    Me.c_cbComparison.SelectedItem = Nothing
    Me.c_cbComparison.Text = ""
    Me.m_wiz.Event_EnablingInvallidated()
    ClearComparisonTerm()
    ClearOp()
    ReviewControlEnabling()
  End Sub

  Public ReadOnly Property p_pdSelectedComparisonMember() As IPropDef
    Get
      If Not Me.c_cbMember.SelectedItem Is Nothing Then
        Return CType(c_cbMember.SelectedItem, CPdSelection).m_pd
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Picks the operator class from the member's calc type. Object references get Equality, and
  ''' None, ObjList and ValueList get no operators. Any other type, such as a number or text, gets
  ''' ListMember. The selection is then cleared, so the user must choose again.
  ''' </summary>
  Public Sub SetupOpDropDown()
    Dim op As FOpClass = FOpClass.None
    If Not Me.p_pdSelectedComparisonMember Is Nothing Then
      Select Case modCalc.ToCalcType(Me.p_pdSelectedComparisonMember.p_dt)
        Case modCalc.ECalcDataType.Obj : op = FOpClass.Equality
        Case modCalc.ECalcDataType.None
        Case modCalc.ECalcDataType.ObjList
        Case modCalc.ECalcDataType.ValueList
        Case Else : op = FOpClass.ListMember
      End Select
    End If

    Me.c_cbOp.SetOps(op)
    Me.c_cbOp.SelectedItem = Nothing : Me.c_cbOp.Text = ""
  End Sub

  Public Sub ClearOp()
    Me.c_cbOp.SelectedItem = Nothing : Me.c_cbOp.Text = ""
  End Sub

  Public Sub ClearComparisonTerm()
    Me.c_cbComparison.Text = Nothing : Me.c_cbComparison.SelectedItem = Nothing
  End Sub

  ''' <summary>
  ''' A new operator changes which candidates pass IsOkToExecute, so the list is rebuilt and any
  ''' typed value is cleared.
  ''' </summary>
  Private Sub c_cbOp_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbOp.SelectedValueChanged
    Call Me.SetupComparisonDropDown()
    Me.m_wiz.Event_EnablingInvallidated()
    ClearComparisonTerm()
    ReviewControlEnabling()
  End Sub

  ''' <summary>
  ''' Gives Nothing when no operator has been picked, which p_opSelectedComparison turns into
  ''' EMathsOp.None.
  ''' </summary>
  Public ReadOnly Property p_opSelected() As COp
    Get
      Return CType(Me.c_cbOp.p_Op, COp)
    End Get
  End Property

  Public ReadOnly Property p_opSelectedComparison() As EMathsOp
    Get
      If Not Me.p_opSelected Is Nothing Then
        Return p_opSelected.m_op
      Else
        Return EMathsOp.None
      End If
    End Get
  End Property


  ''' <summary>
  ''' Keeps members that can be compared directly. It drops list types, "RowAbove", object members
  ''' without a target definition, and members flagged Invisible, WriteOnly or ResultParamOnly. All
  ''' conditions must hold for a member to be added.
  ''' </summary>
  Public Function GetNonListMembers(ByVal od As IObjDef) As Collection(Of IPropDef)
    Dim zpdMember As New Collection(Of IPropDef)
    Dim pdMember As IPropDef
    For Each pdMember In od.p_zPropDefs
      If Not modCalc.ToCalcType(pdMember.p_dt) = modCalc.ECalcDataType.ObjList _
      And Not modCalc.ToCalcType(pdMember.p_dt) = modCalc.ECalcDataType.ValueList _
      AndAlso pdMember.p_sName <> "RowAbove" _
      AndAlso (modCalc.ToCalcType(pdMember.p_dt) <> modCalc.ECalcDataType.Obj Or Not pdMember.p_RefObjDef Is Nothing) _
      AndAlso (pdMember.p_Flags And (EPropDefFlags.Invisible Or EPropDefFlags.WriteOnly Or EPropDefFlags.ResultParamOnly)) = 0 Then
        zpdMember.Add(pdMember)
      End If
    Next
    Return zpdMember
  End Function

  ''' <summary>
  ''' Adds t only when both definitions reduce to the same ghost. If both are Nothing, as with two
  ''' members that reference nothing, the term is added as well. Type checking is then left to the
  ''' IsOkToExecute filter in SetupComparisonDropDown.
  ''' </summary>
  Public Sub AddPosTermIf(ByVal t As CTerm, ByVal od1 As IObjDef, ByVal od2 As IObjDef, ByVal ztPos As Collection(Of CTerm))
    If Not od1 Is Nothing Then od1 = od1.p_odGhost
    If Not od2 Is Nothing Then od2 = od2.p_odGhost
    If od1 Is od2 Then ztPos.Add(t)
  End Sub

  ''' <summary>
  ''' Compares the two members' target definitions, so both members must be non-null.
  ''' </summary>
  Public Sub AddPosTermIf(ByVal t As CTerm, ByVal pd1 As IPropDef, ByVal pd2 As IPropDef, ByVal ztPos As Collection(Of CTerm))
    AddPosTermIf(t, pd1.p_RefObjDef, pd2.p_RefObjDef, ztPos)
  End Sub

  ''' <summary>
  ''' True for members that reference the store's user object root. Every drop-down on this page
  ''' skips them.
  ''' </summary>
  Public Function IsPdAHomeRef(ByVal pd As IPropDef) As Boolean
    Return (Not pd Is Nothing AndAlso pd.p_RefObjDef Is m_store.p_etUserObjectRoot)
  End Function

#Region "DoStuff"
  ''' <summary>
  ''' Yes lets the selected member itself become a candidate. No skips it, and it is used for the
  ''' list element itself so "member op member" isn't offered.
  ''' </summary>
  Enum EIgnoreMatch
    No
    Yes
  End Enum
  ''' <summary>
  ''' Gathers candidate right sides from odComparison in two passes. It collects direct members
  ''' whose target ghost matches the selected member's target, then the members one level inside
  ''' each object-reference member. IgnoreMatch applies only to the first pass. A member must
  ''' already be selected, since AddPosTermIf reads its target.
  ''' </summary>
  Public Sub DoStuff(ByVal tComparison As CTerm, ByVal odComparison As IObjDef, ByVal ztPos As Collection(Of CTerm), Optional ByVal IgnoreMatch As EIgnoreMatch = EIgnoreMatch.Yes)
    Dim pdName As IPropDef = Me.p_pdSelectedComparisonMember
    Dim zpdName As Collection(Of IPropDef) = Me.GetNonListMembers(odComparison)
    Dim p As IPropDef
    For Each p In zpdName
      If Not Me.IsPdAHomeRef(p) AndAlso (Not pdName Is p Or IgnoreMatch = EIgnoreMatch.Yes) Then
        AddPosTermIf(New CTermDotField(m_env, tComparison, odComparison.p_id, p.p_id), pdName, p, ztPos)
      End If
    Next

    Dim pd As IPropDef
    Dim pdSub As IPropDef

    For Each pd In zpdName
      If modCalc.ToCalcType(pd.p_dt) = modCalc.ECalcDataType.Obj And Not pd.p_RefObjDef Is Nothing Then
        ' Reassigning zpdName here does not disturb the outer loop, because For Each took its
        ' enumerator before the loop began.
        zpdName = GetNonListMembers(pd.p_RefObjDef)
        For Each pdSub In zpdName
          If Not Me.IsPdAHomeRef(pdSub) Then
            AddPosTermIf(New CTermDotField(m_env, New CTermDotField(m_env, tComparison, odComparison.p_id, pd.p_id), pd.p_RefObjDef.p_id, pdSub.p_id), pdName, pdSub, ztPos)
          End If
        Next
      End If
    Next

  End Sub
#End Region

  ''' <summary>
  ''' Only runs with both a member and an operator selected. Candidates come from the View value's
  ''' members, environment property 2 and its members, This and its members, the list element's
  ''' other members, enumeration values and a literal. Each candidate is kept only if
  ''' "element.member op candidate" passes IsOkToExecute for the list element type.
  ''' </summary>
  Public Sub SetupComparisonDropDown()
    c_cbComparison.Items.Clear()
    If Not Me.p_opSelected Is Nothing And Not Me.p_pdSelectedComparisonMember Is Nothing Then
      Dim pdView As IPropDef = m_env.GetEnvProp("View")
      Dim odThisContext As IObjDef
      If Not pdView Is Nothing Then odThisContext = pdView.p_RefObjDef

      Dim zTerms As New Collection(Of CTerm)

      Dim pdCompare As IPropDef = p_pdSelectedComparisonMember

      Dim odRightContext As IObjDef = modCalc.GetGhost(pdCompare.p_RefObjDef)

      If Not odThisContext Is Nothing Then
        DoStuff(New CTermEnvValue(m_env, pdView), odThisContext, zTerms, EIgnoreMatch.Yes)
      End If

      Dim pdThat As IPropDef = m_env.GetEnvProp(2)
      Dim odThatContext As IObjDef = Nothing
      If Not pdThat Is Nothing Then
        odThatContext = pdThat.p_RefObjDef
        AddPosTermIf(New CTermEnvValue(m_env, pdThat.p_id, pdThat.p_sName), pdCompare.p_RefObjDef, odThatContext, zTerms)
        DoStuff(New CTermEnvValue(m_env, pdThat.p_id, pdThat.p_sName), odThatContext, zTerms, EIgnoreMatch.Yes)
      End If

      ' If there is no View, odThisContext is Nothing and differs from m_odThis, so This is always
      ' offered in that case.
      If Not odThisContext Is m_odThis Then
        AddPosTermIf(New CTermThis(m_env, m_odThis.p_id), pdCompare.p_RefObjDef, m_odThis, zTerms)
        DoStuff(New CTermThis(m_env, m_odThis.p_id), m_odThis, zTerms, EIgnoreMatch.Yes)
      End If

      DoStuff(New CTermPassThru(m_env), m_odListType, zTerms, EIgnoreMatch.No)

      If Not odRightContext Is Nothing Then
        ' Enumeration targets also offer each enum value, but only when the store's enum field
        ' exists and is valid.
        If (odRightContext.p_Flags And EObjDefFlags.Enumeration) <> 0 Then
          Dim enumField As Element.CField = m_store.GetEnumField(odRightContext.p_id)
          If Not enumField Is Nothing AndAlso enumField.p_bIsVallid Then
            For Each tEnum As CTerm In Store.CStore.GetListOfEnumTerms(m_env, enumField)
              zTerms.Add(tEnum)
            Next
          End If
        End If
      End If
      zTerms.Add(New CTermLiteral(m_env))
      Dim op As EMathsOp = Me.p_opSelected.m_op
      Dim dt As New CDataType(EDataType.Obj, m_odListType.p_id)


      ' A candidate whose type cannot be compared by the chosen operator fails IsOkToExecute here
      ' and is left out of the list.
      For Each tRight As CTerm In zTerms
        Dim tc As New CTermCalc(m_env, New CTermDotField(m_env, New CTermPassThru(m_env), m_odListType.p_id, pdCompare.p_id), op, tRight)
        If tc.IsOkToExecute(dt, "") Then
          c_cbComparison.Items.Add(New CTermSelection(tRight))
        End If
      Next

    End If
  End Sub

  ''' <summary>
  ''' Shows the term's syntax. ApplyExistingTerm matches stored terms against that same syntax text.
  ''' </summary>
  Private Class CFilterPreset
    Public Sub New(ByVal term As CTerm)
      m_term = term
    End Sub
    Public m_term As CTerm
    Public Overrides Function ToString() As String
      If Not m_term Is Nothing Then
        Return m_term.p_syntax
      Else
        Return ""
      End If
    End Function
  End Class

  ''' <summary>
  ''' Shows the member's marker, or a prompt text when the item holds no member.
  ''' </summary>
  Private Class CPdSelection
    Public Sub New(ByVal pd As IPropDef)
      m_pd = pd
    End Sub
    Public m_pd As IPropDef
    Public Overrides Function ToString() As String
      If Not m_pd Is Nothing Then
        Return m_pd.p_sMarker
      Else
        Return "Please select one"
      End If
    End Function
  End Class

  ''' <summary>
  ''' Shows the candidate's syntax, which ApplyExistingTerm also uses for matching.
  ''' </summary>
  Private Class CTermSelection
    Public Sub New(ByVal term As CTerm)
      m_term = term
    End Sub
    Public m_term As CTerm
    Public Overrides Function ToString() As String
      If Not m_term Is Nothing Then
        Return m_term.p_syntax
      Else
        Return ""
      End If
    End Function
  End Class

  ''' <summary>
  ''' Maps the page to All or Filtered only when its value is valid. An invalid value or no checked
  ''' radio gives Error.
  ''' </summary>
  Public ReadOnly Property p_Selection() As EFilterSelection
    Get
      If Me.p_bIsShowingVallidValue Then
        Select Case Me.p_FilterType
          Case EFilterType.All : Return EFilterSelection.All
          Case EFilterType.Preset : Return EFilterSelection.Filtered
          Case EFilterType.Comparison : Return EFilterSelection.Filtered
          Case EFilterType.Exp : Return EFilterSelection.Filtered
        End Select
      End If
      Return EFilterSelection.Error
    End Get
  End Property

  ''' <summary>
  ''' Preset mode needs a selected item, and comparison mode needs a full pair term that parses.
  ''' Expression mode needs the editor to report valid with a non-null term. No checked radio falls
  ''' through to True here, but p_Selection still reports Error for it.
  ''' </summary>
  Public ReadOnly Property p_bIsShowingVallidValue() As Boolean
    Get
      Select Case Me.p_FilterType
        Case EFilterType.All
          Return True
        Case EFilterType.Preset
          Return Not Me.GetSelectedPresetTerm() Is Nothing
        Case EFilterType.Comparison
          Return Not Me.GetComparisonPairTerm() Is Nothing
        Case EFilterType.Exp
          Return m_Exp.p_IsTermValid AndAlso Not m_Exp.p_term Is Nothing
      End Select

      Return True
    End Get
  End Property

  ''' <summary>
  ''' Places c at iTop and moves iTop down by its height plus 4 pixels. For example, iTop 10 and
  ''' height 20 leave iTop at 34.
  ''' </summary>
  Public Sub Locate(ByVal c As Control, ByVal iLeft As Integer, ByRef iTop As Integer)
    c.Location = New System.Drawing.Point(iLeft, iTop)
    iTop += c.Height + 4
  End Sub

  ''' <summary>
  ''' All four mode radios share this handler. Changing mode alters validity and which sections are
  ''' enabled.
  ''' </summary>
  Private Sub c_rbFilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbExpression.Click, c_rbPreset.Click, c_rbComparison.Click, c_rbAll.Click
    InvalidateWizBtns()
    ReviewControlEnabling()
  End Sub

  Private Sub c_cbComparison_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbComparison.SelectedValueChanged

    Me.m_wiz.Event_EnablingInvallidated()
  End Sub


  Private Sub c_cbPresets_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbPresets.SelectedValueChanged
    Me.m_wiz.Event_EnablingInvallidated()
  End Sub

  Private Sub m_Exp_Event_CalculationInvalidated1(ByVal sender As Object, ByVal ev As IXTETO.general.CEventArgs_val) Handles m_Exp.Event_CalculationInvalidated
    Me.m_wiz.Event_EnablingInvallidated()
  End Sub

  Private Sub m_Exp_Event_EditValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Exp.Event_EditValueChanged
    Me.m_wiz.Event_EnablingInvallidated()
  End Sub

  ''' <summary>
  ''' Typing free text changes the parsed comparison, so the wizard is asked to re-check its buttons
  ''' on every edit.
  ''' </summary>
  Private Sub c_cbComparison_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbComparison.TextChanged
    Me.m_wiz.Event_EnablingInvallidated()
  End Sub
End Class
End Namespace
