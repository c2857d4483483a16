' A sheet that shows one element instance through a single embedded paragraph page, which the
' constructor creates and adds as a child control. Most overrides let the base sheet act first and
' then forward to the page, or ask the base first and fall back to the page when the base returns
' Nothing or GeneralFailure. Page events flow back up to the sheet: selection and savable-view
' changes are re-raised, furniture selection sets a flag, and calculation invalidation and links
' are passed to the base. The sheet also publishes two environment properties: the page itself as
' id 1, named View, and the bound host row as id 2. The host row is left out when the sheet's
' context is the store's user object root.
Imports System.IO
Imports ixteto.UI_table
Imports ixteto.UI_Page
Imports ixteto.calc
Imports ixteto.Store
Imports IXTETO.Element
Imports IXTETO.GenericUI
Imports ixteto.general
Imports IXTETO.UI_General
Imports IXTETO.Reports

Namespace UI_Clause

Friend Class WSheet_Instance

    Inherits WSheet

    ''' <summary>
    ''' The embedded page, declared WithEvents so the Handles clauses below receive its events. It
    ''' is set once in the constructor; some members null-check it, while others dereference it
    ''' directly and so assume construction has finished.
    ''' </summary>
    Private WithEvents c_Page As WPage_Paras_Element
    Public Event Event_ClauseSelectionChaged As general.EventType_NoArgs


    ''' <summary>
    ''' Clears the base sheet's selections first and then the page's, so one call resets both
    ''' levels.
    ''' </summary>
    Public Overrides Sub ClearSelections()
        MyBase.ClearSelections()
        If c_Page IsNot Nothing Then
            c_Page.ClearSelections()
        End If
    End Sub
    Sub ClearHost() ' Completely removes clauses.
        If c_Page IsNot Nothing Then
            c_Page.ClearHost()
        End If
    End Sub

    ''' <summary>
    ''' Raised from the page's selection-changed handler with empty EventArgs, so listeners must
    ''' read p_SelectedClause to learn what is now selected.
    ''' </summary>
    Public Sub OnClauseSelectionChanged()
        RaiseEvent Event_ClauseSelectionChaged(Me, New EventArgs())
    End Sub
    Public Function EditClauseProperties_val(pc As CPara_Clause) As EOpenResult
        Return c_Page.UserEditPropeties_val(pc)
    End Function
    Public ReadOnly Property p_SelectedClause As CPara_Clause
        Get
            Return c_Page.p_SelectedClause
        End Get
    End Property
    Public Function DeleteClause_val(pc As CPara_Clause) As EOpenResult
        Return c_Page.DeleteClause_val(pc)
    End Function
    ''' <summary>
    ''' Short-circuits to False when there is no page instead of dereferencing it.
    ''' </summary>
    Public ReadOnly Property p_bParagraphsSelected() As Boolean
        Get
            Return Not (c_Page Is Nothing) AndAlso Me.c_Page.p_bParagraphsSelected
        End Get
    End Property
    Public Sub OnSavableViewChange()
        RaiseSavableViewChange()

    End Sub
    Public Sub Event_AddParagraphRequested()
        If Not (c_Page Is Nothing) Then
            c_Page.Event_AddParagraphRequested()
        End If
    End Sub
    Public Sub Event_ManageBindingRequested()
        If Not (c_Page Is Nothing) Then
            c_Page.Event_ManageBindingRequested()
        End If
    End Sub
    Public Sub SetViewEditMode(ByVal vem As UI_General.EViewEditMode)
        If Not (c_Page Is Nothing) Then
            c_Page.SetViewEditMode(vem)
        End If
    End Sub
    Public Sub Depopulate()
        If Not (c_Page Is Nothing) Then
            c_Page.Depopulate()
        End If
    End Sub

    ''' <summary>
    ''' The page's command check state is attached as a sub-state at 0 under the base state, so one
    ''' check covers the sheet and its page together.
    ''' </summary>
    Public Overloads Overrides Function MakeCmdCheckstate() As TestScript.CCheckState
        Dim result As TestScript.CCheckState
        result = MyBase.MakeCmdCheckstate()
        result.AddSubState(c_Page.MakeCmdCheckState, 0)
        Return result
    End Function

    ''' <summary>
    ''' True only when focus is inside the sheet but outside the page. For example, focus in a
    ''' clause on the page makes both ContainsFocus calls true, so the result is False.
    ''' </summary>
    Public Overrides ReadOnly Property p_bLocallyEntered As Boolean
        Get
            If c_Page IsNot Nothing Then
                Return MyBase.ContainsFocus And Not c_Page.ContainsFocus
            Else
                Return MyBase.ContainsFocus
            End If
        End Get
    End Property
    ''' <summary>
    ''' Defines the host-row environment property (id 2) as an object reference typed by the owning
    ''' sheet's context element type. Every member reads m_page.m_etContext at call time, so the
    ''' name, hint and type follow the sheet's current context rather than being fixed at
    ''' construction.
    ''' </summary>
    Private Class CPdRelatedRow : Implements IPropDef
        Sub New(page As WSheet_Instance)
            m_page = page
        End Sub

        Private m_page As WSheet_Instance


        ''' <summary>
        ''' Without a context, this returns a Nothing data type instead of an object type keyed by
        ''' the context id.
        ''' </summary>
        Function MakeDataType() As CDataType Implements IPropDef.MakeDataType
            If m_page.m_etContext IsNot Nothing Then
                Return New CDataType(EDataType.Obj, m_page.m_etContext.p_id)
            Else
                Return New CDataType(EDataType.Nothing)
            End If

        End Function
        ''' <summary>
        ''' Valid only when a context exists and that context is itself valid.
        ''' </summary>
        Public Function p_bIsVallid() As Boolean Implements IPropDef.p_bIsVallid
            Return m_page.m_etContext IsNot Nothing AndAlso m_page.m_etContext.p_bIsVallid
        End Function
        Public ReadOnly Property p_dt As EDataType Implements IPropDef.p_dt
            Get
                Return EDataType.Obj
            End Get
        End Property
        Public ReadOnly Property p_Flags As EPropDefFlags Implements IPropDef.p_Flags
            Get
                ' The flags are combined with +, which equals their union only while each is a
                ' distinct bit and none is repeated.
                Return EPropDefFlags.Designer_Augmented + EPropDefFlags.IsInstSvc + EPropDefFlags.VBA + EPropDefFlags.weak + EPropDefFlags.xml
            End Get
        End Property
        ''' <summary>
        ''' This id is what Env_GetGetEnvValue_try compares against, and it is the same 2 that
        ''' Env_GetEnvProp answers for.
        ''' </summary>
        Public ReadOnly Property p_id As Integer Implements IPropDef.p_id
            Get
                Return 2
            End Get
        End Property
        Public ReadOnly Property p_imgindIcon As Integer Implements IPropDef.p_imgindIcon
            Get
                Return -1
            End Get
        End Property
        Public ReadOnly Property p_RefObjDef As IObjDef Implements IPropDef.p_RefObjDef
            Get
                If Me.m_page.m_etContext IsNot Nothing Then
                    Return Me.m_page.m_etContext
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property p_sHint As String Implements IPropDef.p_sHint
            Get
                If m_page.m_etContext IsNot Nothing Then
                    Return "The '" & m_page.m_etContext.p_sName & "' to which the view is bound."
                Else
                    Return "The row to which the view is bound"
                End If
            End Get
        End Property
        Public ReadOnly Property p_sMarker As String Implements IPropDef.p_sMarker
            Get
                Return p_sName
            End Get
        End Property
        ''' <summary>
        ''' The name is "viewed" followed by the context type's name; for example, a context named
        ''' Order gives "viewedOrder". p_sMarker returns the same text, and the string lookup in
        ''' Env_GetEnvProp matches it case-insensitively.
        ''' </summary>
        Public ReadOnly Property p_sName As String Implements IPropDef.p_sName
            Get
                If Me.m_page.m_etContext IsNot Nothing Then
                    Return "viewed" & m_page.m_etContext.p_sName
                Else
                    Return "viewed"
                End If
            End Get
        End Property
        Public ReadOnly Property p_sTypedFormat As String Implements IPropDef.p_sTypedFormat
            Get
                Return ""
            End Get
        End Property
        Public ReadOnly Property p_term As CTerm Implements IPropDef.p_term
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property p_type As EPropType Implements IPropDef.p_type
            Get
                Return EPropType.ObjRef
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A new value property is built on each call, with id 1 and name View, wrapping the page
    ''' control.
    ''' </summary>
    Public Function GetPageProperty() As IPropDef
        Return New CPropDef_Value(Me, 1, "View", Me.c_Page, "The currently visible page.")
    End Function
    ''' <summary>
    ''' Returns the one shared CPdRelatedRow, so every caller gets the same definition object.
    ''' </summary>
    Public Function GetHostProperty() As IPropDef
        Return m_pdRelatedRow
    End Function
    ''' <summary>
    ''' Created along with the sheet and given Me, so it can read the sheet's context whenever it is
    ''' asked.
    ''' </summary>
    Private m_pdRelatedRow As New CPdRelatedRow(Me)
    ''' <summary>
    ''' Starts from the base list, creating an empty one if the base returns Nothing, and always
    ''' adds View. The host property is skipped when the context is the store's user object root,
    ''' which is the same test both Env_GetEnvProp overloads use, so the listing and lookup agree.
    ''' </summary>
    Public Overrides Function p_zEnvProps() As Collection
        Dim result As Collection
        result = MyBase.p_zEnvProps
        If result Is Nothing Then result = New Collection
        result.Add(Me.GetPageProperty())
        If Not (Me.m_etContext Is Me.m_store.p_etUserObjectRoot) Then
            result.Add(Me.GetHostProperty)
        End If
        Return result
    End Function
    ''' <summary>
    ''' The base is consulted first, and ids 1 and 2 are answered here only when the base knows
    ''' nothing of the id. For example, id 2 under the user object root context returns Nothing.
    ''' </summary>
    Friend Overrides Function Env_GetEnvProp(ByVal pidEnvProp As Integer) As IPropDef
        Dim result As IPropDef
        result = MyBase.Env_GetEnvProp(pidEnvProp)
        If result Is Nothing Then
            If pidEnvProp = 1 Then
                result = GetPageProperty()
            End If
            If pidEnvProp = 2 AndAlso Me.m_etContext IsNot Me.m_store.p_etUserObjectRoot Then
                result = GetHostProperty()
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' The match is case-insensitive, so "view" or "VIEW" find the page property. The host property
    ''' is matched against its current "viewed..." name, which changes with the context.
    ''' </summary>
    Friend Overrides Function Env_GetEnvProp(sEnvProp As String) As IPropDef
        Dim result As IPropDef
        result = MyBase.Env_GetEnvProp(sEnvProp)
        If result Is Nothing Then
            If sEnvProp.ToLower = "View".ToLower Then
                result = GetPageProperty()
            End If
            If sEnvProp.ToLower = Me.m_pdRelatedRow.p_sName.ToLower Then
                If Me.m_etContext IsNot Me.m_store.p_etUserObjectRoot Then
                    result = GetHostProperty()
                End If

            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Runs only after the base reports GeneralFailure. Then pid 1 yields the page control itself
    ''' and pid 2 yields the page's host eiid, both reported OK. Any other base result passes
    ''' through unchanged.
    ''' </summary>
    Friend Overrides Function Env_GetGetEnvValue_try(ua As CUpdateArgs, pid As Integer, ByRef result As Object) As ETryOpenResult
        Dim tor As ETryOpenResult
        tor = MyBase.Env_GetGetEnvValue_try(ua, pid, result)
        If tor = ETryOpenResult.GeneralFailure Then
            If pid = 1 Then ' view (screen-specific)
                result = c_Page
                tor = ETryOpenResult.OK
            End If
            If pid = Me.m_pdRelatedRow.p_id Then
                result = Me.p_eiidHost
                tor = ETryOpenResult.OK
            End If
        End If

        Return tor
    End Function

    Public Overrides ReadOnly Property p_ViewRegistryType() As ixteto.Store.CStore.EViewRegistryType
        Get
            Return Store.CStore.EViewRegistryType.Sheet_Instance
        End Get
    End Property
    ''' <summary>
    ''' Uses the committed-element icon only when a host exists and is committed; with no host, or
    ''' an uncommitted one, it uses the object-instance icon.
    ''' </summary>
    Public Overrides ReadOnly Property p_imgSheetIcon As ixteto.UI_calc.EUICalcImgs
        Get
            Dim eiidHost As CEIID = Me.p_eiidHost
            If eiidHost IsNot Nothing AndAlso Me.p_eiidHost.p_bIsCommitted Then
                Return ixteto.UI_calc.EUICalcImgs.CommittedElement
            Else
                Return ixteto.UI_calc.EUICalcImgs.ObjectInstance
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shows the title of the page's host instance, or "Empty" when no host is set.
    ''' </summary>
    Public Overrides ReadOnly Property p_sSheetName() As String
        Get
            If Me.c_Page.p_eiidHost IsNot Nothing Then
                Return Me.c_Page.p_eiidHost.p_sInstanceTitle
            End If
            Return "Empty"
        End Get
    End Property
    ''' <summary>
    ''' The print copy passes -1 as the lowest used object-def id, keeps the host's element type,
    ''' and uses Print style. It dereferences p_eiidHost, so it assumes a host is set.
    ''' </summary>
    Protected Overloads Overrides Function MakeDuplicateForPrinting() As WSheet
        Dim result As WSheet_Instance

        result = New WSheet_Instance(Me.m_store, -1, Me.p_eiidHost.p_et, EDisplayStyle.Print)
        Return result
    End Function

    Public Overrides ReadOnly Property p_SheetType() As EViewType
        Get
            Return EViewType.Instance
        End Get
    End Property


    ''' <summary>
    ''' Keeps the sheet's background in step with the page's whenever the page colour changes.
    ''' </summary>
    Private Sub c_Page_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Page.BackColorChanged
        Me.BackColor = c_Page.BackColor
    End Sub

    ''' <summary>
    ''' Routes the page's invalidation through the base handler so it is reported as the sheet's
    ''' own.
    ''' </summary>
    Private Sub c_Page_Event_CalculationInvalidated(ByVal sender As Object, ByVal e As CEventArgs_val) Handles c_Page.Event_CalculationInvalidated
        Call MyBase.OnCalculationInvalidated_val(e)
    End Sub

    Private Sub c_Page_Event_Link(ByVal sender As Object, ByVal e As CEventArgs_Link) Handles c_Page.Event_Link
        OnLink(e)
    End Sub
    ''' <summary>
    ''' Delegates entirely to the page; the base implementation is not called here.
    ''' </summary>
    Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
        Me.c_Page.MarkNonGarbage(idGarbageCollectionCycle)
    End Sub
    ''' <summary>
    ''' Pushes the sheet's command manager repository down to the page each time it changes.
    ''' </summary>
    Friend Overrides Sub CmdManagerReposatoryChanged()
        Me.c_Page.SetCmdManamgerReposotory(Me.m_CmdManager_Reposatory)
    End Sub
    ''' <summary>
    ''' An IOException while building the instance view makes this return Nothing instead of
    ''' propagating.
    ''' </summary>
    Public Overrides Function MakeView(ByVal vc As CViewCarrier) As CView
        Try
            Return New CView_Instance(Me.m_store, Me, Me.m_etContext, vc)
        Catch ex As IOException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The page gets fresh update arguments whose cycle id is taken from the database with
    ''' recalculation, no update flags and Nothing as the last argument.
    ''' </summary>
    Protected Overrides Function DoSetView_try(ByVal v As CView) As ixteto.general.ETryOpenResult
        Return Me.c_Page.SetView_try(v, New CUpdateArgs(Me.p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.none, Nothing))
    End Function

    ''' <summary>
    ''' Notifies the base first and then the page. It always returns True, so closing is never
    ''' vetoed here.
    ''' </summary>
    Public Overrides Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean
        MyBase.Event_Closing(ReasonForClosure)
        Me.c_Page.Event_Closing(ReasonForClosure)
        Return True
    End Function


    ''' <summary>
    ''' The page is updated only when the base update returns OK, and the first non-OK result is
    ''' what the caller receives.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As ixteto.general.ETryOpenResult
        Dim tor As ETryOpenResult
        tor = MyBase.Update_try(ua)
        If tor = ETryOpenResult.OK Then
            tor = Me.c_Page.Update_try(ua)
        End If
        Return tor
    End Function
    Public Overrides Sub DoRender(g As System.Drawing.Graphics, offset As general.EOffset)
        CType(Me.c_Page, WPage_Paras).Rennder(g, EOffset.Location)

    End Sub
    Protected Overrides Function Do_PrintPage(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As Boolean
        Return Me.c_Page.PrintPage(PageContext, PrintPos)
    End Function

    ''' <summary>
    ''' Setting the root is left entirely to the page.
    ''' </summary>
    Protected Overrides Function DoSetRoot_Try(ByVal eiidRoot As CEIID, ByVal ua As CUpdateArgs) As ixteto.general.ETryOpenResult

        Dim tor As ETryOpenResult
        tor = Me.c_Page.SetRoot_try(eiidRoot, ua)

        Return tor
    End Function

    ''' <summary>
    ''' The view is built from the page's current state each time it is requested.
    ''' </summary>
    Protected Overrides Function DoGetView() As CView
        Return Me.c_Page.MakeInstanceView
    End Function
    ''' <summary>
    ''' Object definitions are looked up in the base sheet first, falling back to the page when the
    ''' base returns Nothing; the string overload below follows the same order.
    ''' </summary>
    Protected Overrides Function DoGetObjDef(idObjDef As Long) As IObjDef
        Dim result As IObjDef = MyBase.DoGetObjDef(idObjDef)
        If result Is Nothing Then result = Me.c_Page.GetObjDef(idObjDef)
        Return result

    End Function
    Protected Overrides Function DoGetObjDef(ByVal sObjDef As String) As IObjDef
        Dim result As IObjDef = MyBase.DoGetObjDef(sObjDef)
        If result Is Nothing Then
            Return Me.c_Page.GetObjDef(sObjDef)
        End If
        Return result
    End Function
    Public Overrides Sub Test_Validate(ByVal ua As CUpdateArgs)
        MyBase.Test_Validate(ua)
        c_Page.Test_Validate(ua)
    End Sub

    ''' <summary>
    ''' The page is laid out as the body. The preferred height is the page's top, plus its preferred
    ''' height, plus the bottom gap; for example, 20 + 300 + 10 gives 330. Only in Print style is
    ''' the control's Height set to that value; otherwise it is just recorded.
    ''' </summary>
    Friend Overrides Sub Reformat()
        Dim BodyResize As CNamed.EBodyResize = CNamed.EBodyResize.WidthAndHeight
        ReformatVerticalNameBodyHint(Me.c_Page, BodyResize)
        Me.m_iPreferredHeight = Me.c_Page.Top + c_Page.p_iPrefferedHeight + Me.p_BottomGap
        If Me.p_DisplayStyle = EDisplayStyle.Print Then
            Me.Height = m_iPreferredHeight
        End If

    End Sub
    Protected Overrides Sub PrePrint(PrePrintCmd As EPrePrintCmd, PrePrintDetail As CPrePrintDetail)
        c_Page.PrePrint(PrePrintCmd, PrePrintDetail)
    End Sub

    ''' <summary>
    ''' Returns Nothing while there is no page.
    ''' </summary>
    Friend Overrides ReadOnly Property p_eiidHost As CEIID
        Get
            If Me.c_Page IsNot Nothing Then
                Return Me.c_Page.p_eiidHost
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False as soon as the page is invalid, and otherwise the base sheet's verdict.
    ''' </summary>
    Public Overrides Function p_bIsVallid() As Boolean
        If c_Page.p_bIsvallid = False Then Return False
        Return MyBase.p_bIsVallid
    End Function

    ''' <summary>
    ''' The page is named after the sheet with ".Instance" appended; for example, "Main" gives the
    ''' page "Main.Instance".
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Me.c_Page.SetWinName(sWinName & ".Instance")
    End Sub
    ''' <summary>
    ''' Returns early when the sheet was never named, so neither the base nor the page name is
    ''' cleared.
    ''' </summary>
    Public Overrides Sub ClearWinName()
        If CType(Me, CMargined).p_sWinName Is Nothing Then Return
        MyBase.ClearWinName()
        Me.c_Page.ClearWinName()
    End Sub
    ''' <summary>
    ''' Uses only the page's check state, unlike MakeCmdCheckstate, which combines the base state
    ''' with the page's.
    ''' </summary>
    Public Overrides Function DoMakeChckeState() As TestScript.CCheckState
        Dim result As TestScript.CCheckState = Me.c_Page.MakeCheckState
        Return result
    End Function

    ''' <summary>
    ''' MyBase.New runs first and the page is built afterwards using m_store, with empty name and
    ''' hint strings and the sheet passed in twice. Margins are zeroed so the page fills the sheet,
    ''' and the page's inner colour starts as white.
    ''' </summary>
    Sub New(ByVal store As CStore, ByVal idObjDef_LowestUsed As Long, ByVal etContext As CElementType, _
        ByVal DisplayStyle As EDisplayStyle)
        MyBase.New(store, idObjDef_LowestUsed, etContext, DisplayStyle)
        Me.SetAllMargins(0)
        Me.c_Page = New WPage_Paras_Element(m_store, Me, etContext, "", "", DisplayStyle, Me)

        Me.Controls.Add(c_Page)
        Me.c_Page.p_colorInner = Color.White
    End Sub
    ''' <summary>
    ''' Passes straight through to the page; the sheet keeps no colour of its own.
    ''' </summary>
    Public Property p_colorInner As System.Drawing.Color
        Get
            Return c_Page.p_colorInner
        End Get
        Set(value As System.Drawing.Color)
            c_Page.p_colorInner = value
        End Set
    End Property

    ''' <summary>
    ''' The page is told before the base in both this handler and the deselect handler below.
    ''' </summary>
    Public Overrides Sub Event_AnyFurniatureSelected()
        Me.c_Page.Event_ParentAnyFurniatureSelected()
        MyBase.Event_AnyFurniatureSelected()
    End Sub
    Public Overrides Sub Event_AnyFurniatureDeSelected()
        Me.c_Page.Event_ParentAnyFurniatureDeSelected()
        MyBase.Event_AnyFurniatureDeSelected()
    End Sub
    Public Overrides Sub DoReviewAndAddCmdsToContextMenuStrip(CmdsForced As WSheet.ECmdsForced)
        c_Page.ReviewAndAddCmdsToContextMenu(CmdsForced)
    End Sub
    ''' <summary>
    ''' The page's furniture selection and deselection set the sheet's p_bAnyFurniatureSelected
    ''' flag.
    ''' </summary>
    Private Sub c_Page_Event_AnyFurniatureDeSelected(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Page.Event_AnyFurniatureDeSelected
        Me.p_bAnyFurniatureSelected = False
    End Sub

    Private Sub c_Page_Event_AnyFurniatureSelected(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Page.Event_AnyFurniatureSelected
        Me.p_bAnyFurniatureSelected = True
    End Sub

    Private Sub c_Page_Event_SavableViewChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Page.Event_SavableViewChange
        OnSavableViewChange()
    End Sub

    ''' <summary>
    ''' Asks the sheet to review which commands are enabled, passing a reason text.
    ''' </summary>
    Private Sub c_Page_Event_SuggestCmdEnablingReview(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Page.Event_SuggestCmdEnablingReview
        Me.ReviewCmdEnablings("Suggested by page")
    End Sub

    Private Sub c_Page_Event_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Page.Event_SelectionChanged
        OnClauseSelectionChanged()
    End Sub

End Class

End Namespace
