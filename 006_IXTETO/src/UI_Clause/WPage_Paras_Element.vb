' Shows one element's data as a page of clause paragraphs and keeps those paragraphs, the element
' they display and the saved view they come from in step. SetView_try builds the paragraphs from a
' saved view, SetRoot_try attaches the host element, and UpdateDesign_try repeatedly removes
' broken or no-longer-bound clauses and adds missing bound ones. MakeInstanceView turns the
' paragraphs back into a view. The page also answers calc lookups as its own object definition and
' object, sending negative view ids to paragraphs through m_zPropParasById and other ids to the
' host. Edit mode, the bound-id set m_zBoundPids and registered paragraph expectations decide what
' may change, what is shown and where new clauses land.
Imports IXTETO.GenericUI
Imports IXTETO.General
Imports IXTETO.UI_Page
Imports IXTETO.UI_Chapter
Imports IXTETO.UI_General
Imports IXTETO.UI_Table
Imports IXTETO.UI_IntegralDd
Imports IXTETO.UI_Format
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.UI_Sparse
Imports IXTETO.UI_Commands
Imports IXTETO.UI_User

Imports IXTETO.calc
Imports IXTETO.UI_calc

Namespace UI_Clause
    Partial Friend Class WPage_Paras_Element
        Inherits WPage_Paras
        Implements calc.IObjDef
        Implements calc.IObj
        Implements IFocusable

        ''' <summary>
        ''' Raised by OnAnyFurniatureSelected, which runs only when p_bAnyFurniatureSelected flips
        ''' from False to True; the deselected event below is the mirror case.
        ''' </summary>
        Public Event Event_AnyFurniatureSelected As EventType_NoArgs
        Public Event Event_AnyFurniatureDeSelected As EventType_NoArgs
        ''' <summary>
        ''' Raised through OnSuggestCmdEnablingReview, for example after Cmd_ToggleAutosize changes
        ''' a paragraph's autosize state, so listeners can re-evaluate which commands are enabled.
        ''' </summary>
        Public Event Event_SuggestCmdEnablingReview As EventType_NoArgs


#Region "Val Data Members"
        ''' <summary>
        ''' Starting point for view-local property ids, which GetNextPropertyDefId hands out
        ''' downward. MakeBlankView uses the same default, so a fresh view and a fresh page agree.
        ''' </summary>
        Private Const k_iInitialidPropDef_LowestUsed As Integer = -1000
        ''' <summary>
        ''' Lowest view-local property id handed out so far. SetView_try replaces it with the saved
        ''' view's value and MakeInstanceView writes it back, so ids keep going down across sessions
        ''' instead of starting again at -1000.
        ''' </summary>
        Private m_idPropDef_LowestUsed As Integer = k_iInitialidPropDef_LowestUsed
        ''' <summary>
        ''' Mode passed to each paragraph's SetHost_try by SetHostInParagraphs_try. It stays
        ''' WithholdSlowElements until SetView_try copies the view's own p_SetHostMode.
        ''' </summary>
        Private m_SetHostMode As ESetHostMode = ESetHostMode.WithholdSlowElements
        Private WithEvents c_btnAddParagraph As CFlatButton
        Private WithEvents c_btnManageBindings As UI_Page.CFlatButton
        ''' <summary>
        ''' Backing field for p_bAnyFurniatureSelected. It is compared before events are raised, so
        ''' repeated selections do not raise duplicate events.
        ''' </summary>
        Private m_bAnyFurniatureSelected As Boolean = False
        ''' <summary>
        ''' Data dictionary version seen at the last successful UpdateDesign_try. Starting at -1
        ''' means the first update calls ResetColors unless the store reports -1.
        ''' </summary>
        Private m_iDataDesignVersion As Integer = -1
#End Region 'Val Data Members


#Region "Pure Data Members"
        ''' <summary>
        ''' Yes allows structural edits: adding, deleting and editing clauses, showing the add and
        ''' binding buttons and the view buttons, and enlarging the bottom margin. No blocks those
        ''' edits with a message.
        ''' </summary>
        Private m_ViewEditMode As EViewEditMode = EViewEditMode.No
        ''' <summary>
        ''' Unique eiid view id copied from the view instance in SetView_try; it stays -1 until a
        ''' view has been set.
        ''' </summary>
        Private m_idView As Integer = -1
        ''' <summary>
        ''' Index from a paragraph's p_idPropDef, as a string key, to the paragraph.
        ''' Event_ParaListChanged rebuilds it and ClearParagraphs empties it. Paragraphs with id 0
        ''' are not indexed, and the keyed Add raises an error if two paragraphs share a non-zero
        ''' id.
        ''' </summary>
        Private m_zPropParasById As Collection = New Collection
        ''' <summary>
        ''' Pending CExpectedParagraph records that say where a clause should be placed when it
        ''' appears. They are registered before edits or renames and read by
        ''' EnsureAllHostDataFieldsAreRepresentedAsClauses_try.
        ''' </summary>
        Private m_zExpectedParagraphs As Collection = New Collection
        ''' <summary>
        ''' Ids of the host properties the user chose to bind, stored as strings with the same
        ''' string as key. ShouldPdBeVisible reads it, so an empty set shows no bound data fields at
        ''' all.
        ''' </summary>
        Private m_zBoundPids As Collection = New Collection
        ''' <summary>
        ''' Element type whose properties the page shows. Validity, binding candidates and new
        ''' default bound clauses all come from it.
        ''' </summary>
        Friend m_etContext As CElementType
        ''' <summary>
        ''' Element the paragraphs currently display. Nothing means no host, which p_IsFlagSet
        ''' reports as unoccupied and GetPropertyValue_try reports as GeneralFailure for host ids.
        ''' </summary>
        Friend m_eiidHost As CEIID
        Friend m_Env As calc.IEnv
        Private m_sheetParent As WSheet
        Private m_cmdmanager As UI_Commands.CCmdManager
        Private m_btnViewProperties As CFlatButton
        Private m_btnDeleteView As CFlatButton
        Private m_btnSaveView As CFlatButton
        ''' <summary>
        ''' Help panel currently requested. Its default None matches the starting state, so an
        ''' initial request for None does nothing.
        ''' </summary>
        Private m_FCH As EFCH
#End Region 'Pure Data Members


#Region "Properties"

        ''' <summary>
        ''' View id recorded by SetView_try, or -1 if no view has been set.
        ''' </summary>
        ReadOnly Property p_idView() As Integer
            Get
                Return Me.m_idView
            End Get
        End Property

#End Region 'Properties


#Region "Pure Functions"

#Region "Front And Center Help"

        ''' <summary>
        ''' Help panels the page can put front and center: none, a prompt to add paragraphs, a
        ''' prompt to bind, or a prompt to switch to edit mode.
        ''' </summary>
        Friend Enum EFCH
            None

            AddParas
            Bind
            GotoEditMode
        End Enum

        ''' <summary>
        ''' Shows or removes a help panel only when the request differs from the current one. In
        ''' tutorial mode the non-None panels are not created, but m_FCH still records the request.
        ''' A later identical request is therefore ignored even after tutorial mode ends, until a
        ''' different value is requested.
        ''' </summary>
        Public Sub SetFrontAndCenterHelp(ByVal FCH As EFCH)
            If m_FCH <> FCH Then
                Select Case FCH
                    Case EFCH.None : Me.SetFrontAndCenter(Nothing)
                    Case EFCH.AddParas : If Not m_store.p_bTutorialMode Then Me.SetFrontAndCenter(New WContextHlpPnl_Page_AddParas)
                    Case EFCH.Bind : If Not m_store.p_bTutorialMode Then Me.SetFrontAndCenter(New WContextHlpPnl_Page_Bind)
                    Case EFCH.GotoEditMode : If Not m_store.p_bTutorialMode Then Me.SetFrontAndCenter(New WContextHlpPnl_Page_GotoEditMode)

                End Select
                m_FCH = FCH
            End If
        End Sub

        ''' <summary>
        ''' Chooses the help panel from page state. For example, no paragraphs in edit mode gives
        ''' AddParas, and no paragraphs outside edit mode gives GotoEditMode. Paragraphs with an
        ''' empty or missing host outside edit mode give Bind, and everything else gives None.
        ''' </summary>
        Public Overloads Sub ReviewFrontAndCenterHelp()
            Dim FCH As EFCH
            FCH = EFCH.None
            If p_zParas.Count = 0 Then
                If m_ViewEditMode = EViewEditMode.Yes Then
                    FCH = EFCH.AddParas
                Else
                    FCH = EFCH.GotoEditMode
                End If
            Else
                ' Both operands of And are evaluated, so IsEiidEmptyOrNothing runs even in edit
                ' mode.
                If IsEiidEmptyOrNothing(Me.p_eiidHost) And m_ViewEditMode = EViewEditMode.No Then
                    FCH = EFCH.Bind
                End If
            End If

            Me.SetFrontAndCenterHelp(FCH)
        End Sub

#End Region 'Front And Center Help

#Region "Events To Parent"

