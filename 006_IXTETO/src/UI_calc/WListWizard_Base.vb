' A wizard page for choosing a list of objects of one row type, either by picking a generated
' preset path from a drop-down or by typing an expression. Setting the row type rebuilds the
' presets from several starting points: the user object root, the context object, the view, the
' view host and their parent properties. It then clears the page and re-applies any existing term.
' Each preset walks at most two property hops and carries both a term and a readable description.
' Selection and editing changes are reported to the owning wizard so it can refresh its buttons.
Option Explicit On 
Option Strict On

Imports System.Windows.Forms
Imports System.Collections.ObjectModel
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.Element

Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_WindowManagement
Imports IXTETO.UI_Help
Imports IXTETO.UI_calc

Imports IXTETO.calc

Namespace UI_calc
Partial Class WListWizard_Base

    ''' <summary>
    ''' Starting point a preset path is relative to; SetPath uses it to pick the suffix of the
    ''' description, and Described appends the caller's own text. SetupPresets and AddParents
    ''' construct Home, View, ViewHost and Described.
    ''' </summary>
    Private Enum EPathBaseType
        Defualt
        Home
        ViewHost
        View
        This
        Described
    End Enum

    ''' <summary>
    ''' PureList when the last hop of a path is a list property, EndsInRef when it is a single
    ''' object reference; AddPresetPathsToDropDown lists every PureList path of a group before its
    ''' EndsInRef paths.
    ''' </summary>
    Private Enum EPathType
        PureList
        EndsInRef
    End Enum

    Private m_store As IXTETO.Store.CStore
    Private m_env As calc.IEnv
    ''' <summary>
    ''' Owning wizard, told about state changes through InvalidateWizBtns; the page tolerates it
    ''' being Nothing.
    ''' </summary>
    Private m_wiz As WGenericDlg_Wizard_ListExp
    ''' <summary>
    ''' Definition the terms are evaluated against: its id is the Obj type passed to GetReturnType,
    ''' and it is also one of the preset starting points.
    ''' </summary>
    Private m_odContext As IObjDef
    ''' <summary>
    ''' Required element type; AddFieldsToList offers only paths whose target ghost is this exact
    ''' instance.
    ''' </summary>
    Private m_odRowType As IObjDef
    ''' <summary>
    ''' Kept so ApplyExistingTerm can run again when the row type is set after SetTerm.
    ''' </summary>
    Private m_termExisting As calc.CTerm
    ''' <summary>
    ''' Declared WithEvents so the m_Exp handlers at the end of the class receive the editor's
    ''' events.
    ''' </summary>
    Private WithEvents m_Exp As CTermEdit

    ''' <summary>
    ''' Names each child as the page name plus a suffix, e.g. "wiz" gives "wiz.rbPreset". m_Exp is
    ''' only created in the constructor, so this must not run before construction finishes.
    ''' </summary>
    Public Overloads Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)

        Label1.SetWinName(sWinName & ".Label1")
        c_lblTitle.SetWinName(sWinName & ".lblTitle")
        c_rbPreset.SetWinName(sWinName & ".rbPreset")
        c_rbExpression.SetWinName(sWinName & ".rbExpression")
        c_gbExpression.SetWinName(sWinName & ".gbExpression")
        c_gbPreset.SetWinName(sWinName & ".gbPreset")
        c_cbPresets.SetWinName(sWinName & ".cbPresets")

        m_Exp.SetWinName(sWinName & ".exp")

    End Sub
    ''' <summary>
    ''' Mirrors SetWinName; the two control lists must be kept in step.
    ''' </summary>
    Public Overloads Overrides Sub ClearWinName()
        MyBase.ClearWinName()

        Label1.ClearWinName()
        c_lblTitle.ClearWinName()
        c_rbPreset.ClearWinName()
        c_rbExpression.ClearWinName()
        c_gbExpression.ClearWinName()
        c_gbPreset.ClearWinName()
        c_cbPresets.ClearWinName()

        m_Exp.ClearWinName()

    End Sub

    ''' <summary>
    ''' If the row type is not set yet, ApplyExistingTerm returns early and the term is applied
    ''' later by the p_odRowType setter.
    ''' </summary>
    Public Sub SetTerm(ByVal termExisting As calc.CTerm)
        m_termExisting = termExisting
        ApplyExistingTerm()
        ReviewConrolEnabling()
    End Sub

    ''' <summary>
    ''' Puts the page into the mode that reproduces the stored term. It gives up silently unless the
    ''' term, typed against the context, yields an object list whose element ghost has the row
    ''' type's id. It then prefers a preset with the same syntax and otherwise loads the expression
    ''' editor.
    ''' </summary>
    Private Sub ApplyExistingTerm()
        Dim term = m_termExisting
        If term Is Nothing Then Exit Sub
        If m_odRowType Is Nothing Then Exit Sub

        Dim sError As String = ""
        ' A non-empty sError means the term cannot be typed in this context, so nothing is
        ' applied.
        Dim dtReturn As CDataType = term.GetReturnType(New CDataType(EDataType.Obj, m_odContext.p_id), sError)
        If sError <> "" Then Exit Sub
        If dtReturn Is Nothing Then Exit Sub
        If ToCalcType(dtReturn.m_dt) <> ECalcDataType.ObjList Then Exit Sub
        Dim od As IObjDef = m_env.GetObjDef(dtReturn.p_uidElementType, EGhost.No)
        If od Is Nothing Then Exit Sub
        ' Ids are compared through the ghost, so a term whose list element is a non-ghost variant
        ' of the row type still matches.
        If od.p_odGhost.p_id <> m_odRowType.p_id Then Exit Sub

        'there are two possible reasons this is here
        '1) term was left by the select preset option
        '2) its exsisting term and the row type was changed

        For Each o In c_cbPresets.Items.Itterator
            ' The first preset whose term has exactly the same syntax text wins; presets without a
            ' term are skipped.
            Dim pp As CPresetPath = DirectCast(o, CPresetPath)
            If pp.m_term IsNot Nothing AndAlso pp.m_term.p_syntax = term.p_syntax Then
                c_rbPreset.p_Checked = True
                c_cbPresets.SelectedItem = pp
                Exit Sub
            End If
        Next
        ' No preset matched, so the term is shown as an expression without recalculating it.
        c_rbExpression.p_Checked = True
        m_Exp.SetTermAndFormatWithoutRecalc(term, "")
    End Sub

    ''' <summary>
    ''' Only the group box of the checked radio button is enabled; called after every change that
    ''' can flip the radios.
    ''' </summary>
    Public Sub ReviewConrolEnabling()
        c_gbExpression.Enabled = c_rbExpression.Checked
        c_gbPreset.Enabled = c_rbPreset.Checked
    End Sub

    ''' <summary>
    ''' Tells the wizard its enabling is stale; does nothing when no wizard was given.
    ''' </summary>
    Public Sub InvalidateWizBtns()
        If m_wiz Is Nothing Then Exit Sub
        m_wiz.Event_EnablingInvallidated()
    End Sub

    ''' <summary>
    ''' Resets to preset mode with no selection and an empty expression; callers run
    ''' ReviewConrolEnabling afterwards.
    ''' </summary>
    Public Sub ClearSettings()
        c_cbPresets.SelectedItem = Nothing
        c_cbPresets.Text = ""
        c_rbPreset.p_Checked = True
        m_Exp.ClearText()
    End Sub

    ''' <summary>
    ''' The setter compares by reference, so assigning the same instance again rebuilds nothing.
    ''' </summary>
    Public Property p_odRowType() As IObjDef
        Get
            Return m_odRowType
        End Get
        Set(ByVal od As IObjDef)
            If m_odRowType Is od Then Exit Property 'no change
            m_odRowType = od

            ' Presets are rebuilt before ApplyExistingTerm so it can find a matching preset, and
            ' ClearSettings runs in between so no selection from the old row type survives.
            SetupPresets()
            ClearSettings()

            ApplyExistingTerm()
            ReviewConrolEnabling()
        End Set
    End Property

    ''' <summary>
    ''' Element definition of the list the current term produces, or Nothing when there is no
    ''' context, no term, a typing error or a result other than an object list. Unlike
    ''' ApplyExistingTerm, it does not compare the result with the row type.
    ''' </summary>
    Public ReadOnly Property p_odList() As IObjDef
        Get
            If m_odContext Is Nothing Then Return Nothing

            Dim term As CTerm = GetTerm()
            If term Is Nothing Then Return Nothing

            Dim sError As String = ""
            Dim dtReturn As CDataType = term.GetReturnType(New CDataType(EDataType.Obj, m_odContext.p_id), sError)
            If sError <> "" Then Return Nothing
            If dtReturn Is Nothing Then Return Nothing
            If dtReturn.GetCalcType() <> ECalcDataType.ObjList Then Return Nothing

            Return m_env.GetObjDef(dtReturn.p_uidElementType, EGhost.No)
        End Get
    End Property

    ''' <summary>
    ''' In preset mode a selected item is required; in expression mode the editor must currently
    ''' yield a term.
    ''' </summary>
    Public ReadOnly Property p_bIsShowingASelection() As Boolean
        Get
            If c_rbPreset.Checked Then
                Return (c_cbPresets.SelectedItem IsNot Nothing)
            End If

            If m_Exp.GetTermAsCurrentlyDisplayed() IsNot Nothing Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the selected preset's term whatever radio is checked, or Nothing when nothing is
    ''' selected.
    ''' </summary>
    Public Function GetPresetTerm() As calc.CTerm
        If c_cbPresets.SelectedItem IsNot Nothing Then
            Dim pp As CPresetPath = DirectCast(c_cbPresets.SelectedItem, CPresetPath)
            Return pp.m_term
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The checked radio decides the source: preset selection or the expression as displayed.
    ''' </summary>
    Public Function GetTerm() As calc.CTerm
        If c_rbPreset.p_Checked Then Return GetPresetTerm()
        Return m_Exp.GetTermAsCurrentlyDisplayed()
    End Function

    ''' <summary>
    ''' Rebuilds the drop-down in a fixed order of groups: Home paths from the root, then paths from
    ''' the context, the view and the view host, then paths through the view host's parents and the
    ''' context's parents. The context groups appear only when the context is neither the root nor
    ''' the viewed object.
    ''' </summary>
    Public Sub SetupPresets()
        c_cbPresets.Items.clear()

        Dim odUserObjectRoot As IObjDef
        Dim odViewedObject As IObjDef = Nothing

        ' odViewedObject stays Nothing when the environment has no View property.
        odUserObjectRoot = m_store.p_etUserObjectRoot
        Dim pd As IPropDef = m_env.GetEnvProp(EEnvStandardProps.View)
        If pd IsNot Nothing Then odViewedObject = pd.p_RefObjDef

        Dim zopsHome As New Collection(Of CPresetPath)
        ' Home paths start from an object reference to the root's calc address, with the root as
        ' both base and first definition of the walk.
        GetPresetPaths(New calc.CTerm_ObjRef(m_env, m_store.p_eiidUserObjectRoot.p_sCalcAddress), odUserObjectRoot, odUserObjectRoot, zopsHome, New CPathBase(EPathBaseType.Home, ""))
        AddPresetPathsToDropDown(zopsHome)

        If (m_odContext IsNot odUserObjectRoot) And (m_odContext IsNot odViewedObject) Then
            Dim zopsThis As New Collection(Of CPresetPath)

            If (m_odContext IsNot odUserObjectRoot) And (m_odContext IsNot odViewedObject) Then
                zopsThis = New Collection(Of CPresetPath)

                ' A pass-through term is used as the base, so these paths are relative to the
                ' context object itself and are described as "this <name>".
                GetPresetPaths(New CTermPassThru(m_env), m_odContext, m_odContext, zopsThis, New CPathBase(EPathBaseType.Described, "this " & m_odContext.p_sName))
                AddPresetPathsToDropDown(zopsThis)
            End If
        End If

        If odViewedObject IsNot Nothing Then

            Dim zopsView As New Collection(Of CPresetPath)

            ' pd is the View property here, because odViewedObject is only set when that property
            ' exists.
            GetPresetPaths(New CTermEnvValue(m_env, pd.p_id, pd.p_sName), odViewedObject, odViewedObject, zopsView, New CPathBase(EPathBaseType.View, ""))
            AddPresetPathsToDropDown(zopsView)
        End If

        Dim pdViewHostObjs As IPropDef = m_env.GetEnvProp(EEnvStandardProps.ViewHostObjs)
        If pdViewHostObjs IsNot Nothing Then
            Dim odViewHostFirst As IObjDef = pdViewHostObjs.p_RefObjDef
            If odViewHostFirst IsNot Nothing Then

                Dim zopsHostView As New Collection(Of CPresetPath)
                ' View host paths start from the environment value of the ViewHostObjs property,
                ' typed as the definition it refers to.
                GetPresetPaths(New CTermEnvValue(m_env, pdViewHostObjs.p_id, pdViewHostObjs.p_sName), odViewHostFirst, odViewHostFirst, zopsHostView, New CPathBase(EPathBaseType.ViewHost, ""))
                AddPresetPathsToDropDown(zopsHostView)

                AddParents(
                    New CTermEnvValue(m_env, pdViewHostObjs.p_id, pdViewHostObjs.p_sName),
                    odViewHostFirst)
            End If
        End If

        ' Same condition as the context group above, so context parents appear only when context
        ' paths do.
        If (m_odContext IsNot odUserObjectRoot) And (m_odContext IsNot odViewedObject) Then
            AddParents(
                New calc.CTermPassThru(m_env),
                m_odContext)
        End If
    End Sub

    ''' <summary>
    ''' For each property flagged ParentProp, starts a preset walk at termTarget followed by that
    ''' parent field and describes it as "the parent &lt;name&gt;". Parents that are the user object
    ''' root are skipped; the Home group already covers the root.
    ''' </summary>
    Public Sub AddParents(ByVal termTarget As calc.CTerm, ByVal odTarget As IObjDef)
        For Each pd As IPropDef In odTarget.p_zPropDefs
            If (pd.p_Flags And calc.EPropDefFlags.ParentProp) = 0 Then Continue For
            Dim od As IObjDef = pd.p_RefObjDef
            If od Is Nothing Then Continue For
            If od.p_id = IXTETO.Store.modNodes.k_uidEt_UserObjectRoot Then Continue For

            Dim zopsThis As New Collection(Of CPresetPath)
            GetPresetPaths(New calc.CTermDotField(m_env, termTarget, odTarget.p_id, pd.p_id), od, od, zopsThis, New CPathBase(EPathBaseType.Described, "the parent " & od.p_sName))
            AddPresetPathsToDropDown(zopsThis)
        Next
    End Sub

    ''' <summary>
    ''' InitializeComponent must come first because MyInitializeControls reads designer controls;
    ''' m_store is assigned before it because the help buttons need it.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As calc.IEnv, ByVal wiz As WGenericDlg_Wizard_ListExp, ByVal odContext As calc.IObjDef, ByVal termInit As CTerm)
        InitializeComponent()
        m_store = store
        m_env = env
        m_wiz = wiz
        m_odContext = odContext

        MyInitializeControls()

        c_cbPresets.p_bIsTextEditable = False

        If termInit IsNot Nothing Then
            SetupPresets()
        End If

        ' The editor requires an object collection result and fills the expression group box.
        m_Exp = New CTermEdit_StandardSetup(store, env, odContext, BorderStyle.FixedSingle)

        m_Exp.p_dtRequired = New CDataType(EDataType.ObjCollection)
        m_Exp.Dock = DockStyle.Fill
        c_gbExpression.Controls.Add(m_Exp)
        ReviewConrolEnabling()
    End Sub

    ''' <summary>
    ''' Two passes keep the collection's order within each kind while putting every PureList path
    ''' ahead of the EndsInRef paths.
    ''' </summary>
    Private Sub AddPresetPathsToDropDown(ByVal zops As Collection(Of CPresetPath))
        For Each op As CPresetPath In zops
            If op.m_PathType = EPathType.PureList Then
                c_cbPresets.Items.Add(op)
            End If
        Next
        For Each op As CPresetPath In zops
            If op.m_PathType = EPathType.EndsInRef Then
                c_cbPresets.Items.Add(op)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Recursive walk that adds presets reached from od. List properties are tried first, then
    ''' single references; each accepted property extends the template by one hop. Recursion happens
    ''' only while the template is empty, so a path has at most two hops: with an empty template,
    ''' field A gives path [A], then recursion into A's definition gives paths [A, B] and stops.
    ''' </summary>
    Private Sub GetPresetPaths(ByVal tContext As calc.CTerm, ByVal odBase As IObjDef, ByVal od As IObjDef, ByVal zops As Collection(Of CPresetPath), ByVal pbBaseTemplpate As CPathBase)
        Dim zodNonCircular As New Collection(Of IPropDef)
        Dim zod As Collection(Of IPropDef)
        zod = GetObjCollectonProps(od)
        If zod.Count > 0 Then
            AddFieldsToList(tContext, odBase, od, zod, pbBaseTemplpate, zops, zodNonCircular)
        End If
        Dim zodSingle As Collection(Of IPropDef) = GetObjProps(od)
        AddFieldsToList(tContext, odBase, od, zodSingle, pbBaseTemplpate, zops, zodNonCircular)

        If pbBaseTemplpate.m_zFields.Count >= 1 Then Exit Sub

        For Each pd As IPropDef In zodNonCircular
            Dim pbNew As CPathBase = pbBaseTemplpate.Copy()
            pbNew.Add(od, pd)
            ' The next definition is the one the just-added property refers to; properties without
            ' one end the walk there.
            Dim odNext As IObjDef = pbNew.m_zFields(pbNew.m_zFields.Count - 1).m_pd.p_RefObjDef
            If odNext IsNot Nothing Then
                GetPresetPaths(tContext, odBase, odNext, zops, pbNew)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reference check on the parent definitions already in the path, so a definition is never
    ''' entered twice, e.g. a self-reference at the second hop.
    ''' </summary>
    Private Function DoesPathBitListContain(ByVal zPB As Collection(Of CPathBit), ByVal od As IObjDef) As Boolean
        For Each pb As CPathBit In zPB
            If pb.m_odParent Is od Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds one candidate path per property from a fresh copy of the template. Parent-like
    ''' properties are refused, as is any property whose definition is already on the path. Every
    ''' accepted path goes into zodNonCircular for recursion, but only those whose target ghost is
    ''' the row type go into zops.
    ''' </summary>
    Private Sub AddFieldsToList(ByVal tContext As calc.CTerm, ByVal odBase As IObjDef, ByVal od As IObjDef, ByVal zod As Collection(Of IPropDef), ByVal pbBaseTemplpate As CPathBase, ByVal zops As Collection(Of CPresetPath), ByVal zodNonCircular As Collection(Of IPropDef))
        Dim bIsParentForced = False

        For Each pd As IPropDef In zod
            Dim zPB As Collection(Of CPathBit) = pbBaseTemplpate.CopyFieldList()
            bIsParentForced = False
            If IsType(pd, GetType(CPropDef_ParnetList)) Then
                bIsParentForced = True
            ElseIf pd.p_sName = "RowAbove" Then
                bIsParentForced = True
            ElseIf pd.p_sName = "ParentList" Then
                bIsParentForced = True
            ElseIf IsType(pd, GetType(CParentrPropDef)) Then
                ' The back-reference test needs an earlier hop, so it never applies at the first
                ' level.
                If zPB.Count > 0 Then
                    'if this is a parent field, and it is a parent field by which the child are on the list
                    'by another field, don't put this field in as a choice.  You will get the children two ways
                    'and will chave no way of telling the other fields filter they comp-list on parent from this.
                    Dim pb As CPathBit = zPB(zPB.Count - 1)
                    If pb.m_odParent Is pd.p_RefObjDef Then
                        If pb.m_pd.p_type = EPropType.CompList Then
                            If pb.m_pd.p_type = EPropType.CompList Then
                                bIsParentForced = True
                            End If
                        End If
                    End If
                End If
            End If
            If Not DoesPathBitListContain(zPB, od) And Not bIsParentForced Then
                zPB.Add(New CPathBit(od, pd))
                Dim op As New CPresetPath
                If op.SetPath(m_store, m_env, tContext, odBase, zPB, pbBaseTemplpate) Then
                    ' Reference comparison with the row type through GetGhost, so only exact
                    ' targets become presets while other accepted hops are still followed.
                    If calc.modCalc.GetGhost(pd.p_RefObjDef) Is m_odRowType Then
                        zops.Add(op)
                    End If
                    If zodNonCircular IsNot Nothing Then
                        zodNonCircular.Add(pd)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' List-valued properties, excluding those flagged ListFilter, NoCopy or NoNewOnSave.
    ''' </summary>
    Public Function GetObjCollectonProps(ByVal od As IObjDef) As Collection(Of IPropDef)

        Dim zRet As New Collection(Of IPropDef)
        For Each pd As IPropDef In od.p_zPropDefs
            If (ToCalcType(pd.p_dt) = ECalcDataType.ObjList) Then
                If (pd.p_Flags And (EPropDefFlags.ListFilter Or EPropDefFlags.NoCopy Or EPropDefFlags.NoNewOnSave)) = 0 Then
                    zRet.Add(pd)
                End If
            End If
        Next
        Return zRet
    End Function
    ''' <summary>
    ''' Single-reference properties, with Not_Persistent and ParentProp also excluded. References to
    ''' the viewed object or the root are dropped because those are separate starting points in
    ''' SetupPresets. The View property is looked up by name here.
    ''' </summary>
    Public Function GetObjProps(ByVal od As IObjDef) As Collection(Of IPropDef)

        Dim odViewedObject As IObjDef = Nothing
        Dim pd As IPropDef = m_env.GetEnvProp("View")
        If pd IsNot Nothing Then odViewedObject = pd.p_RefObjDef
        Dim odUserObjectRoot As IObjDef = m_store.p_etUserObjectRoot

        Dim zRet As New Collection(Of IPropDef)
        For Each pd2 As IPropDef In od.p_zPropDefs
            If (ToCalcType(pd2.p_dt) = ECalcDataType.Obj) Then
                If (pd2.p_Flags And (EPropDefFlags.ListFilter Or EPropDefFlags.NoCopy Or EPropDefFlags.NoNewOnSave Or EPropDefFlags.Not_Persistent Or EPropDefFlags.ParentProp)) = 0 Then
                    Dim odRef As IObjDef = GetGhost(pd2.p_RefObjDef)
                    If (odRef IsNot odViewedObject) And (odRef IsNot odUserObjectRoot) Then
                        zRet.Add(pd2)
                    End If
                End If
            End If
        Next
        Return zRet
    End Function

    ''' <summary>
    ''' Places the preset combo in its group box and adds three help buttons 16 pixels left of the
    ''' expression group's right edge, each next to its own control.
    ''' </summary>
    Private Sub MyInitializeControls()
        Me.c_cbPresets.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_cbPresets.Location = New System.Drawing.Point(3, 19)
        Me.c_cbPresets.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_cbPresets.Name = "c_cbPresets"
        Me.c_cbPresets.Size = New System.Drawing.Size(341, 24)
        Me.c_cbPresets.TabIndex = 0

        Me.c_gbPreset.Controls.Add(Me.c_cbPresets)
        Me.Controls.Add(New IXTETO.UI_Help.CHelpBtn(m_store, k_linkdescListWizard_Base_title, c_gbExpression.Right - 16, c_lblTitle, EPosFlags.None))
        Me.Controls.Add(New IXTETO.UI_Help.CHelpBtn(m_store, k_linkdescListWizard_Base_Preset, c_gbExpression.Right - 16, c_rbPreset, EPosFlags.None))
        Me.Controls.Add(New IXTETO.UI_Help.CHelpBtn(m_store, k_linkdescListWizard_Base_Expression, c_gbExpression.Right - 16, c_rbExpression, EPosFlags.None))

    End Sub


    ''' <summary>
    ''' A preset or radio change can alter both the selection and which box is active, so the wizard
    ''' is notified and enabling is refreshed.
    ''' </summary>
    Private Sub c_cbPresets_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbPresets.SelectedValueChanged
        InvalidateWizBtns()
        ReviewConrolEnabling()
    End Sub

    Private Sub c_rbExpression_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbExpression.Click
        InvalidateWizBtns()
        ReviewConrolEnabling()
    End Sub

    Private Sub c_rbPreset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbPreset.Click
        InvalidateWizBtns()
        ReviewConrolEnabling()
    End Sub

    ''' <summary>
    ''' Editor changes only affect the term, so only the wizard is notified.
    ''' </summary>
    Private Sub m_Exp_Event_CalculationInvalidated1(ByVal sender As Object, ByVal ev As IXTETO.general.CEventArgs_val) Handles m_Exp.Event_CalculationInvalidated
        InvalidateWizBtns()
    End Sub
    Private Sub m_Exp_Event_EditValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Exp.Event_EditValueChanged
        InvalidateWizBtns()
    End Sub
    Private Sub m_Exp_Event_TermTextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Exp.Event_TermTextChanged
        InvalidateWizBtns()
    End Sub

    ' Class CPathBase
    Private Class CPathBase
        ''' <summary>
        ''' Starting point of a path plus its hops in order from the base outward.
        ''' </summary>
        Public Sub New(ByVal PathBaseType As WListWizard_Base.EPathBaseType, Optional ByVal sBaseDescription As String = "")
            m_PathBaseType = PathBaseType
            m_sBaseDesciption = sBaseDescription
        End Sub

        Public m_zFields As New Collection(Of CPathBit)
        Public m_PathBaseType As EPathBaseType = EPathBaseType.Defualt
        Public m_sBaseDesciption As String = ""

        Public Function CopyFieldList() As Collection(Of CPathBit)
            Dim zRet As New Collection(Of CPathBit)
            For Each pb As CPathBit In m_zFields
                zRet.Add(pb.Copy())
            Next
            Return zRet
        End Function

        ''' <summary>
        ''' The field list is copied bit by bit so recursive branches never share one list.
        ''' </summary>
        Public Function Copy() As CPathBase
            Dim pbNew As New CPathBase(m_PathBaseType, m_sBaseDesciption)
            pbNew.m_zFields = CopyFieldList()
            Return pbNew
        End Function
        Public Sub Add(ByVal odParent As IObjDef, ByVal pd As IPropDef)
            m_zFields.Add(New CPathBit(odParent, pd))
        End Sub
    End Class


    ' Class CPathBit
    Private Class CPathBit
        ''' <summary>
        ''' One hop: the definition holding the property and the property itself; both are asserted
        ''' non-Nothing.
        ''' </summary>
        Public Sub New(ByVal odParent As IObjDef, ByVal pd As IPropDef)
            gAssert((pd IsNot Nothing) And (odParent IsNot Nothing), "")
            m_pd = pd
            m_odParent = odParent
        End Sub
        Public m_pd As IPropDef
        Public m_odParent As IObjDef
        Public Function Copy() As CPathBit
            Return New CPathBit(m_odParent, m_pd)
        End Function
    End Class

    ' Class CPresetPath
    Private Class CPresetPath
        ''' <summary>
        ''' Builds the description from the last hop back to the first, joined by " in ", then adds
        ''' the base suffix. Example for hops [(root, list A), (X, ref B)] from Home: "'B' values",
        ''' then " in the 'A' table", then "." gives "'B' values in the 'A' table." (A and B stand
        ''' for the properties' markers.)
        ''' </summary>
        Public Function SetPath(ByVal store As IXTETO.Store.CStore, ByVal env As calc.IEnv, ByVal tBase As calc.CTerm, ByVal odBase As IObjDef, ByVal zFields As Collection(Of CPathBit), ByVal pbBaseTemplpate As CPathBase) As Boolean
            Dim bContextIsUOR As Boolean = (odBase.p_id = IXTETO.Store.modNodes.k_uidEt_UserObjectRoot)

            Dim zRevFields As New Collection(Of CPathBit)
            For Each pb As CPathBit In zFields
                zRevFields.Insert(0, pb)
            Next
            m_sDescription = ""
            Dim bWasLastField As Boolean = False
            Dim etUserObjectRoot As CElementType = store.p_etUserObjectRoot

            Dim i As Integer = 0
            For Each pb As CPathBit In zRevFields
                bWasLastField = (i = zRevFields.Count - 1)
                If m_sDescription <> "" Then
                    m_sDescription = m_sDescription & " in "
                    If ToCalcType(pb.m_pd.p_dt) = ECalcDataType.ObjList Then
                        If pb.m_odParent Is etUserObjectRoot Then
                            m_sDescription = m_sDescription & "the "
                        End If
                    End If
                End If
                m_sDescription = m_sDescription & "'" & pb.m_pd.p_sMarker & "'"
                If ToCalcType(pb.m_pd.p_dt) = ECalcDataType.Obj Then
                    m_sDescription = m_sDescription & " values"
                Else
                    If pb.m_odParent Is etUserObjectRoot Then
                        m_sDescription = m_sDescription & " table"
                    End If
                End If
                i = i + 1
            Next

            Select Case pbBaseTemplpate.m_PathBaseType
                Case EPathBaseType.Home
                    m_sDescription = m_sDescription & "."
                Case EPathBaseType.ViewHost
                    m_sDescription = m_sDescription & " in the viewed '" & odBase.p_sName & "'."
                Case EPathBaseType.View
                    m_sDescription = m_sDescription & " in the view."
                Case EPathBaseType.This
                    m_sDescription = m_sDescription & " in the related '" & odBase.p_sName & "'."
                Case EPathBaseType.Defualt
                    m_sDescription = m_sDescription & "."
                Case EPathBaseType.Described
                    m_sDescription = m_sDescription & " in " & pbBaseTemplpate.m_sBaseDesciption
                Case Else
                    Debug.Fail("")
            End Select

            ' One hop becomes a dot-field term on tBase, but only when the property refers to a
            ' definition; otherwise m_term stays Nothing and SetPath returns False.
            If zFields.Count = 1 Then
                Dim pd As IPropDef = zFields.Item(0).m_pd
                If pd.p_RefObjDef IsNot Nothing Then
                    m_term = New calc.CTermDotField(env, tBase, odBase.p_id, pd.p_id)
                End If
            Else
                ' Several hops become a flat-list definition rooted at odBase, with the field ids
                ' in order from the base.
                Dim zfd As New calc.CFlatListDef(env, odBase.p_id)
                For Each pb As CPathBit In zFields
                    zfd.AddField(pb.m_pd.p_id)
                Next
                m_term = New calc.CTermDotFlatList(env, tBase, zfd)
            End If

            ' zRevFields(0) is the last hop, so its data type decides between EndsInRef and
            ' PureList.
            If zRevFields(0).m_pd.p_dt = EDataType.Obj Then
                m_PathType = EPathType.EndsInRef
            Else
                m_PathType = EPathType.PureList
            End If

            ' True only when a term was built and the description is not empty.
            Return (m_term IsNot Nothing) And (m_sDescription > "")
        End Function

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Path type keeps its PureList default with this constructor.
        ''' </summary>
        Public Sub New(ByVal term As calc.CTerm, ByVal sDescription As String)
            m_term = term
            m_sDescription = sDescription
        End Sub
        Public m_sDescription As String
        Public m_PathType As WListWizard_Base.EPathType = WListWizard_Base.EPathType.PureList
        Public m_term As calc.CTerm
        ''' <summary>
        ''' The combo box shows each preset by its description.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_sDescription
        End Function
    End Class

End Class
End Namespace
