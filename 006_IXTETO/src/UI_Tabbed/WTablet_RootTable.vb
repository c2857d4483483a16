' Shows a two-pane tablet: the left panel holds a list sheet rooted at the parent of a bound
' field, and the right side holds tabs for one chosen row, with a splitter between them. The
' constructor only builds the layout. SetupBinding then supplies the eiid definition and field id,
' and Bind_Try resolves them into the live field m_fBoundTo. Update_try runs the chain: bind,
' check visibility, UpdateList_try, which creates the sheet lazily and applies a saved view
' through ReviewTabletSettings_try, then UpdatePage_try, which creates the tabs lazily and sets
' the header title. The split fraction and the closed-or-open state are saved in a view carrier:
' to the registry when closing in AboutToChange_val, and to the store in
' DoPreSaveTemplateActions_val. A double-click on a row, or the expander button, opens the right
' side and retargets its tabs.
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_General
Imports IXTETO.UI_Clause
Imports IXTETO.calc
Imports IXTETO.Reports
Imports IXTETO.general
Imports IXTETO.Storage
Imports IXTETO.UI_Table
Imports TestScript

Namespace UI_Tabbed
  Friend Class WTablet_RootTable
    Inherits IXTETO.UI_Page.CMargined  'Controls We Adder, The Splitter, The Sheet, The Tabs
    'Constructed
    Public Sub New(ByVal store As CStore, ByVal EditMode As EEditMode, ByVal fdBoundTo As CFieldDef)
      ' Builds the layout only and binds nothing, so SetupBinding must be called before Update_try
      ' or Bind_Try can resolve a field.
      MyBase.New()

      m_store = store
      m_fdBoundTo = fdBoundTo

      m_EditMode = EditMode


      Me.SetAllMargins(10)


      ' The right-side container shows a bold single-line title, and its content is the tabs
      ' control installed later by SetRightHandPanel; the header buttons below are positioned
      ' inside it.
      c_nmdRight = New IXTETO.UI_Page.CNamed_Generic(store, 3, FontStyle.Bold)
      c_nmdRight.SetAllMargins(0)
      c_nmdRight.p_IsHintVisible = False
      c_nmdRight.p_IsNameVisible = True
      c_nmdRight.ForeColor = Color.Black
      c_nmdRight.BackColor = Color.Empty
      c_nmdRight.p_bSingleLineName = True

      m_splitter.Dock = DockStyle.Left
      m_splitter.Width = 4

      c_pnlLeft.BackColor = Color.Green
      c_pnlLeft.Dock = DockStyle.Left

      c_nmdRight.Dock = DockStyle.Fill

      ' WinForms docks controls from the last added to the first, so c_pnlLeft takes the left edge
      ' first, the splitter sits against it, and c_nmdRight fills whatever is left.
      Me.Controls().Add(c_nmdRight)
      Me.Controls().Add(m_splitter)
      Me.Controls().Add(c_pnlLeft)


      ' Header items are placed right to left as negative x offsets from the right edge; with an
      ' expander w wide the expander sits at -w, the commit button at -(w+84) and the picture at
      ' -(w+108).
      Const c_iHorzCutoff As Integer = 0
      Const c_iHGap As Integer = 4
      Const c_iBtnWidth As Integer = 80
      Const c_iPicWidth As Integer = 20
      Dim iRightOffset As Integer = c_iHorzCutoff

      c_btnExpander.p_BitmapList = g_bmlTabletExpander
      c_btnExpander.p_bIsAutoSized = True
      ' Picks the expander image before the button's width is subtracted from the offset.
      ReviewExpanderBtn()
      c_btnExpander.p_style = FlatStyle.Popup
      c_btnExpander.p_bTalesFocus = True
      iRightOffset -= c_btnExpander.Width
      c_nmdRight.AddNewPostionable(New IXTETO.UI_Page.CPositionable(c_btnExpander, IXTETO.UI_Page.EXOrigin.Right, IXTETO.UI_Page.EYOrigin.Top, New Point(iRightOffset, 0)))
      c_nmdRight.Controls.Add(c_btnExpander)
      iRightOffset -= c_iHGap
      '''''''''''''''''''''''''''''''
      'Big button
      '''''''''''''''''''''''''''''''
      iRightOffset -= c_iBtnWidth
      ' The commit button and picture are handed to the tabs through SetButtons when tabs are
      ' created, and they are hidden until then.
      c_btnCommit = New IXTETO.UI_Page.CTriButton("Unitialized", g_fontButtons, Color.Orange, c_iBtnWidth, "Controls the freeze status of the page's underlying row.", 0)
      c_btnCommit.p_bTakesFocus = True
      c_btnCommit.Height = 19
      c_nmdRight.AddNewPostionable(New IXTETO.UI_Page.CPositionable(c_btnCommit, IXTETO.UI_Page.EXOrigin.Right, IXTETO.UI_Page.EYOrigin.Top, New Point(iRightOffset, 0)))
      c_nmdRight.Controls.Add(c_btnCommit)
      iRightOffset -= c_iHGap
      '''''''''''''''''''''''''''''''
      'DO Sign
      '''''''''''''''''''''''''''''''
      iRightOffset -= c_iPicWidth
      c_pbCommit.p_SizeMode = CPic.ESizeMode.Stretch
      c_pbCommit.p_CompositingMode = Drawing2D.CompositingMode.SourceOver
      c_pbCommit.BackColor = Color.Empty
      c_pbCommit.Size = New Size(19, 19)
      c_nmdRight.AddNewPostionable(New IXTETO.UI_Page.CPositionable(c_pbCommit, IXTETO.UI_Page.EXOrigin.Right, IXTETO.UI_Page.EYOrigin.Top, New Point(iRightOffset, 0)))
      c_nmdRight.Controls.Add(c_pbCommit)
      iRightOffset -= c_iHGap
      ' The title text stops at the expander until ReviewNameWidthConstriction moves the limit to
      ' the commit picture for committable tabs.
      c_nmdRight.SetNameRightLimitControl(c_btnExpander)

      ' Starts closed; no AboutToChange is raised because no tabs exist yet.
      Me.CloseRightSide_WithoutAboutToChangeEvent()

    End Sub
    ''' <summary>
    ''' Supplies what GetBindDetailsIfHostLoaded resolves: the eiid space that owns the field, and
    ''' the id of the field within that element.
    ''' </summary>
    Friend Sub SetupBinding(ByVal edBoundTo As CEiidDef, ByVal fidBoundTo As Int32)
      m_fidBoundTo = fidBoundTo
      m_edBoundTo = edBoundTo
    End Sub

    ''' <summary>
    ''' Restores the saved layout for the context type: first the registry entry keyed by the bound
    ''' field's id, then the store's global instance-field view under the fixed tablet name. Returns
    ''' OK when there is no context or no view, because there is nothing to apply. Needs m_fBoundTo
    ''' set, and needs the list sheet whenever the view carries a grid.
    ''' </summary>
    Public Function ReviewTabletSettings_try() As IXTETO.general.ETryOpenResult
      Dim ct As CElementType
      Dim eRes As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      ct = Me.p_etContext
      If ct IsNot Nothing Then
        ' The registry key is the field id as text, so each bound field keeps its own layout;
        ' AboutToChange_val writes under the same key.
        Dim vc As CViewCarrier = CStore.GetViewFromRegistry(Me.m_store, ct, CStore.EViewRegistryType.Sheet_Instance, m_fBoundTo.m_pd.m_fid.ToString)
        If vc Is Nothing Then
          vc = Me.m_store.GetView(ct, "***@@@***", EViewSource.InstanceField, EGlobality.Global)
        End If
        If vc IsNot Nothing Then
          Dim ctab As New CView_Tablet(Me.m_store, Me.m_store, ct, vc)
          If ctab.m_viewGrid IsNot Nothing Then
            eRes = m_ListSheet.SetView_try(ctab.m_viewGrid, False)
          End If
          ' Split and open state are restored even when the view has no grid part.
          Me.m_nSplit = ctab.m_nSplit
          Me.m_bRightSideMinized = ctab.m_bRightSideMinimized
          If m_bRightSideMinized = True Then
            Me.CloseRightSide_WithoutAboutToChangeEvent()
          Else
            ' Opens without the store refresh that OpenRightSide_val triggers, since this runs
            ' inside an update already.
            Me.OpenRightSide_WithoutUpdate()
          End If
          ReviewExpanderBtn()
        End If
      End If
      Return eRes
    End Function

    ''' <summary>
    ''' Returns Nothing while unbound.
    ''' </summary>
    Public ReadOnly Property p_etBoundTo() As IXTETO.Element.CElementType 'SHould try not to use inmfrequently
      Get
        If m_fBoundTo IsNot Nothing Then
          Return m_fBoundTo.m_pd.p_etAparantRefType
        End If
      End Get
    End Property
    Public Enum EForce
      NO
      Yes
    End Enum
    ''' <summary>
    ''' Resolves the binding in three steps: the element type from the definition's uid, then the
    ''' eiid by record and id (created if absent), then the field by m_fidBoundTo on that element.
    ''' With EForce.NO an unloaded eiid gives GeneralFailure without loading it; with EForce.Yes the
    ''' eiid is loaded first. A missing type, an empty eiid or a missing field gives Invallid, and a
    ''' missing definition gives GeneralFailure. The outputs are ByRef and fBoundTo is written only
    ''' once the eiid is available.
    ''' </summary>
    Public Function GetBindDetailsIfHostLoaded(ByRef etBoundTo As CElementType _
             , ByRef fBoundTo As CField _
             , ByVal Force As EForce) As general.ETryOpenResult
      Debug.Assert(m_edBoundTo IsNot Nothing)
      Debug.Assert(m_fBoundTo Is Nothing, "Should be doing a get!")
      Dim Result As General.ETryOpenResult = IXTETO.general.ETryOpenResult.GeneralFailure
      If m_edBoundTo IsNot Nothing Then
        etBoundTo = m_store.p_dd.GetElementType(m_edBoundTo.m_uidEt)
        Dim eiidBoundTo As CEIID
        If etBoundTo IsNot Nothing Then
          eiidBoundTo = etBoundTo.GetEIID(m_edBoundTo.m_irecEiid, m_edBoundTo.m_idEiid, CElementType.EIfNone.Create)
          ' Even with EIfNone.Create an empty result is treated as an invalid binding.
          If IsEiidEmptyOrNothing(eiidBoundTo) = False Then
            Result = IXTETO.general.ETryOpenResult.OK

            If eiidBoundTo.p_bIsOccupied = False Then
              If Force = EForce.Yes Then
                Result = eiidBoundTo.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
              Else
                Result = general.ETryOpenResult.GeneralFailure 'Not tried. Return appropriate error (just no result for now) 
              End If
            End If
            If Result = IXTETO.general.ETryOpenResult.OK Then
              ' A field id not present on this element leaves fBoundTo as Nothing and reports
              ' Invallid.
              fBoundTo = eiidBoundTo.p_e.p_field(m_fidBoundTo)
              If fBoundTo Is Nothing Then
                Result = IXTETO.general.ETryOpenResult.Invallid
              Else
                Result = IXTETO.general.ETryOpenResult.OK
              End If
            End If

          Else
            Result = IXTETO.general.ETryOpenResult.Invallid
          End If
        Else
          Result = IXTETO.general.ETryOpenResult.Invallid
        End If
      End If
      Return result
    End Function
    ''' <summary>
    ''' Writes straight into m_fBoundTo through the ByRef argument and forces loading; after a
    ''' failure m_fBoundTo stays Nothing, so the next Update_try tries again.
    ''' </summary>
    Public Function Bind_Try(ByVal ua As CUpdateArgs) As IXTETO.general.ETryOpenResult
      Dim etBoundTo As CElementType = Nothing
      Dim Result As General.ETryOpenResult = GetBindDetailsIfHostLoaded(etBoundTo, m_fBoundTo, EForce.Yes)
      Return Result
    End Function
    ''' <summary>
    ''' Nothing when unbound or when the bound field is no longer valid.
    ''' </summary>
    Public ReadOnly Property p_eiidBoundTo() As CEIID
      Get
        If m_fBoundTo IsNot Nothing AndAlso m_fBoundTo.p_bIsVallid = True Then
          Return m_fBoundTo.p_eiidParent
        End If
      End Get
    End Property
    ''' <summary>
    ''' Uses the bound field when present; otherwise it peeks without forcing a load into a local
    ''' variable, so reading this property never binds the tablet. The result is the type the
    ''' right-hand tabs are built for, and it is Nothing if nothing resolves.
    ''' </summary>
    Public ReadOnly Property p_etContext() As IXTETO.Element.CElementType
      Get
        Dim fdBoundTo As CField = m_fBoundTo
        If fdBoundTo Is Nothing Then
          ' Passing Nothing to the ByRef type argument lets VB discard that output.
          GetBindDetailsIfHostLoaded(Nothing, fdBoundTo, WTablet_RootTable.EForce.NO)
        End If
        If fdBoundTo Is Nothing = False Then
          Return fdBoundTo.m_pd.p_etAparantRefType
        End If
      End Get
    End Property

    ''' <summary>
    ''' Order matters: bind first, then reject an invalid field or one hidden from users in Normal
    ''' mode, then the list, then the page, then the title width. For example a field flagged
    ''' UserHiddenFromview gives Invallid in Normal mode but updates normally in any other edit
    ''' mode, which matches ShouldBeVisible. ReviewMinimizedRightSide runs even after a failure so
    ''' the closed layout stays sized.
    ''' </summary>
    Public Function Update_try(ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
      Dim eRes As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      If m_fBoundTo Is Nothing Then
        eRes = Bind_Try(ua)
      End If
      If eRes = IXTETO.general.ETryOpenResult.OK Then
        If m_fBoundTo.p_bIsVallid = False Then
          eRes = IXTETO.general.ETryOpenResult.Invallid
        ElseIf ((m_fBoundTo.p_FieldDef.p_Flags And EPropDefFlags.UserHiddenFromview) <> 0) And (m_EditMode = EEditMode.Normal) Then
          eRes = IXTETO.general.ETryOpenResult.Invallid
        End If
      End If
      If eRes = IXTETO.general.ETryOpenResult.OK Then
        eRes = Me.UpdateList_try(ua)
      End If
      If eRes = IXTETO.general.ETryOpenResult.OK Then
        eRes = Me.UpdatePage_try(ua)
      End If
      If eRes = IXTETO.general.ETryOpenResult.OK Then
        Me.ReviewNameWidthConstriction()
      End If
      Me.ReviewMinimizedRightSide()
      Return eRes
    End Function

    ''' <summary>
    ''' Children get names built from this control's name plus a fixed suffix, e.g. "X" gives
    ''' "X.btnExpander"; DoAct and MakeCheckState serve the same scripted access.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
      MyBase.SetWinName(sWinName)
      c_btnExpander.SetWinName(sWinName + ".btnExpander")
      c_pnlLeft.SetWinName(sWinName + ".pnlLeft")
      m_splitter.SetWinName(sWinName + ".splitter")
      c_nmdRight.SetWinName(p_sWinName + ".RightNamed")
      c_btnCommit.SetWinName(p_sWinName + ".btnCommit")
      Me.SetWinName_eg()
      SetWinName_Tabs()
    End Sub
    ''' <summary>
    ''' Does nothing until a name exists; UpdateList_try calls it again because the sheet is created
    ''' after SetWinName has already run.
    ''' </summary>
    Public Sub SetWinName_eg()
      If p_sWinName <> "" Then

        If m_ListSheet IsNot Nothing Then
          m_ListSheet.SetWinName(p_sWinName + ".LeftGrid")
        End If
      End If
    End Sub
    ''' <summary>
    ''' Same for the tabs, which InitTheRightHandContextType_try and SetTheRightHandContext_val
    ''' create later.
    ''' </summary>
    Public Sub SetWinName_Tabs()
      If p_sWinName <> "" Then

        If m_tabs IsNot Nothing Then
          m_tabs.SetWinName(p_sWinName + ".RightTabs")
        End If
      End If
    End Sub
    Public Sub ClearWinName_Tabs()
      If m_tabs IsNot Nothing Then
        m_tabs.ClearWinName()
      End If
    End Sub
    Public Sub ClearWinName_LeftGrid()

      If m_ListSheet IsNot Nothing Then
        m_ListSheet.ClearWinName()
      End If

    End Sub

    Public Sub ClearWinName_eg()
      If m_ListSheet IsNot Nothing Then
        m_ListSheet.ClearWinName()
      End If
    End Sub
    ''' <summary>
    ''' Tears down the sheet and drops it, so p_bIsListControlCreated turns False and the next
    ''' UpdateList_try builds a fresh one.
    ''' </summary>
    Public Sub ClearEg()
      If m_ListSheet IsNot Nothing Then
        modGenerlPublic.TearDown_ControlTree(m_ListSheet)
        Me.ClearWinName_eg()
        m_ListSheet = Nothing
      End If
    End Sub
    ''' <summary>
    ''' Base teardown runs first, then the lazily created sheet is released.
    ''' </summary>
    Public Overrides Sub DoTearDown()
      MyBase.DoTearDown()
      Me.ClearEg()
    End Sub
    Public Overrides Sub ClearWinName()
      MyBase.ClearWinName()

      Me.ClearWinName_LeftGrid()
      ClearWinName_Tabs()

      c_btnExpander.ClearWinName()
      c_pnlLeft.ClearWinName()
      c_nmdRight.ClearWinName()
      m_splitter.ClearWinName()
      c_btnCommit.ClearWinName()
    End Sub
    ''' <summary>
    ''' A split of 0 means unset and becomes one half. When open, the left panel gets that fraction
    ''' of the full width, e.g. Width 800 and split 0.3 give 240; when closed the closed width is
    ''' used instead.
    ''' </summary>
    Public Sub ApllySplit()
      If m_nSplit = 0 Then
        m_nSplit = 0.5
      End If

      If m_bRightSideMinized = True Then
        Me.ReviewMinimizedRightSide()
      Else
        c_pnlLeft.Width = CInt((Me.Width * m_nSplit))
      End If
    End Sub
    ''' <summary>
    ''' Keeps the left panel at the same fraction whenever the tablet is resized.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
      MyBase.OnSizeChanged(e)
      Me.ApllySplit()
    End Sub
    ''' <summary>
    ''' Visible unless the field is hidden from users while in Normal mode; returns False when there
    ''' is no field definition.
    ''' </summary>
    Friend Function ShouldBeVisible() As Boolean
      If m_fdBoundTo IsNot Nothing Then
        Return ((m_fdBoundTo.p_Flags And EPropDefFlags.UserHiddenFromview) = 0) Or (m_EditMode <> EEditMode.Normal)
      End If
    End Function
    ''' <summary>
    ''' WithEvents so a user drag updates m_nSplit through SplitterMoved.
    ''' </summary>
    Friend WithEvents m_splitter As New IXTETO.UI_General.CSplitter
    ''' <summary>
    ''' Created lazily in UpdateList_try, only once m_fBoundTo is set; its row double-clicks drive
    ''' the right side.
    ''' </summary>
    Friend WithEvents m_ListSheet As WSheet_List
    Dim c_nmdRight As IXTETO.UI_Page.CNamed_Generic
    Dim c_pnlLeft As New IXTETO.UI_General.CPanel
    Dim c_btnCommit As IXTETO.UI_Page.CTriButton
    Dim m_fdBoundTo As CFieldDef 'Type bound to.. let's not set an eiid all the time (That could be hard to predict with God-child news pages)
    ''' <summary>
    ''' Looked up on the bound element by GetBindDetailsIfHostLoaded.
    ''' </summary>
    Dim m_fidBoundTo As Int32
    Dim m_edBoundTo As CEiidDef 'If this is set, and m_fidBoundTo,
    'should cope with it to find out what eiid space to bind inside of 
    '''''''''''''''''''''''''''''''''''''''''''''
    'This crap should move to the host. The host should be emotionills detached
    'from the portion it hosts. It should 
    '''''''''''''''''''''''''''''''''''''''''''''
    Dim m_store As CStore
    ''' <summary>
    ''' Has no key cases, so it returns False for every key and the form handles it.
    ''' </summary>
    Friend Function ProcessDialogKey_FromForm(ByVal key As System.Windows.Forms.Keys) As Boolean
      Select Case key
      End Select
      Return False
    End Function
    ''' <summary>
    ''' Handles "CheckState" by serialising the left grid or right sheet state into bufferAck; an
    ''' empty return string means success. Any other act id goes to the base class.
    ''' </summary>
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String
      Dim sError As String = ""
      Select Case idAct
        Case "CheckState"
          Dim argt As CActArg_Text = arg
          Select Case argt.p_sText0
            Case k_sCheckType_Tablet_Left
              Dim csLeft As CCheckState = MakeCheckState_LeftGrid()
              If csLeft IsNot Nothing Then
                bufferAck = csLeft.MakeBuffer()
              Else
                sError = "StateCheck type '" & argt.p_sText0 & "' has no state."
              End If
            Case k_sCheckType_Tablet_Right
              Dim csRight As CCheckState = MakeCheckState_RightSheet()
              If csRight IsNot Nothing Then
                bufferAck = csRight.MakeBuffer()
              Else
                sError = "StateCheck type '" & argt.p_sText0 & "' has no state."
              End If
            Case Else
              sError = "StateCheck type '" & argt.p_sText0 & "' not recognized."
          End Select
        Case Else
          sError = MyBase.DoAct(idAct, arg, bufferAck)
      End Select
      Return sError
    End Function
    ''' <summary>
    ''' Combines the left and right states under one "Tablet" state; either sub-state may be Nothing
    ''' when that side has no control.
    ''' </summary>
    Friend Function MakeCheckState() As TestScript.CCheckState
      Dim cs As New CCheckState("Tablet", Nothing)
      cs.AddSubState(Me.MakeCheckState_LeftGrid(), 0)

      cs.AddSubState(Me.MakeCheckState_RightSheet(), 0)
      Return cs
    End Function
    ''' <summary>
    ''' Returns Nothing when the sheet has not been created.
    ''' </summary>
    Friend Function MakeCheckState_LeftGrid() As TestScript.CCheckState
      If m_ListSheet IsNot Nothing Then
        Return m_ListSheet.MakeCheckState()
      End If
    End Function
    ''' <summary>
    ''' Uses the header's own state as the root and nests the tabs' state inside it; returns Nothing
    ''' when there are no tabs or the header gives no state.
    ''' </summary>
    Friend Function MakeCheckState_RightSheet() As CCheckState
      Dim cs As CCheckState
      Dim cch As CCheckState
      If m_tabs IsNot Nothing AndAlso c_nmdRight IsNot Nothing Then
        cch = c_nmdRight.MakeCheckState
        If cch IsNot Nothing Then
          cs = cch
          cs.AddSubState(m_tabs.MakeCheckState(), 0)
        End If
      End If
      Return cs
    End Function

    ''' <summary>
    ''' The live bound field set by Bind_Try; the list, page and view methods rely on it being set
    ''' before the sheet exists.
    ''' </summary>
    Dim m_fBoundTo As CField
    Public ReadOnly Property p_fBoundTo() As CField
      Get
        Return m_fBoundTo
      End Get
    End Property
    Dim m_EditMode As EEditMode = EEditMode.Normal
    Dim c_pbCommit As New IXTETO.UI_Clause.CPic
    Friend WithEvents m_tabs As WTabs_Updatable_Bound_General
    ''' <summary>
    ''' Passes the mode to existing children and stores it for children created later and for the
    ''' hidden-field check in Update_try.
    ''' </summary>
    Public Sub SetEditMode(ByVal EditMode As EEditMode, ByVal ReformatNow As EReformatNow)
      m_EditMode = EditMode
      If m_ListSheet IsNot Nothing Then
        m_ListSheet.SetEditMode(EditMode, ReformatNow)
      End If
      If m_tabs IsNot Nothing Then
        m_tabs.SetEditMode(EditMode, ReformatNow)
        Me.ReviewMinimizedRightSide()
      End If
    End Sub

    ''' <summary>
    ''' Runs the tabs' pre-save first. If the tablet is bound, it writes the current layout to the
    ''' store. If not, it peeks at the binding without loading and, only when the store has no
    ''' global view yet, copies the registry layout into the store. Returns OK when there is nothing
    ''' to write.
    ''' </summary>
    Public Function DoPreSaveTemplateActions_val() As IXTETO.general.EOpenResult
      DoPreSaveTemplateActions_val = IXTETO.general.EOpenResult.OK
      If m_tabs IsNot Nothing Then
        DoPreSaveTemplateActions_val = m_tabs.DoPreSaveTemplateActions_val()
      End If
      If DoPreSaveTemplateActions_val = IXTETO.general.EOpenResult.OK Then
        If Me.p_fBoundTo IsNot Nothing Then
          DoPreSaveTemplateActions_val = WriteTabletViewToDb_val(Reports.EGlobality.Global)
        Else
          Dim fdBoundTo As CField = Nothing
          Dim etBoundTo As CElementType
          If GetBindDetailsIfHostLoaded(Nothing, fdBoundTo, EForce.NO) = IXTETO.general.ETryOpenResult.OK Then
            If fdBoundTo IsNot Nothing Then
              etBoundTo = fdBoundTo.m_pd.p_etAparantRefType
              Dim vc As CViewCarrier = Me.m_store.GetView(etBoundTo, "***@@@***", EViewSource.InstanceField, EGlobality.Global)
              If vc Is Nothing Then
                vc = CStore.GetViewFromRegistry(Me.m_store, etBoundTo, CStore.EViewRegistryType.Sheet_Instance, fdBoundTo.m_pd.m_fid.ToString)
                If vc IsNot Nothing Then
                  ' The literal passed for the ByRef error text is copied into a temporary, so any
                  ' error text is discarded.
                  DoPreSaveTemplateActions_val = WriteTabletViewToDatabase_val(m_store, etBoundTo, vc, Reports.EGlobality.Global, "")
                End If
              End If
            End If
          End If

        End If
      End If
    End Function

    ''' <summary>
    ''' Replaces the global tablet view for the type: it deletes the old view under the fixed name
    ''' and, only if that worked, renames the given carrier to that name and adds it. The carrier's
    ''' name is changed in place.
    ''' </summary>
    Public Shared Function WriteTabletViewToDatabase_val(ByVal store As CStore, ByVal etContext As IXTETO.Element.CElementType _
              , ByVal vcTablet As IXTETO.Reports.CViewCarrier _
              , ByVal Globality As IXTETO.Reports.EGlobality _
              , ByRef sError As String) As IXTETO.general.EOpenResult

      'leave the bad views to the prune
      Dim cedr As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
      cedr = store.DeleteView_val(etContext, "***@@@***", IXTETO.Reports.EViewSource.InstanceField, Globality)
      If cedr = IXTETO.general.EOpenResult.OK Then
        vcTablet.m_sName = "***@@@***"
        cedr = store.AddNewViewToDisplayManagement_Val_Att(vcTablet, etContext, Globality, sError)
      End If
      WriteTabletViewToDatabase_val = cedr
    End Function
    ''' <summary>
    ''' Returns OK without writing when GetTabletView gives nothing, e.g. before the sheet exists.
    ''' </summary>
    Friend Function WriteTabletViewToDb_val(ByVal Globality As IXTETO.Reports.EGlobality) As IXTETO.general.EOpenResult
      'leave the bad views to the prune
      Dim cedr As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
      Dim vcTablet As Reports.CViewCarrier = Me.GetTabletView()
      If vcTablet IsNot Nothing Then
        Dim sError As String = ""
        cedr = WriteTabletViewToDatabase_val(m_store, Me.p_etContext, vcTablet, Globality, sError)
      End If
      WriteTabletViewToDb_val = cedr
    End Function

    ''' <summary>
    ''' Packages the grid view, split fraction and open state into a CView_Tablet and wraps it as a
    ''' carrier with the fixed name. Returns Nothing without a sheet, a valid field or a context
    ''' type; since the sheet only exists after m_fBoundTo is set, the field read is ordered behind
    ''' that.
    ''' </summary>
    Public Function GetTabletView() As IXTETO.Reports.CViewCarrier
      If m_ListSheet IsNot Nothing Then
        If m_fBoundTo.p_bIsVallid = True Then
          Dim ct As CElementType = Me.p_etContext
          If ct IsNot Nothing Then
            Dim ctab As New CView_Tablet(Me.m_store, ct)
            ctab.m_viewGrid = m_ListSheet.GetView(False)
            ctab.m_nSplit = Me.m_nSplit
            ctab.m_bRightSideMinimized = Me.m_bRightSideMinized
            GetTabletView = ctab.MakeViewCarrier("***@@@***") ' this view carrier is the sheet view carrier 
            GetTabletView.m_Globality = Reports.EGlobality.Global 'Instance loval tablets arent actially realy all that big of a deal.. Better steer well clear of that productivity sucking world.. 
          End If
        End If
      End If
    End Function

    ''' <summary>
    ''' On Closing, saves the layout to the registry under the bound field's id before the tabs see
    ''' the change. The result is the tabs' answer, or OK when there are no tabs.
    ''' </summary>
    Public Function AboutToChange_val(ByVal ca As CChangeArgs) As IXTETO.general.EOpenResult 'True means the change was handled , is of no concern to tris level of the gh=hierarchy.
      AboutToChange_val = general.EOpenResult.OK 'unless we ourselves have openned something and have had a ffaoration. so at this page creation time this tabs is fabled
      'first tabs and then left grid
      If ca.m_ChangeType = EChangeType.Closing Then
        Dim ct As CElementType = Me.p_etContext
        If ct IsNot Nothing Then
          Dim vcTablet As IXTETO.Reports.CViewCarrier = GetTabletView()
          If vcTablet IsNot Nothing Then
            CStore.PutViewToRegistry(Me.m_store, vcTablet, ct, CStore.EViewRegistryType.Sheet_Instance, m_fBoundTo.m_pd.m_fid.ToString)
          End If
        End If
      End If

      If m_tabs IsNot Nothing Then
        AboutToChange_val = m_tabs.AboutToChange_val(ca)
      End If


    End Function
    Public ReadOnly Property p_bIsListControlCreated() As Boolean
      Get
        Return m_ListSheet IsNot Nothing
      End Get
    End Property
    Public c_nmdPage As WName_Tablet
    Private WithEvents c_btnExpander As New IXTETO.general.CBtn
    ''' <summary>
    ''' Starts True so a new tablet shows only the list.
    ''' </summary>
    Dim m_bRightSideMinized As Boolean = True
    ''' <summary>
    ''' Fraction of the tablet width given to the left panel; 0 means not yet set.
    ''' </summary>
    Public m_nSplit As Double = 0.0 '##fields list elements ruler
    Dim m_cmr As IXTETO.UI_Commands.CCmdManager_Repository
    ''' <summary>
    ''' Kept so that sheets and tabs created later receive the same repository; existing children
    ''' get it now.
    ''' </summary>
    Public Sub SetCmdManamgerReposotory(ByVal cmr As IXTETO.UI_Commands.CCmdManager_Repository)
      m_cmr = cmr 'Temporary until another container holds this information
      If m_ListSheet IsNot Nothing Then
        m_ListSheet.SetCmdManamgerReposotory(cmr)
      End If
      If m_tabs IsNot Nothing Then
        m_tabs.SetCmdManamgerReposotory(cmr)
      End If
    End Sub

    ''' <summary>
    ''' The first call with a bound field creates the sheet, docks it into the left panel, roots it
    ''' at the bound field's parent with global recalculation suspended, unloads its rows and
    ''' applies the saved view. A later Initial update clears and unloads rows and applies the view
    ''' again. Every call then updates the sheet, labels it with the field name and restores the
    ''' focused row marker.
    ''' </summary>
    Public Function UpdateList_try(ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult

      Dim eRes As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      If m_ListSheet Is Nothing And m_fBoundTo IsNot Nothing Then
        m_ListSheet = New WSheet_List(m_store, 0, Me.m_fBoundTo.p_FieldDef, IXTETO.UI_General.EDisplayStyle.Screen, m_EditMode)
        Me.SetWinName_eg()
        m_ListSheet.Dock = DockStyle.Fill
        m_ListSheet.c_egPage.p_imgRowHeaderSpot = My.Resources.Resources.Wasp_16
        c_pnlLeft.Controls.Add(m_ListSheet)
        If m_cmr IsNot Nothing Then
          m_ListSheet.SetCmdManamgerReposotory(m_cmr)
        End If


        ' The token from SuspendGlobalRecalculation is handed back at the end of this branch
        ' whatever the intermediate results.
        Dim sr As Integer = m_store.SuspendGlobalRecalculation
        If eRes = ETryOpenResult.OK Then
          eRes = m_ListSheet.SetRoot__try(m_fBoundTo.p_eiidParent, ua)
        End If

        ' With no tabs yet, the header's commit controls have nothing to act on and are hidden.
        If eRes = IXTETO.general.ETryOpenResult.OK Then
          If m_tabs Is Nothing Then
            c_btnCommit.Visible = False
            c_pbCommit.Visible = False
          End If
        End If
        If eRes = IXTETO.general.ETryOpenResult.OK Then
          ' Unloaded, as on the initial pass, so the update below filters and sorts by the view.
          m_ListSheet.UnloadRows()
          eRes = ReviewTabletSettings_try()
        End If
        m_store.AbortGlobalRecalculationSuspension(sr)

      ElseIf eRes = IXTETO.general.ETryOpenResult.OK And ((ua.m_UpdateFlags And IXTETO.calc.EUpdateFlags.Initial) <> 0) Then
        'Just to finish off the initialisation phase.
        m_ListSheet.c_egPage.ClearRows()
        m_ListSheet.UnloadRows()
        eRes = Me.ReviewTabletSettings_try()
      End If
      If m_ListSheet IsNot Nothing Then
        If eRes = IXTETO.general.ETryOpenResult.OK Then
          eRes = m_ListSheet.Update_try(ua)
        End If
        If eRes = IXTETO.general.ETryOpenResult.OK Then
          m_ListSheet.SetLabel(Me.m_fBoundTo.p_sName)
        End If
        If eRes = IXTETO.general.ETryOpenResult.OK Then
          ' If the focused row is no longer in the sheet, the focus is dropped so later updates
          ' stop looking for it.
          If m_ListSheet.c_egPage.SetRowSpotAt(Me.m_eiidFocussed) = False Then
            Me.m_eiidFocussed = Nothing
          End If
        End If
      End If
      Return eRes
    End Function


    ''' <summary>
    ''' When open, it creates tabs for the field's apparent ref type if none exist, updates them and
    ''' titles the header with the selected row's reference, or "No 'Type' selected." or "No row
    ''' selected." When closed it blanks the title and returns OK.
    ''' </summary>
    Public Function UpdatePage_try(ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
      Dim eRes As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

      'This bit may need to move into  constructor because of singling introcuced in the p_bIsVallid etter's  facade. 

      If Not m_bRightSideMinized Then
        ' And and AndAlso share precedence and run left to right, so the field definition is read
        ' only after p_fBoundTo is known to be non-null.
        If m_tabs Is Nothing And Me.p_fBoundTo IsNot Nothing AndAlso Me.p_fBoundTo.p_FieldDef.p_etAparantRefType IsNot Nothing Then
          eRes = InitTheRightHandContextType_try(Me.p_fBoundTo.p_FieldDef.p_etAparantRefType)
        End If
        If m_tabs IsNot Nothing Then
          eRes = m_tabs.Update_try(ua)
          If eRes = IXTETO.general.ETryOpenResult.OK Then
            If IsEiidOccupied(m_tabs.p_eiidContext) = True Then
              Dim sName As String = m_tabs.p_eiidContext.p_sReference
              c_nmdRight.SetNameAndHint(sName, "")
            Else
              If m_tabs.p_etContext IsNot Nothing Then

                c_nmdRight.SetNameAndHint("No '" & m_tabs.p_etContext.p_sName & "' selected.", "")
              Else
                c_nmdRight.SetNameAndHint("No row selected.", "")
              End If
            End If
          End If
        End If
      Else
        c_nmdRight.SetNameAndHint("", "")
      End If


      Return eRes

    End Function

    ''' <summary>
    ''' Forwards the marking to whichever children exist.
    ''' </summary>
    Public Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
      If m_ListSheet IsNot Nothing Then m_ListSheet.MarkNonGarbage(idGarbageCollectionCycle)
      If m_tabs IsNot Nothing Then m_tabs.MarkNonGarbage(idGarbageCollectionCycle)
    End Sub

    ''' <summary>
    ''' Removes the tabs from the header, tears them down and disposes them; the tabs must be
    ''' rebuilt before the right side can show content again.
    ''' </summary>
    Public Sub SetTabsToNothing()
      ClearWinName_Tabs()
      c_nmdRight.ClearContent(IXTETO.UI_Page.CNamed_Generic.ERemoveFromControls.Yes)
      modGenerlPublic.TearDownAndDispose_ControlTree(m_tabs)
      m_tabs = Nothing
    End Sub
    ''' <summary>
    ''' Unlike Depopulate, this destroys the tabs as well as unloading the list rows.
    ''' </summary>
    Public Sub clear()
      If m_ListSheet IsNot Nothing Then
        m_ListSheet.UnloadRows()
      End If
      If m_tabs IsNot Nothing Then
        c_nmdRight.ClearContent(IXTETO.UI_Page.CNamed_Generic.ERemoveFromControls.Yes)
        Me.SetTabsToNothing()
      End If
    End Sub
    ''' <summary>
    ''' Empties both sides but keeps the tabs control for reuse.
    ''' </summary>
    Public Sub Depopulate()
      If m_ListSheet IsNot Nothing Then
        m_ListSheet.UnloadRows()
      End If
      If m_tabs IsNot Nothing Then
        m_tabs.Depopulate()
      End If
    End Sub

    ''' <summary>
    ''' Visibility is set before the panel becomes content, and SendToBack keeps the header's
    ''' positioned buttons in front of it.
    ''' </summary>
    Public Sub SetRightHandPanel(ByVal pnl As Control, ByVal bVisible As Boolean)
      pnl.Visible = bVisible
      c_nmdRight.SetContent(pnl)
      pnl.SendToBack()
    End Sub
    ''' <summary>
    ''' Creates tabs only when a type is given and none exist, hands them the commit controls and
    ''' repository, and shows them. Always returns OK.
    ''' </summary>
    Public Function InitTheRightHandContextType_try(ByVal etContext As CElementType) As IXTETO.general.ETryOpenResult
      Dim eRes As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
      If etContext IsNot Nothing And m_tabs Is Nothing Then
        m_tabs = New WTabs_Updatable_Bound_General(m_store, m_store, m_EditMode)
        Me.SetWinName_Tabs()
        c_btnCommit.Visible = False
        c_pbCommit.Visible = False
        m_tabs.SetButtons(c_btnCommit, c_pbCommit)
        If m_cmr IsNot Nothing Then
          m_tabs.SetCmdManamgerReposotory(m_cmr)
        End If
        SetRightHandPanel(m_tabs, True)
        m_tabs.SetContextType(etContext)
      End If
      Return eRes
    End Function
    ''' <summary>
    ''' With committable tabs the title stops at the commit picture, the leftmost header item,
    ''' leaving room for the commit controls; otherwise it may run up to the expander.
    ''' </summary>
    Public Sub ReviewNameWidthConstriction()
      If m_tabs IsNot Nothing Then
        If m_tabs.p_bIsCommitable = True Then
          c_nmdRight.SetNameRightLimitControl(c_pbCommit)
        Else
          c_nmdRight.SetNameRightLimitControl(c_btnExpander)
        End If
        c_nmdRight.Reformat()
      End If
    End Sub
    ''' <summary>
    ''' A non-empty eiid's own type overrides etContext. A type change, or no tabs yet, first offers
    ''' Closing to the old tabs; only if they accept are they replaced by new hidden tabs. The same
    ''' type just rebinds the existing tabs. The old control stays among the header's controls until
    ''' the store refresh has run and the new tabs are shown, and only then is it removed. If the
    ''' old tabs refuse, nothing is replaced and no refresh runs.
    ''' </summary>
    Public Sub SetTheRightHandContext_val(ByVal etContext As CElementType, ByVal eiidContext As CEIID)
      Dim cedr As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
      If IsEiidEmptyOrNothing(eiidContext) = False Then
        etContext = eiidContext.p_et
      End If
      If etContext IsNot Nothing Then
        Dim bNewTabs As Boolean = False
        If m_tabs Is Nothing Then
          bNewTabs = True
        Else
          bNewTabs = Not (m_tabs.p_etContext Is etContext)
        End If
        Dim ctlOld As Control = Nothing
        If bNewTabs Then
          If m_tabs IsNot Nothing Then
            Dim ca As New CChangeArgs(EChangeType.Closing)
            cedr = m_tabs.AboutToChange_val(ca)
          End If
          If cedr = IXTETO.general.EOpenResult.OK Then
            ctlOld = c_nmdRight.m_Content
            c_nmdRight.ClearContent(IXTETO.UI_Page.CNamed_Generic.ERemoveFromControls.No)
            Me.SetTabsToNothing()
            m_tabs = New WTabs_Updatable_Bound_General(m_store, m_store, m_EditMode)
            Me.SetWinName_Tabs()
            c_btnCommit.Visible = False
            c_pbCommit.Visible = False
            m_tabs.SetButtons(c_btnCommit, c_pbCommit)
            If m_cmr IsNot Nothing Then
              m_tabs.SetCmdManamgerReposotory(m_cmr)
            End If
            SetRightHandPanel(m_tabs, False)
            If IsEiidEmptyOrNothing(eiidContext) = False Then
              m_tabs.SetRootReady(New CEiidDef(eiidContext))
            Else
              m_tabs.SetContextType(etContext)
            End If
          End If
        Else
          If IsEiidEmptyOrNothing(eiidContext) = False Then
            m_tabs.SetRootReady(New CEiidDef(eiidContext))
          Else
            m_tabs.SetContextType(etContext)
          End If
          c_nmdRight.SetContent(m_tabs)
        End If
        If cedr = IXTETO.general.EOpenResult.OK Then
          m_store.p_db.AdvanceIdCycle()
          m_store.OnUpdate_Val(IXTETO.general.ERecalculateInstruction.Refresh, Nothing)
          If m_tabs IsNot Nothing Then
            m_tabs.BringToFront()
            m_tabs.Visible = True
          End If
          If ctlOld IsNot Nothing Then
            c_nmdRight.Controls.Remove(ctlOld)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Types flagged NotBindabletoPage are ignored. Otherwise it opens the right side, binds the
    ''' tabs to the clicked row, and marks and remembers that row only if the sheet accepts the
    ''' marker.
    ''' </summary>
    Private Sub m_eg_Event_EiidDblClicked(ByVal sender As Object, ByVal e As IXTETO.UI_Table.CEventArgs_EiidDblClicked) Handles m_ListSheet.Event_EiidDblClicked
      If (e.m_eiid.p_et.p_Flags And IXTETO.calc.EObjDefFlags.NotBindabletoPage) = 0 Then
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Me.EnsureRightSideOpen()
        Me.SetTheRightHandContext_val(Nothing, e.m_eiid)
        If m_ListSheet.c_egPage.SetRowSpotAt(e.m_eiid) = True Then
          m_eiidFocussed = e.m_eiid
        End If
        Me.ReviewNameWidthConstriction()
      End If
    End Sub

    ''' <summary>
    ''' Toggles the right side; closing also clears the row header marker, since no row is shown on
    ''' the right.
    ''' </summary>
    Private Sub c_btnExpander_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnExpander.Evant_Clicked
      If m_bRightSideMinized = True Then
        Me.OpenRightSide_val()
      Else
        Me.CloseRightSide_val()
        Me.m_ListSheet.c_egPage.ClearRowHeaderSpot()
      End If
    End Sub
    Enum EPrintPart
      Left
      Right
    End Enum
    ''' <summary>
    ''' Without tabs it prints the list. With tabs it asks which side to print, and returns Nothing
    ''' when the chosen side has no control or no choice is made.
    ''' </summary>
    Friend Function MakeDocumentForPrinting(ByVal pd As Printing.PrintDocument, ByVal iWidth As Integer)
      'Like a normal page but asks if you want the left or the right side and returns that object
      If m_tabs Is Nothing Then
        If m_ListSheet IsNot Nothing Then
          Return m_ListSheet.MakeDocumentForPrinting(pd, iWidth)
        End If
      Else
        Using lor As New WLeftOrRight
          Dim eRes As DialogResult = lor.ShowDialog(FindForm())
          Select Case lor.m_PrintPart
            Case EPrintPart.Left
              If m_ListSheet IsNot Nothing Then
                Return m_ListSheet.MakeDocumentForPrinting(pd, iWidth)
              End If
            Case EPrintPart.Right
              If m_tabs IsNot Nothing Then
                Return m_tabs.MakeDocumentForPrinting(pd, iWidth)
              End If
            Case Else
              Return Nothing
          End Select
        End Using
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Records the user's drag as a fraction so resizing keeps it, e.g. a 300 wide panel in a 1000
    ''' wide tablet gives 0.3.
    ''' </summary>
    Private Sub m_splitter_SplitterMoved(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles m_splitter.SplitterMoved
      m_nSplit = Convert.ToDouble(c_pnlLeft.Width) / Convert.ToDouble(Me.Width())
    End Sub
    ''' <summary>
    ''' A new tab can change the closed layout, so it is reviewed again.
    ''' </summary>
    Private Sub m_tabs_Event_TabHasBeenAdded(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tabs.Event_TabHasBeenAdded
      Me.ReviewMinimizedRightSide()
    End Sub
    ''' <summary>
    ''' Always True.
    ''' </summary>
    Public Function p_bShouldShowExpander() As Boolean
      Return True
    End Function
    Public Sub SetRightSideClosedWidth()
      If p_bShouldShowExpander() = True Then
        ' Leaves room for the expander inside the margins. With a display width of 780 and an
        ' expander 20 wide, the left panel is 760 wide.
        c_pnlLeft.Width = Me.DisplayRectangle.Width - c_btnExpander.Width
      Else
        c_pnlLeft.Width = Me.Width()
      End If
    End Sub
    ''' <summary>
    ''' Only sizes the closed layout; the open layout is set by ApllySplit.
    ''' </summary>
    Public Sub ReviewMinimizedRightSide()
      If m_bRightSideMinized = True Then
        SetRightSideClosedWidth()
        c_btnExpander.Visible = p_bShouldShowExpander()
      End If
    End Sub
    ''' <summary>
    ''' Closes without asking the tabs, so callers must have asked them already or have none. The
    ''' tabs are destroyed, not hidden.
    ''' </summary>
    Public Function CloseRightSide_WithoutAboutToChangeEvent() As IXTETO.general.EOpenResult
      m_bRightSideMinized = True
      Me.ReviewMinimizedRightSide()
      c_nmdRight.SetNameAndHint("", "")
      c_nmdRight.Controls.Remove(m_tabs)
      Me.SetTabsToNothing()
      ReviewExpanderBtn()
      m_splitter.Visible = False
    End Function

    ''' <summary>
    ''' The row whose header marker shows it is open on the right; set on double-click and cleared
    ''' when that row vanishes or the right side closes.
    ''' </summary>
    Public m_eiidFocussed As CEIID ' Public Set Focussed Id

    Public Sub ClearFocussedEiid()
      If m_ListSheet IsNot Nothing Then m_ListSheet.c_egPage.SetRowSpotAt(Nothing)
      m_eiidFocussed = Nothing
    End Sub

    ''' <summary>
    ''' The tabs may refuse the close; only an OK result closes the side and clears the focused row.
    ''' </summary>
    Public Function CloseRightSide_val() As IXTETO.general.EOpenResult
      'still works since it is determined that a page is bound to an eiid.. in whish case this is eiid element aaoreciiation of that type.. 
      CloseRightSide_val = IXTETO.general.EOpenResult.OK
      If m_tabs IsNot Nothing Then
        CloseRightSide_val = m_tabs.AboutToChange_val(New CChangeArgs(EChangeType.Closing))
      End If
      If CloseRightSide_val = IXTETO.general.EOpenResult.OK Then
        Me.CloseRightSide_WithoutAboutToChangeEvent()
        Me.ClearFocussedEiid()
      End If
    End Function
    ''' <summary>
    ''' Image 1 of the expander list is shown while closed and image 0 while open.
    ''' </summary>
    Public Sub ReviewExpanderBtn()
      If m_bRightSideMinized = True Then
        c_btnExpander.p_ImageIndex = 1
      Else
        c_btnExpander.p_ImageIndex = 0
      End If
    End Sub
    ''' <summary>
    ''' Only changes layout; the tabs are built by the next UpdatePage_try.
    ''' </summary>
    Public Sub OpenRightSide_WithoutUpdate()
      m_bRightSideMinized = False
      m_splitter.Visible = True
      c_btnExpander.Visible = True
      Me.ApllySplit()
      ReviewExpanderBtn()
    End Sub
    ''' <summary>
    ''' Opens, then triggers a store refresh so UpdatePage_try builds and fills the tabs; the
    ''' refresh's result is returned.
    ''' </summary>
    Public Function OpenRightSide_val() As Boolean
      Dim cedr As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
      OpenRightSide_WithoutUpdate()
      Return m_store.OnUpdate_Val(IXTETO.general.ERecalculateInstruction.Refresh, Nothing)
    End Function
    ''' <summary>
    ''' Opening an already open side would trigger a needless refresh, so it is skipped.
    ''' </summary>
    Public Sub EnsureRightSideOpen()
      If m_bRightSideMinized = True Then
        OpenRightSide_val()
      End If
    End Sub

  End Class
End Namespace