#Region "OnSuggestCmdEnablingReview"
        ''' <summary>
        ''' Overridable so derived pages can add work before or instead of raising the event.
        ''' </summary>
        Public Overridable Sub OnSuggestCmdEnablingReview()
            RaiseEvent Event_SuggestCmdEnablingReview(Me, New EventArgs())
        End Sub

#End Region 'OnSuggestCmdEnablingReview

        ''' <summary>
        ''' Does nothing unless focus can be moved onto the page. The feature flag is recorded and
        ''' existing selections are cleared before the dialog-driven add, so the new paragraph can
        ''' become the only selection afterwards.
        ''' </summary>
        Public Sub Event_AddParagraphRequested()
            If FocusOn(Me) Then
                SetFeedBackFlag(FBrabeVikFeatureFlags.AddAnyParagraph)
                ClearSelections()
                Me.AddNewParagraph_val()
            End If
        End Sub

        ''' <summary>
        ''' Opens the binding manager on the current bound ids. On OK the dialog's bound set fully
        ''' replaces m_zBoundPids, with each property id used as both item and key. Without a
        ''' context element type the request is ignored.
        ''' </summary>
        Public Sub Event_ManageBindingRequested()
            Dim WgdBind As WGenericDlg_BindManager
            Dim cbind As CBindable
            Dim sIdString As String

            If m_etContext IsNot Nothing Then
                WgdBind = New WGenericDlg_BindManager(m_store, m_etContext, m_zBoundPids, EPurpopse.Page)
                If WgdBind.GetResult(Me.FindForm) = EGenericDlgResult.OK Then
                    ' Marks the view as changed before the bound set is rebuilt, so the new
                    ' bindings are part of what gets saved.
                    OnSavableViewChange()
                    m_zBoundPids = New Collection
                    For Each cbind In WgdBind.p_zBound
                        sIdString = cbind.m_PropDef.p_id.ToString
                        m_zBoundPids.Add(sIdString, sIdString)
                    Next cbind
                    'We assume that we are not affecting view at hand, add a commit point to block undo.
                    Me.p_db.AdvanceIdCycle()
                    ' Asks the store for a refresh; from here on, ShouldPdBeVisible judges
                    ' paragraphs against the new bound set.
                    m_store.OnUpdate_Val(ERecalculateInstruction.Refresh, Nothing)
                End If
            End If
        End Sub
#End Region 'Events To Parent

#Region "Override Functions"

#Region "Reformat"

        ''' <summary>
        ''' Shows the add and manage-binding buttons only in edit mode. The null checks let this run
        ''' when either button has not been assigned.
        ''' </summary>
        Public Sub ReviewButtons()
            Dim bVisible As Boolean
            bVisible = Me.m_ViewEditMode = EViewEditMode.Yes
            If Not Me.c_btnAddParagraph Is Nothing Then Me.c_btnAddParagraph.Visible = bVisible
            If Not Me.c_btnManageBindings Is Nothing Then Me.c_btnManageBindings.Visible = bVisible
        End Sub

        ''' <summary>
        ''' Pushes the mode to every paragraph even when the page's own mode does not change.
        ''' Buttons and help are reviewed only on an actual change.
        ''' </summary>
        Public Sub SetViewEditMode(ByVal vem As EViewEditMode)
            Dim paraclause As CPara_Clause

            For Each paraclause In Me.p_zParas
                paraclause.SetViewEditMode(vem)
            Next paraclause

            If m_ViewEditMode <> vem Then
                m_ViewEditMode = vem
                Me.ReviewButtons()
                Me.ReviewFrontAndCenterHelp()
            End If

        End Sub

#End Region 'Reformat

        ''' <summary>
        ''' Asks every paragraph to depopulate itself. The paragraph list and the id index are left
        ''' as they are.
        ''' </summary>
        Public Overloads Sub Depopulate()
            Dim para As CPara_Clause

            For Each para In Me.p_zParas
                para.Depopulate()
            Next para
        End Sub

        ''' <summary>
        ''' Element behind the host eiid, or Nothing when there is no host.
        ''' </summary>
        ReadOnly Property p_eHost() As CElement
            Get
                If Not Me.m_eiidHost Is Nothing Then
                    Return Me.m_eiidHost.p_e
                Else : Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' The page acts as its own ghost object, so calc code that asks for the ghost gets this
        ''' instance.
        ''' </summary>
        Friend Shadows ReadOnly Property p_objGhost() As IObj Implements calc.IObj.p_objGhost
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Same for the object definition: the ghost definition is this page.
        ''' </summary>
        Friend Shadows ReadOnly Property p_odGhost() As IObjDef Implements calc.IObjDef.p_odGhost
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Wraps the command manager's check state under a "cmds" node for test scripts. It needs
        ''' m_cmdmanager, which is set by Event_CmdManagerReposatoryChanged.
        ''' </summary>
        Friend Function MakeCmdCheckState() As TestScript.CCheckState
            Dim css As TestScript.CCheckState

            css = New TestScript.CCheckState("cmds", Nothing)
            css.AddSubState(Me.m_cmdmanager.MakeCheckState, 0)
            Return css

        End Function

        ''' <summary>
        ''' Tests the requested flags bit by bit and returns True as soon as one condition holds.
        ''' For example, Invallid Or Unoccupied on a valid page with no host returns True through
        ''' the Unoccupied branch, because a missing host counts as unoccupied.
        ''' </summary>
        Public Function p_IsFlagSet(ByVal ObjFlags As calc.EObjFlags) As Boolean Implements calc.IObj.p_IsFlagSet
            If (ObjFlags And calc.EObjFlags.Invallid) <> 0 Then
                If Not p_bIsvallid() Then Return True
            End If
            If (ObjFlags And calc.EObjFlags.Unoccupied) <> 0 Then
                If Me.m_eiidHost IsNot Nothing Then
                    If Not Me.m_eiidHost.p_bIsOccupied Then Return True
                Else
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Sheet passed to the constructor. AddNewParagraph_val hands it to the new-item dialog.
        ''' </summary>
        ReadOnly Property p_sheetParent() As WSheet
            Get
                Return Me.m_sheetParent
            End Get
        End Property

        ''' <summary>
        ''' Selects the first paragraph whose hard-bound child is the same CFieldDef instance
        ''' (reference comparison). Nothing changes if the argument is Nothing or no paragraph
        ''' matches.
        ''' </summary>
        Friend Sub SelectBoundClause(ByVal fdSelected As CFieldDef)
            Dim paraclause As CPara_Clause

            If Not fdSelected Is Nothing Then
                For Each paraclause In p_zParas
                    If paraclause.p_fdHardBoundChild Is fdSelected Then
                        Me.c_paras.SelectSinglePara(paraclause)
                        Exit For
                    End If
                Next paraclause
            End If

        End Sub

        ''' <summary>
        ''' Skipped when the paragraph panel does not exist yet.
        ''' </summary>
        Public Sub SelectSinglePara(ByVal pc As CPara)
            If c_paras IsNot Nothing Then
                c_paras.SelectSinglePara(pc)
            End If 'If Not c_paras Is Nothing Then
        End Sub

        ''' <summary>
        ''' Rebuilds the id index from scratch after any change to the paragraph list, so removed or
        ''' renumbered paragraphs cannot stay reachable. Help is reviewed because the count may have
        ''' crossed zero.
        ''' </summary>
        Friend Overrides Sub Event_ParaListChanged()
            Dim paraclause As CPara_Clause
            m_zPropParasById = New Collection
            For Each paraclause In p_zParas
                If paraclause.p_idPropDef <> 0 Then
                    m_zPropParasById.Add(paraclause, paraclause.p_idPropDef.ToString)
                End If
            Next paraclause
            Me.ReviewFrontAndCenterHelp()
        End Sub

        ''' <summary>
        ''' Gives each paragraph its tooltip and the standard 16 by 16 calc icon before the base
        ''' class inserts it at the position ParaCondition describes.
        ''' </summary>
        Friend Overrides Function AddParagraph(ByVal p As CPara, Optional ByVal ParaCondition As CParaCondition = Nothing) As CPara
            Me.SetToolTip(p.p_ToolTipDesc, p)
            p.SetIcon(g_imagelistCalc, 0, 16, 16)
            Return MyBase.AddParagraph(p, ParaCondition)
        End Function

        ''' <summary>
        ''' Resets the index before the base clears the list, so GetParaClause no longer finds the
        ''' old paragraphs.
        ''' </summary>
        Friend Overrides Sub ClearParagraphs()
            Me.m_zPropParasById = New Collection
            MyBase.ClearParagraphs()
        End Sub

        ''' <summary>
        ''' When placed inside a CMargined container, the page takes that container's context menu
        ''' so both share one menu.
        ''' </summary>
        Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
            MyBase.OnParentChanged(e)
            If Not Me.Parent Is Nothing AndAlso IsType(Me.Parent, GetType(CMargined)) Then
                p_ContextMenuStrip = CType(Me.Parent, CMargined).p_ContextMenuStrip
            End If

        End Sub

        ''' <summary>
        ''' Clause furniture selection feeds the shared flag; the property setter raises the page
        ''' event only on a change.
        ''' </summary>
        Public Overridable Sub Event_ClauseFurniatureSelected()
            Me.p_bAnyFurniatureSelected = True
        End Sub

        Public Overridable Sub Event_ClauseFurniatureDeSelected()
            Me.p_bAnyFurniatureSelected = False
        End Sub


        ''' <summary>
        ''' Set by clause furniture events and by paragraph panel focus changes. The setter compares
        ''' first, so the selected and deselected events alternate and never repeat.
        ''' </summary>
        Protected Property p_bAnyFurniatureSelected() As Boolean
            Get
                Return m_bAnyFurniatureSelected
            End Get
            Set(ByVal Value As Boolean)
                If Value <> Me.m_bAnyFurniatureSelected Then
                    Me.m_bAnyFurniatureSelected = Value
                    If Me.m_bAnyFurniatureSelected Then Me.OnAnyFurniatureSelected() Else Me.OnAnyFurniatureDeSelected()
                End If
            End Set
        End Property

        ''' <summary>
        ''' When the parent reports a furniture selection, this page's commands are enabled in the
        ''' command manager; without a manager nothing happens.
        ''' </summary>
        Public Overridable Sub Event_ParentAnyFurniatureSelected()
            If Me.m_cmdmanager IsNot Nothing Then
                Me.m_cmdmanager.Enable(Me)
            End If
        End Sub

        ''' <summary>
        ''' Mirror of the above: the page's commands are disabled when the parent's furniture is
        ''' deselected.
        ''' </summary>
        Public Overridable Sub Event_ParentAnyFurniatureDeSelected()
            If Me.m_cmdmanager IsNot Nothing Then
                Me.m_cmdmanager.Dissable(Me)
            End If
        End Sub

#Region "OnAnyFurniatureSelected"
        ''' <summary>
        ''' Overridable hook that raises Event_AnyFurniatureSelected with empty event arguments.
        ''' </summary>
        Public Overridable Sub OnAnyFurniatureSelected()
            RaiseEvent Event_AnyFurniatureSelected(Me, New EventArgs())
        End Sub
#End Region 'OnAnyFurniatureSelected

#Region "OnAnyFurniatureDeSelected"

        Public Overridable Sub OnAnyFurniatureDeSelected()
            RaiseEvent Event_AnyFurniatureDeSelected(Me, New EventArgs())
        End Sub
#End Region 'OnAnyFurniatureDeSelected

        ''' <summary>
        ''' Collects distinct property markers, comparing without case. The lowercase marker is the
        ''' key and the first spelling seen is kept as the item. For example, markers "Cost", "cost"
        ''' and "Tax" with namePropertyIgnore "tax" give one item, "Cost". Passing "" skips only
        ''' empty markers.
        ''' </summary>
        Friend Function MakeListOfUsedMarkers(ByVal namePropertyIgnore As String) As Collection
            Dim para As CPara_Clause
            Dim zMarkers As Collection
            zMarkers = New Collection
            For Each para In Me.p_zParas
                If (para.p_sPropertyMarker.ToLower = namePropertyIgnore.ToLower) = False And Not zMarkers.Contains(para.p_sPropertyMarker.ToLower) Then
                    zMarkers.Add(para.p_sPropertyMarker, para.p_sPropertyMarker.ToLower)
                End If
            Next para
            Return zMarkers

        End Function

#Region "Implement IObjDef"

        ''' <summary>
        ''' Title used by calc for this object. It reads the host's description, so it needs a host.
        ''' </summary>
        ReadOnly Property p_sInstanceTitle() As String Implements calc.IObj.p_sInstanceTitle
            Get
                Return "page : " & m_eiidHost.p_sDescription
            End Get
        End Property

        ''' <summary>
        ''' The page reports itself as read-only to calc.
        ''' </summary>
        Friend Shadows ReadOnly Property p_Flags() As EObjDefFlags Implements calc.IObjDef.p_Flags
            Get
                Return EObjDefFlags.OnlyRead
            End Get
        End Property

        Friend ReadOnly Property p_eiidHost() As CEIID
            Get
                Return Me.m_eiidHost
            End Get
        End Property

        ''' <summary>
        ''' Stores the new host before pushing it to the paragraphs, because SetHostInParagraphs_try
        ''' reads it from each paragraph's side. Help is reviewed whatever the result, since binding
        ''' state may have changed.
        ''' </summary>
        Friend Function SetRoot_try(ByVal eiidRoot As CEIID, ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim eret As ETryOpenResult = ETryOpenResult.OK
            Me.m_eiidHost = eiidRoot
            eret = SetHostInParagraphs_try(ua)
            Me.ReviewFrontAndCenterHelp()
            Return eret
        End Function

        ''' <summary>
        ''' Attaches the current host to every paragraph. GeneralFailure is tolerated, Invallid
        ''' marks the paragraph for removal, and any other non-OK result stops the loop and is
        ''' returned. Removal waits until after the loop so the paragraph list is not changed while
        ''' it is being enumerated. Paragraphs marked before an early stop are still removed.
        ''' </summary>
        Private Function SetHostInParagraphs_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim cntClauses As Integer
            Dim cntHardClauses As Integer
            Dim pc As CPara_Clause
            Dim zClause_Kill As Collection

            Dim eret As ETryOpenResult = ETryOpenResult.OK

            cntClauses = 0
            cntHardClauses = 0

            zClause_Kill = New Collection

            For Each pc In Me.p_zParas
                eret = pc.SetHost_try(ua, Me.m_SetHostMode)
                Select Case eret
                    Case ETryOpenResult.GeneralFailure : eret = ETryOpenResult.OK
                    Case ETryOpenResult.Invallid : zClause_Kill.Add(pc) : eret = ETryOpenResult.OK
                    Case ETryOpenResult.OK ' do nothing
                    Case Else : Exit For
                End Select
            Next pc

            For Each pc In zClause_Kill
                Me.DeletePara(pc, ETearDown.Yes)
            Next

            Return eret
        End Function


        Friend Shadows ReadOnly Property p_env() As IEnv
            Get
                Return Me.m_Env
            End Get
        End Property

        ''' <summary>
        ''' Id k_idObjDef_Page means the page itself. Otherwise each paragraph is asked in order and
        ''' the first non-Nothing answer wins; if none answers, the function returns Nothing.
        ''' </summary>
        Friend Function GetObjDef(ByVal idObjDef As Long) As IObjDef
            Dim pc As CPara_Clause
            If idObjDef = k_idObjDef_Page Then Return Me
            For Each pc In Me.p_zParas
                GetObjDef = pc.GetObjDef(idObjDef)
                If Not GetObjDef Is Nothing Then Exit For
            Next pc
        End Function

        ''' <summary>
        ''' Only the exact string "ParentPage" resolves, to this page; every other name gives
        ''' Nothing.
        ''' </summary>
        Friend Function GetObjDef(ByVal sObjDef As String) As calc.IObjDef
            If sObjDef = "ParentPage" Then Return Me
            Return Nothing
        End Function

        ''' <summary>
        ''' Looks a paragraph up in m_zPropParasById by the id's string form. Unindexed ids,
        ''' including 0, give Nothing.
        ''' </summary>
        Private Function GetParaClause(ByVal idPropDef As Integer) As CPara_Clause
            Dim sPropertyDefId As String
            sPropertyDefId = idPropDef.ToString
            If Me.m_zPropParasById.Contains(sPropertyDefId) Then
                Return CType(Me.m_zPropParasById(sPropertyDefId), CPara_Clause)
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' The page is its own object definition, matching p_id and the Page id used in GetObjDef.
        ''' </summary>
        ReadOnly Property p_ObjDef() As calc.IObjDef Implements calc.IObj.p_ObjDef
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' No parent object, so calc treats the page as the top of its chain.
        ''' </summary>
        ReadOnly Property p_objParent() As calc.IObj
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing has to be opened for the page itself, so this always reports OK.
        ''' </summary>
        Function EnsureOpen_try() As General.ETryOpenResult Implements calc.IObj.EnsureOpen_try
            Return ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Sends a property read to a paragraph if one owns the id, otherwise to the host. Host
        ''' reads are allowed only for ids of 0 or more or container references. For example, -1001
        ''' with a matching paragraph returns that paragraph's value, while 7 with no paragraph goes
        ''' to the host. A negative non-container id with no paragraph, or any host id without a
        ''' host, gives GeneralFailure.
        ''' </summary>
        Function GetPropertyValue_try(ByVal idPropDef As Integer, ByVal ua As calc.CUpdateArgs, ByRef value As Object) As General.ETryOpenResult Implements calc.IObj.GetPropertyValue_try
            Dim pc As CPara_Clause
            Dim eret As ETryOpenResult = ETryOpenResult.OK

            pc = GetParaClause(idPropDef)
            If pc Is Nothing Then
                ' Or evaluates both sides, so IsPropDefIdAContainerReference runs even for
                ' non-negative ids.
                If (idPropDef >= 0 Or IsPropDefIdAContainerReference(idPropDef)) Then
                    If Not Me.m_eiidHost Is Nothing Then
                        eret = Me.m_eiidHost.GetObjPropertyValue_try_ornot(idPropDef, ua, value)
                    Else : eret = ETryOpenResult.GeneralFailure
                    End If
                Else
                    eret = ETryOpenResult.GeneralFailure
                End If
            Else
                eret = pc.GetPropertyValue_try(value, ua)
            End If

            Return eret

        End Function

        ''' <summary>
        ''' Fixed id of the page object definition; GetObjDef compares against the same constant.
        ''' </summary>
        ReadOnly Property p_id() As Long Implements calc.IObjDef.p_id
            Get
                Return k_idObjDef_Page
            End Get
        End Property

        ''' <summary>
        ''' Resolves a property definition by id only among view paragraphs, through the id index.
        ''' The paragraph itself serves as the IPropDef, and host fields are not searched here.
        ''' </summary>
        Private ReadOnly Property IObjDef_GetPropertyDefById(ByVal idPropDef As Integer) As calc.IPropDef Implements calc.IObjDef.p_Prop
            Get
                Dim PropDef As IPropDef = Nothing
                Dim ppc As CPara_Clause

                ' Some paragraphs have no prop defs. Search them simularly to the data dictionary.
                If PropDef Is Nothing Then
                    ppc = GetParaClause(idPropDef)
                    If Not ppc Is Nothing Then
                        PropDef = ppc
                    Else : Return Nothing
                    End If
                End If

                Return PropDef
            End Get
        End Property


        ''' <summary>
        ''' Name the page gives calc for its object definition.
        ''' </summary>
        Public Shadows ReadOnly Property p_sName() As String Implements calc.IObjDef.p_sName
            Get
                Return "View"
            End Get
        End Property

        ''' <summary>
        ''' Finds a property definition by name, without regard to case, among the paragraphs in
        ''' display order. A paragraph whose name matches but has no representation does not end the
        ''' search.
        ''' </summary>
        Private ReadOnly Property IObjDef_GetPropertyDefByName(ByVal sName As String) As calc.IPropDef Implements calc.IObjDef.p_Prop
            Get
                Dim PropDef As IPropDef
                Dim pc As CPara_Clause

                If PropDef Is Nothing Then
                    For Each pc In Me.p_zParas
                        If pc.p_sPropertyName.ToLower = sName.ToLower Then
                            PropDef = pc.p_PropDefRepresemtation
                            If Not PropDef Is Nothing Then Exit For
                        End If
                    Next pc
                End If

                Return PropDef
            End Get
        End Property

#End Region 'Implement IObjDef


#Region "Implement IPropDefContainer"

        ''' <summary>
        ''' The first paragraph hard-bound to this exact property definition decides the answer. If
        ''' no paragraph is bound to it, the property is not shown as a table.
        ''' </summary>
        Function IsBoundPropertyShowableAsTable(ByVal pd As calc.IPropDef) As Boolean
            Dim pc As CPara_Clause

            For Each pc In Me.p_zParas
                If pc.p_pdHardBoundChild IsNot pd Then Continue For
                Return pc.p_bIsShowableAsTableFromBinding
            Next pc

            Return False

        End Function

        ''' <summary>
        ''' Builds a new unkeyed collection on each read, in paragraph order. Paragraphs without a
        ''' property definition representation are left out, so the count can be lower than the
        ''' paragraph count.
        ''' </summary>
        Public ReadOnly Property p_zPropDefs() As Collection Implements calc.IObjDef.p_zPropDefs
            Get
                Dim zProps As Collection
                Dim pc As CPara_Clause
                Dim pd As calc.IPropDef

                zProps = New Collection
                For Each pc In Me.p_zParas
                    pd = pc.p_PropDefRepresemtation
                    If Not pd Is Nothing Then
                        zProps.Add(pd)
                    End If
                Next pc

                Return zProps
            End Get
        End Property

#End Region 'Implement IPropDefContainer

#End Region 'Override Functions

#Region "Sub Functions"

        ''' <summary>
        ''' Fills in a toolbar button's image, tooltip and tag and then appends it, so the button is
        ''' complete when it is added.
        ''' </summary>
        Public Sub SetToolBarButton(ByVal tb As ToolBar, ByVal btn As ToolBarButton, ByVal ImgInd As Integer, ByVal sTT As String, ByVal tag As Object)
            btn.ImageIndex = ImgInd
            btn.ToolTipText = sTT
            btn.Tag = tag
            tb.Buttons.Add(btn)
        End Sub

#End Region 'Sub Functions

#Region "Event Handlers"

        ''' <summary>
        ''' Takes the command manager registered under "PageParasElement". DoCommand_Val routes
        ''' commands by the same id.
        ''' </summary>
        Protected Overrides Sub Event_CmdManagerReposatoryChanged()
            Me.m_cmdmanager = m_CmdManager_Reposatory.GetCmdManager("PageParasElement")
        End Sub

        ''' <summary>
        ''' Help is reviewed after the base open, because opening can change the paragraph count and
        ''' host state that the review reads.
        ''' </summary>
        Public Overrides Function Event_Try_Opening() As General.ETryOpenResult
            Dim eret As ETryOpenResult = MyBase.Event_Try_Opening
            ReviewFrontAndCenterHelp()
            Return eret
        End Function

        Friend Overrides Sub Event_ParagraphGotFocus(ByVal pFocused As CPara)
            MyBase.Event_ParagraphGotFocus(pFocused)
        End Sub

        Friend Overrides Sub Event_ParagraphLostFocus(ByVal pFocused As CPara)
            MyBase.Event_ParagraphLostFocus(pFocused)
        End Sub

        ''' <summary>
        ''' Leaves the closing decision entirely to the base class.
        ''' </summary>
        Public Overrides Function Event_Closing(ByVal ReasonForClosure As UI_General.EReasonForClosure) As Boolean
            Return MyBase.Event_Closing(ReasonForClosure)
        End Function

        ''' <summary>
        ''' Rebuilds the paragraphs from a saved view. Update and format suspension are taken first,
        ''' so the rebuild is formatted once at the end rather than once per paragraph. The view's
        ''' layout and counters are restored before any paragraph is made, and the host is attached
        ''' only once all paragraphs exist.
        ''' </summary>
        Friend Function SetView_try(ByVal vi As CView_Instance, ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim cSuspendersFormat As Integer
            Dim viewitem As CViewItem_Clause
            Dim para As CPara_Clause
            Dim iSuspendsUpdate As Integer
            Dim eresume As EResumeAtZeroPolicy

            Dim eret As ETryOpenResult = ETryOpenResult.OK

            Me.m_idView = vi.m_idUniqueEiidView

            ' The update suspension is resumed with Never at the end, so rebuilding does not
            ' itself start an update cycle.
            iSuspendsUpdate = Me.m_suspenderUpdate.Suspend()
            cSuspendersFormat = Me.SuspendFormat()

            ' Clearing also resets the id index, so paragraphs from a previous view cannot answer
            ' lookups.
            Me.ClearParagraphs()

            Me.p_dblSplitHintCol = vi.p_dblSplitHintCol
            Me.p_dblSplitNameCol = vi.p_dblSplitNameCol
            ' Restoring the lowest used id before building means any ids allocated later continue
            ' below those already saved in the view.
            Me.m_idPropDef_LowestUsed = vi.p_idPropDef_LowestUsed
            ' Creation stamps continue from the saved counter, so paragraphs added later get
            ' stamps not used by the loaded ones.
            Me.c_paras.p_iNextCreationStamp = vi.m_iNextCreationStamp

            For Each viewitem In vi.p_zViewItems
                ' View items that cannot make a paragraph give Nothing and are dropped, so they
                ' also disappear from the next MakeInstanceView.
                para = viewitem.MakeParagrph(Me, Me.p_env, Me, Me.p_DisplayStyle)
                If Not para Is Nothing Then
                    para.SetContextPageParent(Me)
                    Me.AddParagraph(para)
                End If
            Next viewitem

            ' The users view properties should override the default we are using here.
            Me.m_SetHostMode = vi.p_SetHostMode

            If eret = ETryOpenResult.GeneralFailure Then eret = ETryOpenResult.OK

            ' With no host yet, paragraphs stay unbound until SetRoot_try provides one.
            If eret = ETryOpenResult.OK And Not Me.m_eiidHost Is Nothing Then
                eret = SetHostInParagraphs_try(ua)
            End If

            ' Formatting resumes unconditionally after success, but is not forced when attaching
            ' the host failed.
            eresume = EResumeAtZeroPolicy.Allways
            If eret <> ETryOpenResult.OK Then eresume = EResumeAtZeroPolicy.Never


            Dim strBoundPids As String
            Me.m_zBoundPids = New Collection
            ' The bound ids are copied into a fresh collection, so later edits on the page do not
            ' alter the view instance's set. A duplicate id in the saved set raises an error from
            ' the keyed Add.
            For Each strBoundPids In vi.m_zBoundPids
                m_zBoundPids.Add(strBoundPids, strBoundPids)
            Next strBoundPids

            Me.ResumeFormat(cSuspendersFormat, eresume)

            Me.m_suspenderUpdate.Resumme(iSuspendsUpdate, EResumeAtZeroPolicy.Never)


            ' This will also be called from the suspended resume of SetHostInParagraphs_try
            Me.ReviewFrontAndCenterHelp()

            Return eret

        End Function

        ''' <summary>
        ''' Decrements before returning, so the first id after the initial -1000 is -1001, then
        ''' -1002. View ids therefore stay negative, apart from the host ids of 0 or more that
        ''' GetPropertyValue_try sends to the host.
        ''' </summary>
        Private Function GetNextPropertyDefId() As Integer
            m_idPropDef_LowestUsed -= 1
            Return m_idPropDef_LowestUsed
        End Function

        ''' <summary>
        ''' An invalid context type makes the page invalid. Without a context type, validity is left
        ''' to the base class.
        ''' </summary>
        Public Overrides Function p_bIsvallid() As Boolean
            If Not m_etContext Is Nothing Then
                If Not m_etContext.p_bIsVallid Then Return False
            End If
            Return MyBase.p_bIsvallid
        End Function

        Friend Sub Cmd_MakeNewClause_Sublist()
        End Sub

        ''' <summary>
        ''' Gives the clause the page's edit mode before insertion. Index -2 in the condition means
        ''' "at the cursor": it becomes the selected paragraph's index, or -1 when nothing is
        ''' selected. For example, with the fourth paragraph selected the index becomes whatever
        ''' GetIndex reports for it. A missing condition is treated as -2.
        ''' </summary>
        Friend Sub InsertNewParaClauseAt(ByVal pc As CPara_Clause, Optional ByVal ParaCondition As CParaCondition = Nothing)
            Dim cSuspendFormat As Integer
            pc.SetViewEditMode(m_ViewEditMode)
            If ParaCondition Is Nothing Then
                ParaCondition = New CParaCondition(-2)
            End If
            If ParaCondition.m_index = -2 Then
                Dim pCursor As CPara = Me.p_SelectedPara
                If Not pCursor Is Nothing Then
                    ParaCondition.m_index = pCursor.GetIndex
                Else
                    ParaCondition.m_index = -1
                End If

            End If
            ' Format is suspended around the insert, so adding and reflowing happen as one layout
            ' pass.
            cSuspendFormat = Me.SuspendFormat

            Me.AddParagraph(pc, ParaCondition)

            Me.ResumeFormat(cSuspendFormat, EResumeAtZeroPolicy.Allways)

            ' Command state is refreshed and the clause scrolled into view only when both page and
            ' clause are valid after insertion.
            If Me.p_bIsvallid And pc.p_bIsVallid Then
                pc.OnCmdManagementChanged()
                Me.c_paras.EnsureParaIsShowing(pc)
            End If

        End Sub

        ''' <summary>
        ''' Needs focus on the page. Only minimized paragraphs are changed, and each change marks
        ''' the view as changed. Scroll settings and reformatting happen after format resumes, so
        ''' they see the new heights.
        ''' </summary>
        Private Sub Cmd_MaximizeAllParas()
            Dim cSuspend As Integer
            Dim p As CPara
            If FocusOn(Me) Then
                cSuspend = Me.SuspendFormat()
                For Each p In p_zParas
                    If p.p_MinimizedState = EMinimizedState.Minimized Then
                        p.p_MinimizedState = EMinimizedState.MAximized
                        OnSavableViewChange()
                    End If
                Next p

                Me.ResumeFormat(cSuspend, EResumeAtZeroPolicy.Allways)

                Me.EnsureVScrollSettings()
                Me.ReformatAndUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Works only with exactly one selected paragraph, which is cast to CPara_Clause. It only
        ''' minimizes: a paragraph that is not maximized is left alone, so the command never
        ''' restores one.
        ''' </summary>
        Private Sub Cmd_MinimizePara()
            Dim ce As Collection
            Dim p As CPara_Clause
            Dim cSuspend As Integer
            ce = Me.c_paras.GetSelectedParas
            If ce.Count = 1 Then
                p = CType(ce(1), CPara_Clause)
                If FocusOn(p) Then
                    If p.p_MinimizedState = EMinimizedState.MAximized Then
                        cSuspend = Me.SuspendFormat()
                        p.p_MinimizedState = EMinimizedState.Minimized
                        Me.ResumeFormat(cSuspend, EResumeAtZeroPolicy.Allways)

                        Me.EnsureVScrollSettings()
                        Me.ReformatAndUpdate()
                        OnSavableViewChange()
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Opens the property editor only for a single selection that can take focus.
        ''' </summary>
        Private Sub Cmd_ClausePropertiesEdit()
            Dim ce As Collection
            Dim p As CPara_Clause
            ce = Me.c_paras.GetSelectedParas
            If ce.Count = 1 Then
                p = CType(ce(1), CPara_Clause)
                If FocusOn(p) Then Me.UserEditPropeties_val(p)
            End If 'If ce.Count=1 Then
        End Sub


        ''' <summary>
        ''' Double-clicking a paragraph's name opens the same property editor as the edit command.
        ''' </summary>
        Public Sub Event_ParaNameDoubleClicked(ByVal p As CPara_Clause)
            If FocusOn(p) Then
                Me.UserEditPropeties_val(p)
            End If
        End Sub

        ''' <summary>
        ''' Moves the one selected paragraph up a place only if it can take focus first; focus is
        ''' then put on it again after the move.
        ''' </summary>
        Friend Sub Cmd_MoveSelectedClauseUp()
            Dim ce As Collection
            Dim p As CPara

            ce = Me.c_paras.GetSelectedParas

            If ce.Count = 1 Then
                p = CType(ce(1), CPara)
                If FocusOn(p) Then
                    Me.MoveParaUp(CType(ce(1), CPara))
                    FocusOn(p)
                End If
            End If 'If ce.Count=1 Then


        End Sub

        ''' <summary>
        ''' Same flow as moving up, in the other direction.
        ''' </summary>
        Friend Sub Cmd_MoveSelectedClauseDown()
            Dim ce As Collection
            Dim p As CPara

            ce = Me.c_paras.GetSelectedParas

            If ce.Count = 1 Then
                p = CType(ce(1), CPara)
                If FocusOn(p) Then
                    Me.MoveParaDown(p)
                    FocusOn(p)
                End If
            End If 'If ce.Count=1 Then


        End Sub

        ''' <summary>
        ''' Removes a clause in edit mode only. Hard clauses are refused with a pointer to the
        ''' binding button. Lists and bound or derived clauses with a bound child delete the stored
        ''' property, with a user warning. Soft and calc clause types are removed from the view and
        ''' mark it changed. Unknown types warn and return GeneralFailure. The two refusal messages
        ''' leave the result OK, so a multi-delete continues with the next selection.
        ''' </summary>
        Friend Function DeleteClause_val(ByVal pc As CPara_Clause) As EOpenResult
            Dim eRet As EOpenResult = EOpenResult.OK


            If Me.m_ViewEditMode = EViewEditMode.Yes Then
                If pc.p_bIsHard = False Then
                    Dim bWarn As Boolean = False
                    Select Case pc.p_ParaClauseType
                        Case EParaClause_Type.HardList
                            ' Only the stored property is deleted here; the paragraph itself is
                            ' not removed in this method.
                            eRet = DeleteHardProperty_val(Me.m_store, Me.m_etContext, pc.p_pdHardBoundChild, EDeleteCompTargetType.Yes, EWithUserWarning.Yes)
                        Case EParaClause_Type.Bound, EParaClause_Type.ToughList, EParaClause_Type.DerivedValue
                            If Not pc.p_pdHardBoundChild Is Nothing Then
                                eRet = DeleteHardProperty_val(Me.m_store, Me.m_etContext, pc.p_pdHardBoundChild, EDeleteCompTargetType.Yes, EWithUserWarning.Yes)
                            Else
                                Me.DeletePara(pc, ETearDown.Yes)
                            End If
                        Case EParaClause_Type.SoftList, EParaClause_Type.Calc, EParaClause_Type.Table, EParaClause_Type.Input, EParaClause_Type.Sparse_Calc, EParaClause_Type.Sparse_Edit
                            Me.DeletePara(pc, ETearDown.Yes)
                            OnSavableViewChange()
                        Case Else : bWarn = True
                    End Select
                    If bWarn Then
                        MyMsgBox("Can not delete paragraph'" & pc.p_sPropertyMarker & "'", MsgBoxStyle.OkOnly, "Warning", Nothing)
                        eRet = EOpenResult.GeneralFailure
                    End If
                Else
                    MyMsgBox("Bound view items can be removed and added using the blue 'Manage binding' button at the bottom of the view.", MsgBoxStyle.OkOnly, "Can not edit storage structure in view.", Nothing)
                End If
            Else
                MyMsgBox("Change view mode and try again.", MsgBoxStyle.OkOnly, "Can not edit structure in 'normal' mode.", Nothing)
            End If

            Return eRet

        End Function

        ''' <summary>
        ''' Suspends formatting and global recalculation, so deleting several clauses costs one
        ''' recalculation and one reflow. It stops at the first clause that does not return OK. Both
        ''' suspensions are resumed even when focus could not be moved and nothing was deleted.
        ''' </summary>
        Friend Sub Cmd_DeleteSelectedClauses()
            Dim ce As Collection
            Dim pc As CPara_Clause
            Dim eret As EOpenResult = EOpenResult.OK

            Dim cSuspendFormat As Integer
            Dim cSuspendCmds As Integer

            cSuspendFormat = Me.SuspendFormat
            cSuspendCmds = m_store.SuspendGlobalRecalculation

            If FocusOn(Me.p_paras) Then
                ce = Me.c_paras.GetSelectedParas
                For Each pc In ce
                    If Me.DeleteClause_val(pc) <> EOpenResult.OK Then Exit For
                Next pc
            End If

            m_store.ResumeGlobalRecalculation__val(cSuspendCmds, EGlobalRecalculationResumeAtZeroPolicy.Allways_InLineWithUserPolicy)

            Me.ResumeFormat(cSuspendFormat, EResumeAtZeroPolicy.Allways)
        End Sub

        ' Add callse to a bound element,
        ' submits transactionns to the store,
        ' views will update(from their derived class)
        Friend Function UserEditPropeties_val(ByVal pc As CPara_Clause) As EOpenResult
            ' Outcome of the edit. It is set to GeneralFailure when the page is invalid, and
            ' otherwise carries the result of the dictionary change, the clause replacement or the
            ' property update.
            Dim eret As EOpenResult = EOpenResult.OK
            ' Set by the dictionary calls when they have already told the user about an error, so
            ' a second message is not shown.
            Dim ErrorDisplayedToUser As EErrorDisplayedToUser
            Dim ncParaStartedAt As Integer
            Dim ParaCondition As CParaCondition
            Dim vip As CViewItemProperties
            Dim Wgd As WGenericDlg_EPContainer_ViewItem
            Dim PropertyTypeOld As EPropertyType
            Dim bChanged As Boolean
            Dim idPropDef As Integer

            ErrorDisplayedToUser = EErrorDisplayedToUser.No

            If eret = EOpenResult.OK Then

                If Me.p_bIsvallid Then

                    ncParaStartedAt = pc.GetIndex

                    ' We wish to insert the testlayoutusercontrl just below the properties para.
                    ParaCondition = New CParaCondition(pc)

                    ' A clause with no view item properties is a storage field; those are refused
                    ' with a message pointing to the table, since only view items are edited here.
                    vip = pc.GetVip(Me.m_Env)
                    If Not vip Is Nothing Then
                        If Me.m_ViewEditMode = EViewEditMode.Yes Then
                            PropertyTypeOld = pc.p_PropertyType
                            Wgd = New WGenericDlg_EPContainer_ViewItem(Me.m_store, Me.m_Env, vip, "ClauseEdit", WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Edit)
                            Wgd.SetNameAndHint("Edit properties of view item '" & pc.p_sLabel & "'", "")
                            ' Nothing happens unless the dialog is confirmed, so cancelling leaves
                            ' the clause, the dictionary and the expectations untouched.
                            If Wgd.GetResult(Nothing) = EGenericDlgResult.OK Then
                                OnSavableViewChange()
                                bChanged = False
                                If vip.p_PropertyType = EPropertyType.FieldDef Then
                                    ' The expectation is registered with Manual clearance under
                                    ' the item's new name, so the replacement clause lands where
                                    ' the edited one was. An update's automatic clearing cannot
                                    ' remove it before this method clears it.
                                    RegisterExpectedBoundParagraph(vip.p_sName, 0, ParaCondition, EClearance.Manual)
                                Else
                                    RegisterExpectedViewParagraph(vip.p_sName, ParaCondition, EClearance.Manual)
                                End If
                                ' The data dictionary has to change if the item was a field before
                                ' the edit or becomes one after it.
                                If PropertyTypeOld = EPropertyType.FieldDef Or vip.p_PropertyType = EPropertyType.FieldDef Then
                                    eret = vip.ApplyFieldDefPropertyChangesToDataDictionary_Val(ErrorDisplayedToUser)
                                End If
                                If eret = EOpenResult.OK Then
                                    ' A type change replaces the clause. A non-field clause is
                                    ' deleted but its id is kept, so a non-field replacement
                                    ' reuses it; for example, a calc value clause with id -1003
                                    ' that becomes a spin table is re-created with -1003. When the
                                    ' old item was a field, the id stays 0 and a fresh id is
                                    ' allocated. When the new item is a field, no paragraph is
                                    ' made here.
                                    If PropertyTypeOld <> vip.p_PropertyType Then
                                        idPropDef = 0
                                        If PropertyTypeOld <> EPropertyType.FieldDef Then
                                            idPropDef = pc.p_idPropDef
                                            DeletePara(pc, ETearDown.Yes)
                                            bChanged = True
                                        End If
                                        If vip.p_PropertyType <> EPropertyType.FieldDef Then
                                            eret = Me.AddNewClause_val(vip, ParaCondition, Nothing, idPropDef, ErrorDisplayedToUser)
                                            bChanged = True
                                        End If
                                    Else
                                        eret = pc.UpdateProperties_val(vip)
                                        bChanged = True
                                    End If
                                End If
                                ' The store update runs only when the edit succeeded and something
                                ' actually changed, and it overrides the user's recalculation
                                ' policy.
                                If eret = EOpenResult.OK And bChanged Then
                                    'We assume that we are not affecting view at hand, add a commit point to block undo.
                                    Me.p_db.AdvanceIdCycle()
                                    m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
                                End If
                                ' All expectations, manual ones included, are cleared once the
                                ' dialog was confirmed. They therefore apply only to work done
                                ' before this point, including the store update above.
                                Me.ClearParagraphExpectations(EClearanceType.All)
                            End If
                        Else
                            MyMsgBox("Change the view mode before attempting a structural edit.", MsgBoxStyle.OkOnly, "Can't edit the structure in 'normal' view mode.", Nothing)
                        End If
                    Else
                        MyMsgBox("The properties of storage fields can be edited in the left hand table.", MsgBoxStyle.OkOnly, "Can not edit the properties of storage fields/columns in a view.", Nothing)
                    End If
                Else
                    ' The warning is skipped when an error was already reported to the user, then
                    ' failure is returned.
                    If ErrorDisplayedToUser = EErrorDisplayedToUser.No Then
                        MyMsgBox("The database may have been altered on another machine!", MsgBoxStyle.OkOnly, "Can not edit view item properties.", Nothing)
                    End If
                    eret = EOpenResult.GeneralFailure
                End If
            End If

            Return eret

        End Function

        ''' <summary>
        ''' Serializes the page. Only valid paragraphs that produce a view item are kept, each with
        ''' its creation stamp. Split widths, the next creation stamp, the lowest used id and a
        ''' fresh copy of the bound ids are stored with the view, so SetView_try can restore the
        ''' same state.
        ''' </summary>
        Friend Function MakeInstanceView() As CView_Instance
            Dim para As CPara_Clause
            Dim zViewItems As Collection
            Dim ViewItem As CViewItem_Clause
            Dim iView As CView_Instance
            zViewItems = New Collection

            For Each para In p_zParas
                If para.p_bIsVallid Then
                    ViewItem = para.MakeViewItem
                    If Not ViewItem Is Nothing Then
                        ViewItem.m_iCreationStamp = para.m_iCreationStamp
                        zViewItems.Add(ViewItem)
                    End If
                End If
            Next para
            iView = MakeBlankView(Me.m_store, Me.m_etContext, zViewItems, Me.m_idPropDef_LowestUsed)
            iView.p_dblSplitNameCol = Me.p_dblSplitNameCol
            iView.p_dblSplitHintCol = Me.p_dblSplitHintCol
            iView.m_iNextCreationStamp = Me.c_paras.p_iNextCreationStamp

            Dim strBoundPids As String
            iView.m_zBoundPids = New Collection
            For Each strBoundPids In m_zBoundPids
                iView.m_zBoundPids.Add(strBoundPids, strBoundPids)
            Next strBoundPids

            Return iView
        End Function

        ''' <summary>
        ''' Builds a view instance with an empty item list when none is given. The default lowest id
        ''' matches the page's own starting value.
        ''' </summary>
        Public Shared Function MakeBlankView(ByVal store As CStore, ByVal etContext As CElementType, Optional ByVal zViewItems As Collection = Nothing, Optional ByVal idPropDef_LowestUsed As Integer = -1000) As CView_Instance
            If zViewItems Is Nothing Then zViewItems = New Collection
            Return New CView_Instance(store, etContext, zViewItems, idPropDef_LowestUsed)
        End Function

        ''' <summary>
        ''' Finds the first paragraph whose context value, converted with CInt, equals the field id,
        ''' or Nothing when none does.
        ''' </summary>
        Private Function GetParaFromFieldID(ByVal fid As Integer) As CPara
            Dim para As CPara
            For Each para In Me.p_zParas
                If CInt(para.m_contextVal) = fid Then Return para
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Reference comparison on the hard-bound property definition; the first match is returned.
        ''' </summary>
        Friend Function GetHardBoundClause(ByVal pd As IPropDef) As CPara_Clause
            Dim pc As CPara_Clause
            For Each pc In p_zParas
                If pc.p_pdHardBoundChild Is pd Then
                    Return pc
                End If
            Next pc
            Return Nothing

        End Function


        ''' <summary>
        ''' Compares names without regard to case and skips paraIgnore. The renaming loop uses this
        ''' to test a candidate name against every other paragraph.
        ''' </summary>
        Friend Function GetParaFromPropertyName(ByVal sPropertyName As String, Optional ByVal paraIgnore As CPara = Nothing) As CPara_Clause
            Dim para As CPara_Clause
            For Each para In Me.p_zParas
                If para.p_sPropertyName.ToLower = sPropertyName.ToLower And para IsNot paraIgnore Then
                    Return para
                End If
            Next
            Return Nothing

        End Function

        ''' <summary>
        ''' Markers are looked up as labels, so this is a plain delegation to GetParaFromLabel.
        ''' </summary>
        Friend Function GetParaFromPropertyMarker(ByVal sPropertyMarker As String, Optional ByVal paraIgnore As CPara = Nothing) As CPara
            Return Me.GetParaFromLabel(sPropertyMarker, paraIgnore)
        End Function

        ''' <summary>
        ''' Runs only with a non-empty host whose element type is available. Hard clauses copy their
        ''' marker from the bound property definition. Other valid clauses keep extending their
        ''' marker with a number while the derived name clashes with another paragraph or with a
        ''' property of the host type. The loop ends only when both tests pass.
        ''' </summary>
        Friend Sub EnsureParasAreAppropriatelyNamed()
            Dim pd As calc.IObjDef
            Dim Para As CPara_Clause
            Dim pdHard As IPropDef
            Dim sName As String
            Dim sMarker As String
            Dim sPreferedName As String
            Dim sPreferedMarker As String
            Dim cTrailingInt As Integer

            If Not IsEiidEmptyOrNothing(Me.p_eiidHost) Then
                pd = Me.p_eiidHost.p_et
                If Not pd Is Nothing Then
                    For Each Para In Me.p_zParas
                        If Para.p_bIsVallid Then
                            If Para.p_bIsHard = False Then
                                sPreferedName = Para.p_sPropertyName
                                sName = Para.p_sPropertyName
                                sPreferedMarker = Para.p_sPropertyMarker
                                sMarker = Para.p_sPropertyMarker
                                ' Or evaluates both tests on every pass; pd(sPreferedName) is the
                                ' host type's property lookup by name.
                                While Not Me.GetParaFromPropertyName(sPreferedName, Para) Is Nothing Or pd(sPreferedName) IsNot Nothing
                                    cTrailingInt = CField.SplitTrailingPositiveInt(sPreferedMarker)
                                    ' The number is one more than the trailing integer reported by
                                    ' CField.SplitTrailingPositiveInt, and the name is then
                                    ' derived from the new marker.
                                    sPreferedMarker &= (cTrailingInt + 1).ToString
                                    sMarker = sPreferedMarker
                                    sPreferedName = MarkerToName(sMarker)
                                End While
                                Para.p_sPropertyMarker = sMarker
                            Else
                                pdHard = Para.p_pdHardBoundChild
                                If Not pdHard Is Nothing Then
                                    Para.p_sPropertyMarker = pdHard.p_sMarker
                                Else : gStop()
                                End If
                            End If 'If Para.p_bIsHard=False Then
                        End If
                    Next Para
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same reference-comparison lookup as GetHardBoundClause; GetHardBoundPara below returns
        ''' its result as an IPropDef.
        ''' </summary>
        Friend Function GetHardBoundParaClause(ByVal pd As IPropDef) As CPara_Clause
            Dim pc As CPara_Clause
            For Each pc In p_zParas
                If pc.p_pdHardBoundChild Is pd Then
                    Return pc
                End If
            Next pc
            Return Nothing

        End Function

        Friend Function GetHardBoundPara(ByVal pd As IPropDef) As IPropDef
            Return Me.GetHardBoundParaClause(pd)
        End Function


#Region "Wasp Expectations"

#Region "Sub Functions"


        ''' <summary>
        ''' Manual expectations survive the AutomaticOnly clearing done at the end of
        ''' UpdateDesign_try and are removed only by an All clearing.
        ''' </summary>
        Friend Enum EClearance
            Manual
            Automatic
        End Enum

        Friend Enum EClearanceType
            All
            AutomaticOnly
        End Enum


        ''' <summary>
        ''' One expectation: the paragraph to look for, by name or by id, and the placement
        ''' condition to use when it appears. An expected id of 0 means matching is by name.
        ''' </summary>
        Private Class CExpectedParagraph
            Public m_ExpectaionType As EExpectaionType = EExpectaionType.Bound
            Public m_sFieldNameExpected As String = Nothing
            Public m_pidExpected As Integer = 0
            Public m_ParaCondition As New CParaCondition
            Public m_Clearance As EClearance = EClearance.Automatic

            Public Sub New(ByVal ExpectaionType As EExpectaionType, ByVal sFieldNameExpected As String, ByVal pidExpected As Integer, ByVal ParaCondition As CParaCondition, ByVal Clearance As EClearance)
                m_ExpectaionType = ExpectaionType
                m_sFieldNameExpected = sFieldNameExpected
                m_pidExpected = pidExpected
                m_ParaCondition = ParaCondition
                m_Clearance = Clearance
            End Sub
        End Class


#End Region ' Sub Functions


        ''' <summary>
        ''' All drops every expectation. AutomaticOnly rebuilds the list with just the Manual ones,
        ''' in their original order.
        ''' </summary>
        Public Sub ClearParagraphExpectations(ByVal ClearanceType As EClearanceType)
            Dim pce As CExpectedParagraph
            Dim zExpectations As Collection

            If ClearanceType = EClearanceType.All Then
                m_zExpectedParagraphs = New Collection
            Else
                zExpectations = New Collection
                For Each pce In m_zExpectedParagraphs
                    If pce.m_Clearance <> EClearance.Automatic Then
                        zExpectations.Add(pce)
                    End If
                Next pce
                m_zExpectedParagraphs = zExpectations
            End If
        End Sub

        ''' <summary>
        ''' The id passed here is the field id to expect; 0 makes GetParaExpectation match by field
        ''' name instead.
        ''' </summary>
        Friend Sub RegisterExpectedBoundParagraph(ByVal sFieldNameExpected As String, ByVal fidExpected As Integer, ByVal pc As CParaCondition, Optional ByVal Clearance As EClearance = EClearance.Automatic)
            m_zExpectedParagraphs.Add(New CExpectedParagraph(EExpectaionType.Bound, sFieldNameExpected, fidExpected, pc, Clearance))
        End Sub

        ''' <summary>
        ''' Expects a view paragraph by its id; the empty name means matching is by id.
        ''' </summary>
        Friend Sub RegisterExpectedViewParagraph(ByVal pidExpected As Integer, ByVal pc As CParaCondition, Optional ByVal Clearance As EClearance = EClearance.Automatic)
            m_zExpectedParagraphs.Add(New CExpectedParagraph(EExpectaionType.View, "", pidExpected, pc, Clearance))
        End Sub

        ''' <summary>
        ''' Expects a view paragraph by name; id 0 means matching is by that name.
        ''' </summary>
        Friend Sub RegisterExpectedViewParagraph(ByVal sExpected As String, ByVal pc As CParaCondition, Optional ByVal Clearance As EClearance = EClearance.Automatic)
            m_zExpectedParagraphs.Add(New CExpectedParagraph(EExpectaionType.View, sExpected, 0, pc, Clearance))
        End Sub


        ''' <summary>
        ''' Returns the first registered expectation that matches, in registration order. A non-zero
        ''' expected id must equal pid, while an expected id of 0 compares names instead. For
        ''' example, an expectation ("Price", 0) matches a bound lookup for "Price" whatever its id.
        ''' The stored expectation type is not compared; the requested type only affects which
        ''' fields are examined.
        ''' </summary>
        Private Function GetParaExpectation(ByVal ExpectaionType As EExpectaionType, ByVal sName As String, ByVal pid As Integer) As CExpectedParagraph
            Dim pce As CExpectedParagraph
            For Each pce In m_zExpectedParagraphs
                If ExpectaionType = EExpectaionType.Bound Then
                    If pce.m_pidExpected = 0 Then
                        If pce.m_sFieldNameExpected = sName Then Return pce
                    Else
                        If pce.m_pidExpected = pid Then Return pce
                    End If
                Else
                    If pce.m_pidExpected <> 0 Then
                        If pce.m_pidExpected = pid Then Return pce
                    Else
                        If pce.m_sFieldNameExpected = sName Then Return pce
                    End If
                End If
            Next
            Return Nothing

        End Function

        ''' <summary>
        ''' Bound clauses are matched by their field's name and id, and other clauses by their own
        ''' id with an empty name.
        ''' </summary>
        Private Function GetParaExpectaion(ByVal pc As CPara_Clause) As CExpectedParagraph
            Dim pd As IPropDef

            pd = pc.p_pdHardBoundChild
            If Not pd Is Nothing Then
                Return GetParaExpectation(EExpectaionType.Bound, pd.p_sName, pd.p_id)
            Else
                Return GetParaExpectation(EExpectaionType.View, "", pc.p_id)
            End If
        End Function

        ''' <summary>
        ''' A property is shown only if the bound set is not empty, the property is not flagged
        ''' Hidden and its id is in the set. With an empty set nothing is shown, and the set is not
        ''' checked at all.
        ''' </summary>
        Private Function ShouldPdBeVisible(ByVal pd As IPropDef) As Boolean
            Return Me.m_zBoundPids.Count > 0 AndAlso ((pd.p_Flags And EPropDefFlags.Hidden) = 0 And Me.IsPropDefBound(pd))
        End Function

        ''' <summary>
        ''' Checks membership by the id's string form, which is how the bound set is keyed.
        ''' </summary>
        Friend Function IsPropDefBound(ByVal pd As calc.IPropDef) As Boolean
            Return Me.m_zBoundPids.Contains(pd.p_id.ToString)
        End Function

        ''' <summary>
        ''' Adds a default bound clause for each visible host property that has none. An invalid
        ''' page returns Invallid without changes. Clauses whose host binding is Invallid or
        ''' GeneralFailure are still kept. Any other result tears the new clause down and stops. New
        ''' clauses are added only when every step succeeded. Changed is only ever set to Yes here,
        ''' so the caller must reset it.
        ''' </summary>
        Friend Function EnsureAllHostDataFieldsAreRepresentedAsClauses_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
            Dim iForst As Integer
            Dim cSuspend As Integer
            Dim pc As CPara_Clause
            Dim pdHost As IPropDef
            Dim zParagraphs As Collection
            Dim zNew As Collection
            Dim iViewOrder As Integer
            Dim POE As CParaCondition
            Dim pce As CExpectedParagraph
            Dim para As CPara
            Dim eret As ETryOpenResult = ETryOpenResult.OK

            If Not Me.p_bIsvallid Then eret = ETryOpenResult.Invallid

            If eret = ETryOpenResult.OK Then
                cSuspend = Me.SuspendFormat()
                iForst = -1

                ' Properties come from the context type in its data-and-calc id order, which is
                ' also the order in which new clauses are appended.
                zParagraphs = Me.m_etContext.p_zPropDefs_Data_Calc_id
                zNew = New Collection
                For Each pdHost In zParagraphs
                    If Me.ShouldPdBeVisible(pdHost) Then
                        If Me.GetHardBoundPara(pdHost) Is Nothing Then
                            pc = CreateNewDefualtBoundClause(Me.m_etContext, pdHost)
                            If Not pc Is Nothing Then
                                pc.SetParrent(Me)
                                eret = pc.SetHost_try(ua, ESetHostMode.WithholdSlowElements)
                                pc.SetViewEditMode(Me.m_ViewEditMode)
                                Select Case eret
                                    Case ETryOpenResult.Invallid, ETryOpenResult.GeneralFailure
                                        zNew.Add(pc)
                                        eret = ETryOpenResult.OK
                                    Case ETryOpenResult.OK
                                        zNew.Add(pc)
                                End Select
                                If eret <> ETryOpenResult.OK Then
                                    TearDownAndDispose_ControlTree(pc)
                                    Exit For 'Next pdHost
                                End If
                            End If
                        End If
                    End If
                Next pdHost

                If eret = ETryOpenResult.OK Then
                    iViewOrder = -1
                    If zNew.Count > 0 Then

                        For Each pc In zNew
                            Changed = EChanged.Yes

                            ' Without a matching expectation a new clause is placed with index -1;
                            ' with one, it goes where the expectation says, such as where a
                            ' renamed field's old clause stood.
                            POE = New CParaCondition(-1)
                            pce = GetParaExpectaion(pc)
                            If Not pce Is Nothing Then
                                POE = pce.m_ParaCondition
                            End If

                            AddParagraph(pc, POE)
                        Next pc
                    End If
                End If

                If eret = ETryOpenResult.OK And iForst >= 0 Then
                    Me.EnsureParasAreAppropriatelyNamed()
                    para = Me(iForst)
                    If Not para Is Nothing Then
                        FocusOnPara(para)
                    End If
                End If

                ' IfMissed lets the layout pass run only if one was skipped while formatting was
                ' suspended.
                Me.ResumeFormat(cSuspend, EResumeAtZeroPolicy.IfMissed)

            End If

            Return eret

        End Function

#End Region ' Wasp Expectations

#Region "Field Name change Requester"
        ''' <summary>
        ''' Before a field rename, registers an automatic expectation under the new name, anchored
        ''' on the clause bound to the old name. The re-created clause then appears in the same
        ''' place. If no clause is bound to the old name, nothing is registered.
        ''' </summary>
        Public Sub PrepareForFieldSubstitution(ByVal sFieldOldName As String, ByVal sFieldNewName As String)
            Dim para As CPara_Clause
            para = GetClauseFormFieldName(sFieldOldName)
            If Not para Is Nothing Then
                Me.RegisterExpectedBoundParagraph(sFieldNewName, 0, New CParaCondition(para))
            End If

        End Sub

        ''' <summary>
        ''' Matches the bound field's name without regard to case; clauses without a bound field are
        ''' skipped.
        ''' </summary>
        Friend Function GetClauseFormFieldName(ByVal sFieldName As String) As CPara_Clause
            Dim pc As CPara_Clause
            For Each pc In p_zParas
                If pc.p_pdHardBoundChild IsNot Nothing Then
                    If (pc.p_pdHardBoundChild.p_sName.ToLower = sFieldName.ToLower) Then
                        Return pc
                    End If
                End If
            Next pc
            Return Nothing

        End Function
#End Region ' Field Name change Requester


        ''' <summary>
        ''' Chooses a default clause type for a bound property. Every call uses up a view id, even
        ''' when it returns Nothing. Calculation definitions of exactly CCalculationPropertyDef
        ''' become a list or simple calc clause depending on p_bIsTable. Scalar data types become a
        ''' simple bound child with the store's default edit control. Collection references need a
        ''' reference definition and exactly CFieldDef. Solo references and object collections need
        ''' a registered bespoke type manager. Anything else, or a missing context type, gives
        ''' Nothing.
        ''' </summary>
        Friend Function CreateNewDefualtBoundClause(ByVal etContext As CElementType, ByVal fd As IPropDef) As CPara_Clause
            Dim idPropDef As Integer

            idPropDef = GetNextPropertyDefId()

            If Not etContext Is Nothing Then

                ' The type test uses GetType Is, so subclasses of CCalculationPropertyDef fall
                ' through to the data-type branch.
                If fd.GetType Is GetType(CCalculationPropertyDef) Then
                    Dim cd As CCalculationPropertyDef = fd
                    If cd.p_bIsTable = True Then
                        Dim pcc As CPara_Clause_List_BoundCalc
                        pcc = New CPara_Clause_List_BoundCalc(Me.m_store, Me.m_Env, Me.m_etContext, Me, fd.p_sName, fd.p_sHint, cd, Nothing, EDisplayStyle.Screen)
                        pcc.SetContextPageParent(Me)
                        Return pcc
                    End If
                    Dim pc As CPara_Clause_Simple_BoundCalc
                    pc = New CPara_Clause_Simple_BoundCalc(Me.m_store, etContext, cd, EDisplayStyle.Screen)
                    pc.SetContextPageParent(Me)
                    Return pc
                Else
                    Select Case fd.p_dt
                        Case EDataType.Enumeration, EDataType.Bool, EDataType.Str, EDataType.D8, EDataType.Int, EDataType.Float, EDataType.Duration, EDataType.AggReference
                            Dim pc As CPara_Clause_Simple_Bound_Child
                            pc = New CPara_Clause_Simple_Bound_Child(Me.m_store, etContext, idPropDef, fd.p_sName, "", EDisplayStyle.Screen)
                            pc.SetContextPageParent(Me)
                            pc.SetFieldDef(Me.m_Env, fd, GetDefaultEditControlName(Me.m_store, fd))
                            Return pc
                        Case EDataType.CompRefCol
                            If Not fd.p_RefObjDef Is Nothing Then
                                If fd.GetType Is GetType(CFieldDef) Then
                                    Dim fdHard As CFieldDef = fd
                                    Dim cpc As CPara_Clause_List_BoundField
                                    cpc = New CPara_Clause_List_BoundField(Me.m_store, Me.m_Env, etContext, Me.m_eiidHost, fd.p_sName, "", fdHard, Nothing, EDisplayStyle.Screen)
                                    cpc.SetContextPageParent(Me)
                                    ' Collection lists start 250 high, so several rows are visible
                                    ' when the clause first appears.
                                    cpc.Height = 250
                                    Return cpc
                                End If
                            End If
                        Case EDataType.CompRefSolo, EDataType.ObjCollection
                            If Not fd.p_RefObjDef Is Nothing Then
                                If m_store.GetRegisteredBespokeTypeManager(fd.p_RefObjDef.p_id) IsNot Nothing Then
                                    Dim pc As CPara_Clause_Simple_Bound_Child

                                    pc = New CPara_Clause_Simple_Bound_Child(Me.m_store, etContext, idPropDef, fd.p_sName, "", EDisplayStyle.Screen)
                                    pc.SetContextPageParent(Me)
                                    pc.SetFieldDef(Me.m_Env, fd, GetDefaultEditControlName(Me.m_store, fd))
                                    Return pc
                                End If
                            Else
                                gStop()
                            End If
                    End Select
                End If 'If fd.GetType is GetType(CCalculationPropertyDef) Then
            End If
            Return Nothing
        End Function

#Region "ClearHost"
        ''' <summary>
        ''' Drops the host on the page and in every paragraph, so later reads see no element rather
        ''' than a stale one.
        ''' </summary>
        Public Sub ClearHost()
            Dim pc As CPara_Clause
            Me.m_eiidHost = Nothing
            For Each pc In p_zParas
                pc.ClearHost()
            Next pc

        End Sub
#End Region 'ClearHost

        ''' <summary>
        ''' Brings the page in line with the data dictionary. An unoccupied host is cleared instead
        ''' of failing the update. It then checks validity and resets colours when the dictionary
        ''' version moved. A bounded loop removes and adds clauses until nothing changes. On success
        ''' it records the version, clears automatic expectations and hands over to the base class.
        ''' </summary>
        Public Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim eret As ETryOpenResult = ETryOpenResult.OK
            Dim pc As CPara_Clause
            Dim bDelete As Boolean
            Dim Changed As EChanged
            Dim zDelete As Collection
            Dim cSuspend As Integer
            Dim cLoopCatch As Integer

            If Not Me.m_etContext Is Nothing Then
                If Not Me.m_eiidHost Is Nothing Then
                    If Me.m_eiidHost.p_bIsOccupied = False Then Me.ClearHost()
                End If
                If Not Me.m_eiidHost Is Nothing Then
                    If Not Me.m_eiidHost.p_bIsOccupied Then
                        eret = ETryOpenResult.Invallid
                    End If
                End If
                If eret = ETryOpenResult.OK Then
                    If Not Me.p_bIsvallid Then eret = ETryOpenResult.Invallid
                End If

                If eret = ETryOpenResult.OK Then
                    If Me.m_iDataDesignVersion <> Me.m_store.p_iDataDictionaryVersion Then
                        Me.ResetColors()
                    End If
                End If

                If eret = ETryOpenResult.OK Then

                    cSuspend = Me.SuspendFormat()

                    'Remove all braken or deleted clauses. Add all new properties in the host.
                    bDelete = False
                    Changed = EChanged.Yes
                    cLoopCatch = 0
                    ' Runs until a pass changes nothing, at most 100 passes. For example, pass one
                    ' removes an unbound clause and sets Changed, so adding is skipped. Pass two
                    ' removes nothing and adds two missing clauses, which sets Changed again. Pass
                    ' three changes nothing and the loop ends.
                    While Changed = EChanged.Yes And cLoopCatch < 100

                        Changed = EChanged.No ' May be changed by InitializeBoundPropertyDef_Val to true, no other way to tell.

                        Dim zClauseKill As Collection
                        zClauseKill = New Collection
                        For Each pc In Me.p_zParas

                            bDelete = False
                            Dim pd As IPropDef
                            pd = pc.p_pdHardBoundChild
                            If Not pd Is Nothing Then
                                ' A clause bound to a property that is no longer bound or is now
                                ' hidden is removed, although its own design update below still
                                ' runs first.
                                If Not Me.ShouldPdBeVisible(pd) Then
                                    bDelete = True
                                End If
                            End If

                            Select Case pc.UpdateDesign_try(ua, Changed)
                                Case ETryOpenResult.Invallid : bDelete = True
                                Case ETryOpenResult.GeneralFailure
                                ' Session loss or disconnection stops the pass at once. Clauses
                                ' already marked are still deleted, and the error is returned
                                ' without finishing the update.
                                Case ETryOpenResult.NoReadableSession
                                    eret = ETryOpenResult.NoReadableSession
                                    Exit For 'Next pc
                                Case ETryOpenResult.Disconnected
                                    eret = ETryOpenResult.Disconnected
                                    Exit For 'Next pc
                            End Select
                            If bDelete Then
                                zClauseKill.Add(pc)
                                Changed = EChanged.Yes
                            End If
                        Next pc
                        For Each pc In zClauseKill
                            Me.DeletePara(pc, ETearDown.Yes)
                        Next
                        zClauseKill = New Collection

                        ' Missing clauses are added only on a pass that removed nothing, so
                        ' removals settle before additions.
                        If eret = ETryOpenResult.OK And Changed = EChanged.No Then eret = Me.EnsureAllHostDataFieldsAreRepresentedAsClauses_try(ua, Changed)
                        cLoopCatch += 1
                        gAssert(cLoopCatch < 95, "")
                    End While

                    Me.ResumeFormat(cSuspend, EResumeAtZeroPolicy.IfMissed)

                End If

                If eret = ETryOpenResult.OK Then
                    Me.m_iDataDesignVersion = Me.m_store.p_iDataDictionaryVersion
                    ' Manual expectations are kept for the edit that registered them; automatic
                    ' ones end with a successful design update.
                    Me.ClearParagraphExpectations(EClearanceType.AutomaticOnly)

                    Return MyBase.UpdateDesign_try(ua)
                End If
            End If
            Return eret
        End Function
#End Region 'Event Handlers

#Region "Floating Windows"
        ''' <summary>
        ''' Sets the grid colour; called on construction and whenever the data dictionary version
        ''' has changed.
        ''' </summary>
        Private Sub ResetColors()
            Me.p_colorGrid = Color.LightSkyBlue
        End Sub
#End Region ' Floating Windows

        Private Const c_yHumanHelp As Integer = 5

#Region "EnsureHelpLines"
        Public Sub EnsureHelpLines()
            Dim strUIName As String
            If m_etContext IsNot Nothing Then
                If m_etContext IsNot m_store.p_etUserObjectRoot Then strUIName = m_etContext.p_sName
            End If
        End Sub
#End Region 'EnsureHelpLines

        ''' <summary>
        ''' True when focus is somewhere inside the page but no paragraph has been sub-entered.
        ''' ReviewAndAddCmdsToContextMenu then treats page commands as forced.
        ''' </summary>
        Public ReadOnly Property p_bSelectedButNotSubEntered() As Boolean
            Get
                Dim pc As CPara_Clause

                If Me.ContainsFocus = False Then Return False

                For Each pc In Me.p_zParas
                    If pc.p_bSubEntered Then Return False
                Next pc

                Return True
            End Get
        End Property

        ''' <summary>
        ''' In edit mode the bottom margin grows by m_iBottomButtonHeight to make room for the view
        ''' buttons. With the constructor setting it to 0, both modes give the same margin unless
        ''' the field is changed.
        ''' </summary>
        Friend Overrides Property p_iBottomMargin() As Integer
            Get
                If Me.m_ViewEditMode = EViewEditMode.No Then
                    Return MyBase.p_iBottomMargin
                Else
                    Return MyBase.p_iBottomMargin + Me.m_iBottomButtonHeight
                End If
            End Get
            Set(ByVal Value As Integer)
                MyBase.p_iBottomMargin = Value
            End Set
        End Property

        Private m_iBottomButtonHeight As Integer = 0

        ''' <summary>
        ''' Only the delete button is checked for Nothing, because the constructor creates all three
        ''' view buttons together.
        ''' </summary>
        Public Sub SetViewBtnVisibility(ByVal bButtonsVisible As Boolean)
            If Not Me.m_btnDeleteView Is Nothing Then
                Me.m_btnDeleteView.Visible = bButtonsVisible
                Me.m_btnSaveView.Visible = bButtonsVisible
                Me.m_btnViewProperties.Visible = bButtonsVisible
            End If
        End Sub

        ''' <summary>
        ''' Outside edit mode the view buttons are hidden before the base reformat. In edit mode
        ''' they are shown after it, so the buttons sit on the finished layout.
        ''' </summary>
        Friend Overrides Sub Reformat()
            Dim bVisible As Boolean

            bVisible = (Me.m_ViewEditMode = EViewEditMode.Yes)
            If Not bVisible Then
                Me.SetViewBtnVisibility(False)
            End If
            MyBase.Reformat()
            If bVisible Then
                Me.SetViewBtnVisibility(True)
            End If
        End Sub
        ''' <summary>
        ''' Records context type, environment, sheet and display style, sets up the grid and
        ''' colours, and hides hints in favour of tooltips. Print style turns off the paragraph
        ''' panel's scroll bars. It then creates the three hidden view buttons, placed from the
        ''' right edge leftwards, and sets the button visibility for the starting mode, which is not
        ''' edit mode.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal etHost As CElementType, ByVal sName As String, ByVal sHint As String, ByVal DisplayStyle As EDisplayStyle, ByVal sheetParent As WSheet)
            MyBase.New(store, sName, sHint, BorderStyle.None)

            Me.p_bClearSelectionOnLeaving = False
            Me.m_etContext = etHost
            Me.p_DisplayStyle = DisplayStyle
            Me.m_Env = env
            Me.m_sheetParent = sheetParent
            Me.SetGrid(GenericUI.Global.k_colorDefaultGrid, WPage_Paras.EColSplitFlags.Soft)
            Me.ResetColors()

            Me.p_IsHintVisible = False 'Hints should also show up as tooltips.

            ' Since I haven't found way to make all the different kinds of paragraph call base.set host,
            ' I need to do this here.
            Me.p_DisplayStyle = DisplayStyle
            Me.EnsureHelpLines()

            If DisplayStyle = EDisplayStyle.Print Then
                Me.c_paras.p_bScrollBars = False
            End If

            ' Create the buttons we predict that we may need.

            Dim x As Integer = 0
            Me.m_btnViewProperties = New CFlatButton("Properties", Color.Green, 120, "Edit the current view's properties.", 0)
            AddViewButton(Me.m_btnViewProperties, x)

            Me.m_btnDeleteView = New CFlatButton("Delete", Color.Green, 120, "Delete the current view.", 0)
            AddViewButton(Me.m_btnDeleteView, x)

            Me.m_btnSaveView = New CFlatButton("Save", Color.Green, 120, "Save the current view.", 0)
            AddViewButton(Me.m_btnSaveView, x)

            m_iBottomButtonHeight = 0

            Me.ReviewButtons()
        End Sub

        Public Sub AddViewButton(ByVal btn As CFlatButton, ByRef iRight As Integer)
            Me.Controls.Add(btn)
            btn.Visible = False
            ' Each button is anchored to the bottom right, 6 up, at the running offset. If each
            ' button is 120 wide, the offsets are 0, 126 and 252.
            Me.AddNewPostionable(New CPositionable(btn, EXOrigin.Right, EYOrigin.Bottom, New Point(iRight, 6)))
            ' Advances the shared offset by the button's width plus a 6 pixel gap, so the next
            ' button sits to its left.
            iRight += btn.Width + 6
        End Sub

        ''' <summary>
        ''' While a paragraph is selected, the add button is dimmed.
        ''' </summary>
        Friend Overrides Sub Event_ParaSelected(ByVal p As CPara)
            MyBase.Event_ParaEntered()
            If Not Me.c_btnAddParagraph Is Nothing Then Me.c_btnAddParagraph.p_bDim = True
        End Sub
        ''' <summary>
        ''' Clearing the selection undims the add button.
        ''' </summary>
        Friend Overrides Sub Event_ParasDeSelected()
            MyBase.Event_ParaEntered()
            If Not Me.c_btnAddParagraph Is Nothing Then Me.c_btnAddParagraph.p_bDim = False
        End Sub

#Region "IFocusable"

        ReadOnly Property Focused() As Boolean
            Get
                Return Me.p_Focused
            End Get
        End Property

        ''' <summary>
        ''' Focus counts only when it is on the paragraph panel; with no panel the page is never
        ''' focused.
        ''' </summary>
        ReadOnly Property p_Focused() As Boolean Implements IFocusable.p_Focused
            Get
                Return Not Me.c_paras Is Nothing AndAlso IsFocused(Me.c_paras)
            End Get
        End Property

        ''' <summary>
        ''' Focusing the page means focusing its paragraph panel.
        ''' </summary>
        Public Function MyFocus() As Boolean Implements IFocusable.MyFocus
            Return FocusOn(Me.c_paras)
        End Function

        Public Function Focus() As Boolean
            Return Me.MyFocus
        End Function

        ''' <summary>
        ''' Focus that reaches the page itself is passed straight on to the paragraph panel.
        ''' </summary>
        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            FocusOn(Me.c_paras)
        End Sub

#End Region 'IFocusable


        ''' <summary>
        ''' Needs the command manager to have been set by Event_CmdManagerReposatoryChanged.
        ''' </summary>
        Friend Function GetToolBar() As IToolBar
            Return Me.m_cmdmanager.GetToolBar
        End Function

        ''' <summary>
        ''' Losing or gaining focus on the paragraph panel flips the shared furniture flag, which
        ''' raises the matching page event.
        ''' </summary>
        Protected Overrides Sub Event_ParaPanelLostFocus()
            Me.p_bAnyFurniatureSelected = False
        End Sub

        Protected Overrides Sub Event_ParaPanelGotFocus()
            Me.p_bAnyFurniatureSelected = True
        End Sub


        ''' <summary>
        ''' Sets command enabling from the selection. Commands are forced when the caller forces
        ''' them or when focus sits on the page with no paragraph sub-entered. For example, two
        ''' selected paragraphs with forcing allow delete but not move, edit or minimize. Without
        ''' forcing, only AutoSizePara can be enabled. AutoSizePara follows the single selected
        ''' paragraph whatever the forcing.
        ''' </summary>
        Friend Sub ReviewAndAddCmdsToContextMenu(ByVal CmdsForced As WSheet.ECmdsForced)
            Dim ce As Collection
            Dim p As CPara_Clause
            Dim pSel As CPara
            Dim bMinimized As Boolean

            If CmdsForced = WSheet.ECmdsForced.No Then
                If Me.p_bSelectedButNotSubEntered Then CmdsForced = WSheet.ECmdsForced.Yes
            End If

            Dim bForceCmds As Boolean = CmdsForced = WSheet.ECmdsForced.Yes

            ce = Me.GetSelectedParas
            If ce.Count = 1 Then
                pSel = CType(ce(1), CPara)
            Else
                pSel = Nothing
            End If

            bMinimized = False
            ' Every paragraph is cast to CPara_Clause here; any paragraph that is not maximized
            ' allows Maximize all.
            For Each p In Me.p_zParas
                If p.p_MinimizedState <> EMinimizedState.MAximized Then
                    bMinimized = True
                    Exit For 'Next p
                End If
            Next p

            If Not Me.m_cmdmanager Is Nothing Then
                Dim bSingleSelection As Boolean
                bSingleSelection = ce.Count = 1 And bForceCmds
                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.DeleteCurrentPara, ce.Count > 0 And bForceCmds)

                ' Moving needs exactly one selected paragraph and at least two paragraphs in
                ' total.
                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.MoveParaDown, ce.Count = 1 And Me.p_zParas.Count > 1 And bForceCmds)

                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.MoveParaUp, ce.Count = 1 And Me.p_zParas.Count > 1 And bForceCmds)

                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.NewField, ce.Count <= 1 And bForceCmds)
                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.AddField, ce.Count <= 1 And bForceCmds)
                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.EditCurrentPara, ce.Count = 1 And bForceCmds)
                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.MinimizeCurrentView, bSingleSelection)

                Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.MaximizeAllViewItems, bMinimized And bForceCmds)

                If Not pSel Is Nothing Then
                    ' The minimize command shows as toggled when the selected paragraph is
                    ' minimized.
                    Me.m_cmdmanager.p_cmd(EPageParasElementCmds.MinimizeCurrentView).m_bToggled = (pSel.p_MinimizedState = EMinimizedState.Minimized)
                    Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.AutoSizePara, pSel.p_bResizable)
                    Me.m_cmdmanager(EPageParasElementCmds.AutoSizePara) = pSel.p_bAutoSize

                Else
                    Me.m_cmdmanager.SetCmdEnableState(EPageParasElementCmds.AutoSizePara, False)
                    Me.m_cmdmanager(EPageParasElementCmds.AutoSizePara) = False
                End If

            End If

        End Sub

        Friend Overrides Sub OnSelectionChanged(ByVal e As System.EventArgs)
            MyBase.OnSelectionChanged(e)
        End Sub

#Region "ContextMenu"

        ''' <summary>
        ''' Logs the command and checks permissions with the user before dumping the host element to
        ''' a file; without permission nothing is written.
        ''' </summary>
        Private Sub Cmd_DumpElementToDisk_Valdidator()
            g_Log.Log("General", ell.Verbose, "CMD #################################################################################### CTreeView_Editor . Dump element to disk ")
            If Me.m_store.AffirmWritePermissions(EUserPermissions.none, CStore.EReviewWithUser.Yes) Then
                Me.m_store.Att_DumpElementToFile_Validator(Me.p_eiidHost, CStore.ELocalityPolicy.ForceToWeek, Me.FindForm, EVolume.Load)
            End If
        End Sub

        ''' <summary>
        ''' Browses to the host element by raising a link that treats it as the root.
        ''' </summary>
        Private Sub Cmd_BrowseToElement_Validator()
            g_Log.Log("General", ell.Verbose, "CMD #################################################################################### CTreeView_Editor.Browse to ")
            OnLink(New CEventArgs_Link(modLink.EiidToLink(Me.p_eiidHost, modLink.ELinkType.AsRoot)))
        End Sub

        Private Sub Cmd_AddElementToLocationsMenu_MightWrite()
            g_Log.Log("General", ell.Verbose, "CMD #################################################################################### CTreeView_Editor.AddElementToLocationsMenu ")
            Me.m_store.AddLocationToLocationsMenu_Att_Val(Me.p_eiidHost, Me.FindForm)
        End Sub

        Private Sub Cmd_Request_Scratch()
            g_Log.Log("General", ell.Verbose, "CMD #################################################################################### CTreeView_Editor.AddElementToScratchMenu ")
            Me.m_store.AddNewScratch(Me.p_eiidHost)
        End Sub


#Region "Delete Host Element"
        ''' <summary>
        ''' Deletes the host element in a store transaction after a data write permission check. If
        ''' the commit fails, the transaction is abandoned.
        ''' </summary>
        Private Sub Cmd_DeleteHostElement()
            Dim T As CTransaction
            If Me.m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then
                T = Me.m_store.Transaction_Open
                T.AddAction_Del(Me.p_eiidHost.p_e)
                m_store.Transaction_Commit_Att_Vali(T, 0, "", CStore.ECommitFailureResponse.AbandonTransaction)
            End If
        End Sub
#End Region 'Delete Host Element

#End Region 'ContextMenu

        ''' <summary>
        ''' Routes by command manager id, then by command id. Ids that are not listed are ignored
        ''' without an error.
        ''' </summary>
        Public Overrides Sub DoCommand_Val(ByVal sId As String, ByVal CmdId As Integer, ByVal context As Object)
            Select Case sId
                Case "ElementManageemnt"
                    Select Case CmdId
                        Case EElementManagement.DeleteElement : Me.Cmd_DeleteHostElement()
                        Case EElementManagement.BrowseTo : Me.Cmd_BrowseToElement_Validator()
                    End Select

                Case "PageParasElement"
                    Select Case CmdId

                        Case EPageParasElementCmds.DeleteCurrentPara
                            Me.Cmd_DeleteSelectedClauses()
                        Case EPageParasElementCmds.MoveParaDown
                            Me.Cmd_MoveSelectedClauseDown()
                        Case EPageParasElementCmds.MoveParaUp
                            Me.Cmd_MoveSelectedClauseUp()
                        Case EPageParasElementCmds.AutoSizePara
                            Me.Cmd_ToggleAutosize()
                        Case EPageParasElementCmds.EditCurrentPara
                            Me.Cmd_ClausePropertiesEdit()
                        Case EPageParasElementCmds.MinimizeCurrentView
                            Me.Cmd_MinimizePara()
                        Case EPageParasElementCmds.MaximizeAllViewItems
                            Me.Cmd_MaximizeAllParas()
                    End Select

            End Select
        End Sub

        ''' <summary>
        ''' Acts only on a resizable selected paragraph. It flips autosize, reformats, asks
        ''' listeners to review command enabling and marks the view as changed.
        ''' </summary>
        Public Sub Cmd_ToggleAutosize()
            If Me.p_SelectedPara IsNot Nothing Then
                If Me.p_SelectedPara.p_bResizable Then
                    Me.p_SelectedPara.p_bAutoSize = Not Me.p_SelectedPara.p_bAutoSize
                    Me.ReformatAndUpdate()
                    OnSuggestCmdEnablingReview()
                    OnSavableViewChange()
                End If
            End If
        End Sub

        Public Sub MarkAsNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs) Implements calc.IObj.MarkAsNonGarbage
        End Sub

#End Region 'Pure Functions

        ''' <summary>
        ''' Creates a view clause of the requested type, binds it to the host with
        ''' ShowWithCurrentWithold and inserts it only when binding succeeds. A zero idViewPropDef
        ''' is replaced by a freshly allocated id. A FieldDef request changes the data dictionary
        ''' instead and returns the bound clause if one already exists. On success the store is
        ''' updated; any failure returns Nothing in pcRet.
        ''' </summary>
        Friend Function AddNewClause_val(ByVal vip As CViewItemProperties, ByVal ParaCondition As CParaCondition, ByRef pcRet As CPara_Clause, ByVal idViewPropDef As Integer, ByRef ErrorDisplayedToUser As EErrorDisplayedToUser) As EOpenResult
            Dim eRet As EOpenResult

            If p_bIsvallid() Then

                If idViewPropDef = 0 Then idViewPropDef = GetNextPropertyDefId()

                Select Case vip.p_PropertyType
                    Case EPropertyType.view_Calc_value
                        Dim pcc As CPara_Clause_SoftCalc

                        pcc = New CPara_Clause_SoftCalc(Me.m_store, Me.m_etContext, vip.p_FieldDefProps.p_sFieldMarker, vip.p_FieldDefProps.p_sFieldHint, idViewPropDef, EDisplayStyle.Screen, Me.m_Env, Me)
                        pcc.SetTermAndFormat_try(vip.p_FieldDefProps.p_term, vip.p_sTypedFormat)
                        pcc.SetContextPageParent(Me)

                        eRet = pcc.SetHost_val(ESetHostMode.ShowWithCurrentWithold)
                        If eRet = EOpenResult.OK Then

                            Me.InsertNewParaClauseAt(pcc, ParaCondition)
                            pcRet = pcc
                        End If

                    Case EPropertyType.view_Calc_table

                        Dim bIsTermtable As Boolean
                        ' A calc table item becomes a list clause only when its term is a table;
                        ' otherwise no clause is made.
                        bIsTermtable = IsTermTable(Me.p_id, vip.p_FieldDefProps.p_term, vip.p_sTypedFormat)
                        If bIsTermtable = True Then

                            Dim ldt As CListDef_Term
                            Dim pc As CPara_Clause_List_SoftCalc

                            ldt = New CListDef_Term(Me, vip.p_FieldDefProps.p_term, vip.p_FieldDefProps.p_bBackAdder)
                            pc = New CPara_Clause_List_SoftCalc(Me.m_store, Me.m_Env, Me.m_etContext, Me, vip.p_FieldDefProps.p_sFieldMarker, vip.p_FieldDefProps.p_sFieldHint, idViewPropDef, ldt, Nothing, EDisplayStyle.Screen)

                            pc.SetContextPageParent(Me)

                            eRet = pc.SetHost_val(ESetHostMode.ShowWithCurrentWithold)

                            If eRet = EOpenResult.OK Then

                                Me.InsertNewParaClauseAt(pc, ParaCondition)
                                pcRet = pc
                            End If
                        End If

                    Case EPropertyType.Input
                        Dim pcInput As CPara_Clause_Simple_Input
                        pcInput = New CPara_Clause_Simple_Input(Me.m_store, vip.p_InputDesc, Me.GetNextPropertyDefId, EDisplayStyle.Screen)
                        pcInput.SetContextPageParent(Me)
                        eRet = pcInput.SetHost_val(ESetHostMode.ShowWithCurrentWithold)
                        If eRet = EOpenResult.OK Then
                            Me.InsertNewParaClauseAt(pcInput, ParaCondition)
                            pcRet = pcInput
                        End If

                    Case EPropertyType.SparseEdit
                        Dim psdc As CPara_Clause_Sparse_Edit
                        Dim SparseDesc As CSparseDesc_Edit
                        Dim fd As CFieldDef
                        Dim sManagedCell As String
                        fd = Me.m_etContext.p_FieldDef(vip.p_sBoundManagedField)
                        sManagedCell = vip.p_sBoundManagedCell

                        ' Sparse edit clauses need the named field to exist and be managed, and a
                        ' description built for the chosen cell; if any of these is missing,
                        ' nothing is made.
                        If Not fd Is Nothing Then
                            If fd.p_bIsManaged Then
                                SparseDesc = Sparse.MakeBoundSparseEditDesc(Me.m_Env, fd, sManagedCell)
                                If Not SparseDesc Is Nothing Then
                                    psdc = New CPara_Clause_Sparse_Edit(Me.m_store, Me.m_Env, Me.m_etContext, SparseDesc, vip.p_FieldDefProps.p_sFieldMarker, vip.p_FieldDefProps.p_sFieldHint, EDisplayStyle.Screen)
                                    psdc.SetContextPageParent(Me)
                                    psdc.Height = 200
                                    eRet = psdc.SetHost_val(ESetHostMode.ShowWithCurrentWithold)
                                    If eRet = EOpenResult.OK Then
                                        Me.InsertNewParaClauseAt(psdc, ParaCondition)
                                        pcRet = psdc
                                    End If
                                End If
                            End If

                        End If

                    Case EPropertyType.CalcGrid
                        Dim sdc As CSparseDesc_Calc
                        Dim psc As CPara_Clause_Sparse_Calc
                        sdc = vip.MakeCalcGridDesc
                        If Not sdc Is Nothing Then
                            psc = New CPara_Clause_Sparse_Calc(Me.m_store, Me.m_Env, sdc, vip.p_FieldDefProps.p_sFieldMarker, vip.p_FieldDefProps.p_sFieldHint, EDisplayStyle.Screen)
                            psc.SetContextPageParent(Me)
                            psc.Height = 200
                            eRet = psc.SetHost_val(ESetHostMode.ShowWithCurrentWithold)
                            If eRet = EOpenResult.OK Then
                                Me.InsertNewParaClauseAt(psc, ParaCondition)
                                pcRet = psc
                            End If
                        End If
                    Case EPropertyType.SpinTable_View
                        Dim ps As CPara_Clause_SpinTable
                        ps = New CPara_Clause_SpinTable(Me.m_store, Me.m_Env, Me.m_etContext, vip.p_FieldDefProps.p_sFieldMarker, vip.p_FieldDefProps.p_sFieldHint, vip.p_FieldDefProps.p_term, idViewPropDef, EDisplayStyle.Screen)
                        ps.SetContextPageParent(Me)
                        ps.Height = 200
                        ps.ResetConditions()

                        eRet = ps.SetHost_val(ESetHostMode.ShowWithCurrentWithold)
                        If eRet = EOpenResult.OK Then
                            Me.InsertNewParaClauseAt(ps, ParaCondition)
                            pcRet = ps
                        End If

                    Case EPropertyType.FieldDef


                        ' The field is added to the data dictionary first, and its definition is
                        ' then looked up again by name from the context type.
                        eRet = vip.AddFieldDefToDataDictionary_Val(ErrorDisplayedToUser)
                        If eRet = EOpenResult.OK Then

                            Dim fd As CFieldDef = m_etContext.p_FieldDef(vip.p_FieldDefProps.p_sFieldName)

                            ' Don't know whether to add multiple children or just one.
                            If fd IsNot Nothing Then
                                If vip.p_FieldDefProps.p_dt = EDataType.CompRefCol Then
                                    If p_bIsvallid() AndAlso p_eiidHost IsNot Nothing Then
                                        ' For a single reference type that is not a reference
                                        ' list, exactly one child element is created on the host
                                        ' through a transaction, so the new collection starts with
                                        ' an entry.
                                        If Not fd.p_etRefType Is Nothing And fd.p_bIsRefList = False Then
                                            Dim i As Integer
                                            For i = 1 To 1
                                                eRet = m_store.AddNewElementViaTransaction_Val(p_eiidHost.p_e, fd.m_fid, fd.p_etRefType, Nothing, 1 _
                                                , ECreationMode.Quick, Nothing, FindForm(), Nothing)
                                                If eRet <> EOpenResult.OK Then
                                                    Exit For ' Next i
                                                End If
                                            Next i
                                        End If
                                    End If
                                End If

                                If eRet = EOpenResult.OK Then
                                    Dim pd As CPara_Clause
                                    ' The returned clause is the one already bound to the new
                                    ' field, which may be Nothing if no such clause exists yet.
                                    pd = Me.GetHardBoundParaClause(fd)
                                    pcRet = pd
                                End If
                            End If

                        End If

                End Select 'vip.p_PropertyType


                If eRet = EOpenResult.OK And Me.p_bIsvallid Then
                    ' A store update that reports failure turns an otherwise successful add into
                    ' Disconnected.
                    If Not Me.m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing) Then
                        eRet = EOpenResult.Disconnected
                    End If
                End If

            Else
                eRet = EOpenResult.GeneralFailure
            End If
            ' Callers can rely on pcRet being Nothing whenever the result is not OK.
            If eRet <> EOpenResult.OK Then
                pcRet = Nothing
            End If

            Return eRet

        End Function

        ''' <summary>
        ''' Collects used markers for the dialog, asks the store for a system update and shows the
        ''' new-item dialog unless Ctrl is held. A confirmed item is inserted at the cursor,
        ''' selected and followed by a command review. Holding Ctrl skips the dialog and returns OK.
        ''' A GeneralFailure that was not already reported is shown as a possible change made on
        ''' another machine.
        ''' </summary>
        Private Function AddNewParagraph_val() As EOpenResult
            Dim zMarkers As Collection
            Dim vi As CViewItemProperties_View
            Dim Wgd As WGenericDlg_EPContainer_ViewItem
            Dim para As CPara_Clause
            Dim eResult As EOpenResult

            gAssert(Me.p_db.p_ReadbleSession Is Nothing, "")

            eResult = EOpenResult.OK
            zMarkers = Me.MakeListOfUsedMarkers("")

            eResult = m_store.RequestSystemUpdate_val
            If eResult = EOpenResult.OK Then

                Dim ErrorDisplayedToUser As EErrorDisplayedToUser

                ErrorDisplayedToUser = EErrorDisplayedToUser.No

                If p_bIsvallid() Then

                    If Not My.Computer.Keyboard.CtrlKeyDown Then
                        vi = New CViewItemProperties_View(Me.m_store, Me.p_sheetParent, Me.m_etContext, Me, zMarkers, EVisibleAs.Paragraph, Nothing)
                        Wgd = New WGenericDlg_EPContainer_ViewItem(Me.m_store, Me.p_sheetParent, vi, "NewDataField", WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Create)
                        Wgd.SetNameAndHint("Add new view item to the view.", "")
                        Wgd.ShowDialog(Me.FindForm)

                        If Wgd.p_Result = EGenericDlgResult.OK Then
                            para = Nothing
                            eResult = AddNewClause_val(vi, New CParaCondition(-2), para, 0, ErrorDisplayedToUser)
                            If eResult = EOpenResult.OK And Not para Is Nothing Then
                                Me.OnSavableViewChange()
                                Me.SelectSinglePara(para)
                                Me.ReviewAndAddCmdsToContextMenu(WSheet.ECmdsForced.No)
                            End If
                        End If
                        ' The dialog is disposed whether or not it was confirmed.
                        Wgd.Dispose()
                    End If
                Else
                    eResult = EOpenResult.GeneralFailure
                End If
                If eResult = EOpenResult.GeneralFailure And ErrorDisplayedToUser = EErrorDisplayedToUser.No Then
                    MyMsgBox("The database may have been altered on another machine!", MsgBoxStyle.OkOnly, "Can not add a new view item.", Nothing)
                End If

                gAssert(Me.p_db.p_ReadbleSession Is Nothing, "")
            End If
            Return eResult

        End Function

        ''' <summary>
        ''' Adds an input clause at the cursor with a fresh view id, but only if binding it to the
        ''' host succeeds; no store update follows.
        ''' </summary>
        Private Sub BodgeParaAdder(ByVal inputdesc As CInputDesc)

            Dim eResult As EOpenResult
            Dim pcInput As CPara_Clause_Simple_Input
            pcInput = New CPara_Clause_Simple_Input(Me.m_store, inputdesc, Me.GetNextPropertyDefId, EDisplayStyle.Screen)
            pcInput.SetContextPageParent(Me)
            eResult = pcInput.SetHost_val(ESetHostMode.ShowWithCurrentWithold)
            If eResult = EOpenResult.OK Then
                Me.InsertNewParaClauseAt(pcInput, New CParaCondition(-2))
            End If
        End Sub

        Private Sub c_btnAddParagraph_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAddParagraph.Click
            Event_AddParagraphRequested()
        End Sub

        ''' <summary>
        ''' Adds a clause for the context type's index property if none is bound to it. The clause
        ''' is bound with new update arguments for the current cycle and added only when binding
        ''' succeeds. A second request shows a message instead.
        ''' </summary>
        Public Sub AddRecordIdPara()
            Dim pcRecordID As CPara_Clause
            Dim pdRecordID As IPropDef
            pdRecordID = m_etContext.p_pdIndex

            If GetHardBoundClause(pdRecordID) Is Nothing Then
                pcRecordID = CreateNewDefualtBoundClause(m_etContext, pdRecordID)
                If Not pcRecordID Is Nothing Then
                    If pcRecordID.SetHost_try(New CUpdateArgs(Me.p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.none, Nothing), ESetHostMode.WithholdSlowElements) = ETryOpenResult.OK Then
                        Me.AddParagraph(pcRecordID)
                    End If

                End If

            Else
                MyMsgBox("There is already an ID on this page.", MsgBoxStyle.OkOnly, "Only One ID Allowed per Row Type.", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Fixed key identifying the page as a calc object.
        ''' </summary>
        Public ReadOnly Property p_sUniqueKey() As String Implements calc.IObj.p_sUniqueKey
            Get
                Return "PageParas_Element"
            End Get
        End Property

        Private Sub c_btnManageBindings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnManageBindings.Click
            Me.Event_ManageBindingRequested()
        End Sub


#Region "IComparable"
        ''' <summary>
        ''' Ordering follows the host eiid; a page without a host compares as equal to anything.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If m_eiidHost IsNot Nothing Then
                Return m_eiidHost.CompareTo(obj)
            Else
                Return 0
            End If
        End Function
#End Region 'IComparable

    End Class 'End Of Class

End Namespace
