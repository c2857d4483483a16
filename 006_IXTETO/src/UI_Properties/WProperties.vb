' Lays out and drives a property editor panel. The panel holds a title label, a paragraph page
' with one property paragraph per property id, a help panel and a hint label. Init must run first:
' it reads the flags, keeps the store as environment, and creates the page that later members use.
' AddTarget then registers IPropTarget objects whose properties fill the paragraphs. Edits are
' validated against every target in the order they were added, and the first error wins. Accepted
' values reach the targets either on each edit (AutoUpdateTarget) or all together through
' ApplyPropertiesToTargets.
Imports IXTETO.general

Namespace UI_Properties
Partial Class WProperties
    Inherits IXTETO.UI_Page.CMargined

    ''' <summary>
    ''' Created in Init and used without a null check by most members, so those members may only run
    ''' after Init.
    ''' </summary>
    Private WithEvents c_page As IXTETO.UI_Page.WPage_Paras
#Region "Check State"
    Friend Function MakeCheckState() As TestScript.CCheckState
        Dim csState As TestScript.CCheckState

        csState = New TestScript.CCheckState("WProperties", Nothing)
        csState.AddSubState(c_page.MakeCheckState(IXTETO.UI_Page.EPageStateBit.Content Or IXTETO.UI_Page.EPageStateBit.Dialogs), 0)
        Return csState
    End Function
#End Region

#Region " Setting of window path name"
    Public Sub SetPageWinName()
        ' The page is named only once, the first time both it and this panel have names;
        ' SetWinName and Init both call this, so whichever runs later does the naming.
        If Not c_page Is Nothing And Not p_sWinName Is Nothing Then
            If c_page.p_sWinName = Nothing Then
                c_page.SetWinName(p_sWinName & ".page")
            End If
        End If
    End Sub 'SetWinName
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_lblTitle.SetWinName(sWinName & ".lblTitle")
        c_pnlProperties.SetWinName(sWinName & ".pnlProp")
        c_HelpPnl.SetWinName(sWinName & ".help")
        SetPageWinName()
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_lblTitle.ClearWinName()
        c_pnlProperties.ClearWinName()
        c_HelpPnl.ClearWinName()
        c_page.ClearWinName()
    End Sub
#End Region

#Region " Attributes "
    Dim m_UpdateTargetPage As EPage = EPage.One
    ''' <summary>
    ''' Targets in the order they were added; every check loops in this order and stops at the first
    ''' non-empty error.
    ''' </summary>
    Dim m_zTargets As Collection = New Collection
#End Region

#Region " Set up "
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Stacks from the bottom up: hint label at the bottom edge, help panel just above it when
    ''' loaded, title at the top edge, and the properties panel filling the gap. Example: top edge
    ''' 0, title 20 high, hint top 300, help 40 high gives help top 260 and properties height
    ''' 260-20=240. When help is not loaded, its Top is set to the hint's Top, so the properties
    ''' panel grows to 280.
    ''' </summary>
    Friend Overrides Sub Reformat()
        MyBase.Reformat()
        c_wlblHint.Width = p_HGap
        c_wlblHint.Height = c_wlblHint.p_iPreferredHeight
        c_wlblHint.Left = p_LeftEdge
        c_wlblHint.Top = p_BottomEdge - c_wlblHint.Height
        If c_HelpPnl.p_bIsLoaded Then
            c_HelpPnl.Left = p_LeftEdge
            c_HelpPnl.Width = p_HGap
            c_HelpPnl.Height = c_HelpPnl.p_iPreferredHeight
            c_HelpPnl.Top = c_wlblHint.Top - c_HelpPnl.Height
            c_HelpPnl.Visible = True
        Else
            c_HelpPnl.Visible = False
            c_HelpPnl.Top = c_wlblHint.Top
        End If
        c_lblTitle.Left = p_LeftEdge
        c_lblTitle.Width = p_HGap
        c_lblTitle.Height = c_lblTitle.p_iPreferredHeight
        c_lblTitle.Top = p_TopEdge
        c_pnlProperties.Width = p_HGap
        c_pnlProperties.Left = p_LeftEdge
        c_pnlProperties.Top = c_lblTitle.Bottom
        c_pnlProperties.Height = c_HelpPnl.Top - c_pnlProperties.Top
    End Sub
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        Reformat()
    End Sub
    ''' <summary>
    ''' A non-empty message makes every validating edit fail with that message, without consulting
    ''' the targets.
    ''' </summary>
    Friend Sub SetChangeRejectionMessage(ByVal sMsg As String)
        m_sChangeRejectionMessage = sMsg
    End Sub

    ''' <summary>
    ''' Does nothing before Init has created the page.
    ''' </summary>
    Friend Sub SetColSplits(ByVal NameSplit As Double, ByVal HintSplit As Double)
        If c_page IsNot Nothing Then c_page.SetSplits(NameSplit, HintSplit)
    End Sub
#End Region

#Region " Properties "
#Region "BorderStyle"
    Public Property BorderStyle() As System.Windows.Forms.BorderStyle
        Get
            Return p_BorderStyle
        End Get
        Set(ByVal Value As System.Windows.Forms.BorderStyle)
            p_BorderStyle = Value
        End Set
    End Property
#End Region

    Friend ReadOnly Property p_PageStyle() As EPageStyle
        Get
            Return m_PageStyle
        End Get
    End Property
#End Region

#Region " Property Paragraph Edited"
    ''' <summary>
    ''' Shows "name: hint" of the entered property and replaces the help links with that property's
    ''' single link; Reformat follows because the hint's preferred height may change.
    ''' </summary>
    Friend Sub Event_PropertyParaEntered(ByVal pp As CPara_Property)
        c_wlblHint.Text = pp.m_PropertyDef.m_sName & ": " & pp.m_PropertyDef.m_sHint 'Hint describes the property
        c_HelpPnl.ClearHelpLinks()
        c_HelpPnl.AddHelpLink(pp.m_PropertyDef.m_HelpLink)
        Reformat()
    End Sub
#End Region

#Region " Property Check functions "

    ''' <summary>
    ''' Builds the visible property list, with the proposed value replacing the current one for
    ''' idpropProposed, and lets each target judge the whole list. The default -1 substitutes
    ''' nothing unless some property id is -1.
    ''' </summary>
    Friend Function CheckWholeObject(Optional ByVal idpropProposed As Int32 = -1, Optional ByVal valueProposed As Object = Nothing) As String
        Dim propList As Collection
        Dim ps As IXTETO.Properties.IPropTarget
        Dim sError As String

        propList = MakeListOfProperties(IXTETO.UI_Properties.WProperties.EPropertySelection.VisibleOnly, idpropProposed, valueProposed)
        For Each ps In m_zTargets
            sError = ps.IsPropertyListOk(m_env, propList)
            If sError <> "" Then
                Return sError 'first error stops the error checking.
            End If
        Next
        Return sError

    End Function 'CheckWholeObject

    ''' <summary>
    ''' Runs per-value checks over visible paragraphs, then the whole-object check only if all of
    ''' them passed.
    ''' </summary>
    Friend Function CheckAllProperties() As String
        Dim pp As CPara_Property
        Dim sError As String
        Dim EditValue As Object 'this will be the formatted property value
        Dim ps As IXTETO.Properties.IPropTarget

        sError = ""
        Dim propList As Collection
        propList = MakeListOfProperties(IXTETO.UI_Properties.WProperties.EPropertySelection.VisibleOnly)
        For Each pp In c_page.p_zParas
            If Not pp.p_bIsHiddenFromView Then
                Dim cFormatter As IXTETO.general.CFormatter
                cFormatter = pp.m_PropertyDef.m_formatter
                ' Converts the stored value back into edit form so the formatter can judge it as
                ' if it had just been typed.
                cFormatter.GetEditValueFromObject(pp.m_value, EditValue)
                If sError = "" Then
                    If Not cFormatter.IsEditValueOK(EditValue, sError) Then
                        ' A formatter failure with its own message stops at once; a failure
                        ' without one gets the generic text, and the check after the If ends the
                        ' loop.
                        If sError <> "" Then Exit For
                        sError = "Property formatting error."
                    Else
                        If sError = "" Then
                            For Each ps In m_zTargets
                                sError = ps.IsPropertyValueOk(m_env, pp.m_PropertyDef.m_idProperty, pp.m_value, propList)
                                If sError <> "" Then Exit For
                            Next 'ps
                        End If
                    End If
                End If
            End If
            If sError <> "" Then Exit For
        Next 'pp
        If sError = "" Then sError = CheckWholeObject()
        Return sError
    End Function

#Region " Make List of Properties "
    ''' <summary>
    ''' MakeListOfProperties tests only for All, so Proposed selects the same visible paragraphs as
    ''' VisibleOnly.
    ''' </summary>
    Friend Enum EPropertySelection
        VisibleOnly
        All
        Proposed
    End Enum
    Friend Function MakeListOfProperties( _
        ByVal PropertySelection As EPropertySelection, _
        Optional ByVal idpropProposed As Int32 = -1, _
        Optional ByVal valueProposed As Object = Nothing) As Collection
        Dim pp As IXTETO.UI_Properties.CPara_Property
        Dim PropList As New Collection
        Dim V As Object

        For Each pp In p_zParas
            If PropertySelection = EPropertySelection.All Or Not pp.p_bIsHiddenFromView Then
                V = pp.m_value
                If idpropProposed = pp.m_PropertyDef.m_idProperty Then V = valueProposed
                ' Keyed by the property id as a string; Collection.Add throws on a repeated key,
                ' but AddTarget keeps one paragraph per id, so keys stay unique.
                PropList.Add(New IXTETO.Properties.CProperty(pp.m_PropertyDef, V), pp.m_PropertyDef.m_idProperty.ToString)
            End If
        Next 'pp
        Return PropList
    End Function 'MakeListOfProperties

#End Region
#End Region

#Region " Property Change "
    ''' <summary>
    ''' These flags are set from EPropWinFlags in Init.
    ''' </summary>
    Private m_bAutoUpdateTargets As Boolean = False
    Private m_PageStyle As EPageStyle = EPageStyle.Controls
    Friend m_bContinuousCheck As Boolean = False
    Friend m_bObjectCreationMode As Boolean = False
    Private m_sChangeRejectionMessage As String = ""
    Friend Event Event_PropertyValueChangedByUser As IXTETO.general.EventType_NoArgs
    Private Sub OnPropertyValueChangedByUser(ByVal e As EventArgs)
        RaiseEvent Event_PropertyValueChangedByUser(Me, e)
    End Sub


    ''' <summary>
    ''' Called for each edit phase. While validating, the proposed value is checked by every target
    ''' against the visible list with the proposal substituted. With continuous checking, the whole
    ''' object is also checked. Targets are skipped in object creation mode. m_bOK becomes true
    ''' exactly when no error text remains. On Final or Interim, the value is pushed to targets if
    ''' auto-update is on. Then listeners are notified, dependent properties may show or hide, and
    ''' the title is refreshed in case the name changed.
    ''' </summary>
    Friend Function Event_ParaProp_EditFinsihed(ByVal pp As CPara_Property, ByVal e As IXTETO.UI_General.CEventArgs_EditFinished) As Boolean
        Dim ps As IXTETO.Properties.IPropTarget

        If e.m_Finality = IXTETO.UI_General.EFinality.Validating Then
            'Check new property value
            If m_sChangeRejectionMessage <> "" Then
                e.m_sError = m_sChangeRejectionMessage
            Else
                Dim idProperty As Int32 = pp.p_idProperty

                If Not m_bObjectCreationMode Then
                    Dim propList As Collection
                    propList = MakeListOfProperties(IXTETO.UI_Properties.WProperties.EPropertySelection.VisibleOnly, pp.p_idProperty, e.m_valueProposed)
                    For Each ps In m_zTargets
                        e.m_sError = ps.IsPropertyValueOk(m_env, pp.p_idProperty, e.m_valueProposed, propList)
                        If e.m_sError <> "" Then Exit For 'first error stops the error checking.
                    Next
                    If m_bContinuousCheck And e.m_sError = "" Then
                        'The property value at the target may not be right.
                        e.m_sError = CheckWholeObject(pp.p_idProperty, e.m_valueProposed)
                    End If
                End If
            End If
            e.m_bOK = e.m_sError = ""
        ElseIf e.m_Finality = IXTETO.UI_General.EFinality.Final Or e.m_Finality = IXTETO.UI_General.EFinality.Interimn Then
            If m_bAutoUpdateTargets Then
                SetPropertyInTagets(pp.p_idProperty, pp.m_value)
            End If
            OnPropertyValueChangedByUser(New System.EventArgs)
            ReviewPropertyVisibility()
            ReSetName()
        End If
        Return e.m_bOK
    End Function
    Private Sub SetPropertyInTagets(ByVal idProperty As Int32, ByVal value As Object)
        Dim ps As IXTETO.Properties.IPropTarget
        For Each ps In m_zTargets
            ps.SetPropertyValue(idProperty, value)
        Next
    End Sub

    ''' <summary>
    ''' Writes only visible properties, so dependents hidden by their host's value are never
    ''' applied; every target receives every visible value.
    ''' </summary>
    Friend Sub ApplyPropertiesToTargets()
        Dim ps As IXTETO.Properties.IPropTarget
        Dim prop As IXTETO.Properties.CProperty
        Dim propList As Collection

        propList = MakeListOfProperties(IXTETO.UI_Properties.WProperties.EPropertySelection.VisibleOnly)
        For Each ps In m_zTargets
            For Each prop In propList
                ps.SetPropertyValue(prop.p_idProperty, prop.m_value)
            Next 'prop
        Next 'ps
    End Sub

    ''' <summary>
    ''' Default property, so panel(id) gives the paragraph's current value; an unknown id trips the
    ''' assert and yields Nothing.
    ''' </summary>
    Default Friend ReadOnly Property p_value(ByVal idProperty As Int32) As Object
        Get
            Dim pp As CPara_Property
            pp = p_PropPara(idProperty)
            gAssert(pp IsNot Nothing, "")
            If pp IsNot Nothing Then Return pp.m_value
            Return Nothing
        End Get
    End Property
#End Region

#Region " Property Paragraph management "
    ''' <summary>
    ''' Table style drops page margins and hints; Controls style keeps a margin of 4 at top and
    ''' bottom.
    ''' </summary>
    Private Sub PrepPage(ByVal page As IXTETO.UI_Page.WPage_Paras)
        page.p_iMinimumDataWidth = 0
        page.m_bAreHintsVisible = False
        Dim zSplits As IXTETO.UI_Page.WPage_Paras.ESplits
        zSplits = IXTETO.UI_Page.WPage_Paras.ESplits.Yes
        If m_PageStyle = EPageStyle.Controls Then
            zSplits = IXTETO.UI_Page.WPage_Paras.ESplits.No
        End If
        page.SetGrid(Color.LightGray, IXTETO.UI_Page.WPage_Paras.EColSplitFlags.Visible)
        page.p_IsHintVisible = False
        page.p_IsNameVisible = False
        If m_PageStyle = EPageStyle.Table Then
            page.p_iBottomMargin = 0
            page.p_iTopMargin = 0
            page.p_bHints_Visible = False
        Else
            page.p_iBottomMargin = 4
            page.p_iTopMargin = 4
        End If
        page.Dock = DockStyle.Fill
    End Sub
    Dim m_env As IXTETO.calc.IEnv
    Dim m_store As IXTETO.Store.CStore

    ''' <summary>
    ''' The store doubles as the calculation environment used by every target check and
    ''' GetPropertyList call.
    ''' </summary>
    Public Sub Init(ByVal store As IXTETO.Store.CStore, ByVal Flags As EPropWinFlags)
        m_store = store
        m_env = store
        c_HelpPnl.Init(store)

        m_bAutoUpdateTargets = gIsSet(Flags, EPropWinFlags.AutoUpdateTarget)
        m_bContinuousCheck = gIsSet(Flags, EPropWinFlags.ContinuousWholeObjectCheck)

        If gIsSet(Flags, EPropWinFlags.TableStyle) Then
            m_PageStyle = EPageStyle.Table
        Else
            m_PageStyle = EPageStyle.Controls
        End If

        m_bObjectCreationMode = gIsSet(Flags, EPropWinFlags.ObjectCreationMode)

        If gIsSet(Flags, EPropWinFlags.HideTitle) Then
            c_lblTitle.Height = 0
        End If

        'create a property page
        c_page = New IXTETO.UI_Page.WPage_Paras(store, "", "", System.Windows.Forms.BorderStyle.None)
        PrepPage(c_page)
        c_pnlProperties.DockPadding.All = 4
        c_pnlProperties.Controls.Add(c_page)

        ' Names the new page straight away if this panel already has a window name.
        SetPageWinName()

    End Sub 'Init
    ''' <summary>
    ''' Drops all targets and paragraphs, so AddTarget can start again from an empty page.
    ''' </summary>
    Friend Sub Clear()
        m_zTargets = New Collection
        If Not c_page Is Nothing Then 'When the program closes, c_page is sometimes already nothing.
            c_page.ClearParagraphs()
        End If
        c_lblTitle.Text = ""
        c_wlblHint.Text = ""
    End Sub

    ''' <summary>
    ''' Linear search by id; returns Nothing when no paragraph has that id.
    ''' </summary>
    Friend ReadOnly Property p_PropPara(ByVal idProperty As Int32) As CPara_Property
        Get
            Dim pp As CPara_Property
            For Each pp In c_page.p_zParas
                If pp.p_idProperty = idProperty Then Return pp
            Next 'pp
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Supplies the title text, re-read after every final or interim edit.
    ''' </summary>
    Dim m_psName As IXTETO.Properties.IPropTarget
    Friend Sub SetName(ByVal ps As IXTETO.Properties.IPropTarget)
        m_psName = ps
        ReSetName()
    End Sub
    Private Sub ReSetName()
        If Not m_psName Is Nothing Then c_lblTitle.Text = m_psName.GetName(IXTETO.Properties.ENameSize.Full)
    End Sub
    ''' <summary>
    ''' Paragraphs are shared across targets by property id. Example: target A with ids 1,2 and
    ''' target B with ids 2,3 give paragraphs 1,2,3, and paragraph 2 receives ApplyProperty from
    ''' both. In object creation mode, properties marked hide-during-creation get no paragraph
    ''' unless an earlier target already created one.
    ''' </summary>
    Friend Sub AddTarget(ByVal Ps As IXTETO.Properties.IPropTarget)
        Dim pp As CPara_Property
        Dim propList As Collection
        Dim prop As Properties.CProperty

        m_zTargets.Add(Ps)
        propList = Ps.GetPropertyList(m_env)
        For Each prop In propList
            pp = p_PropPara(prop.p_idProperty)
            If pp Is Nothing Then
                'create property paragraph--only if it is not going to be a hidden property.
                If Not m_bObjectCreationMode Or Not prop.m_PropertyDef.p_bHideDuringCreation Then
                    pp = New CPara_Property(m_store, Me)
                    c_page.AddParagraph(pp, Nothing)
                End If
            End If
            If Not pp Is Nothing Then pp.ApplyProperty(prop)
        Next
        ReviewPropertyVisibility()
        c_HelpPnl.ClearHelpLinks()
        Reformat()

    End Sub 'AddTarget


    Public ReadOnly Property p_zParas() As Collection
        Get
            Return c_page.p_zParas
        End Get
    End Property

    ''' <summary>
    ''' A nonzero dependency host id makes a paragraph visible only while the host's value equals
    ''' the dependency value, as the host's formatter compares them. Example: host 5 holding "Yes"
    ''' and a dependency value "Yes" shows the paragraph; any other host value hides it. Id 0 means
    ''' always visible.
    ''' </summary>
    Private Sub ReviewPropertyVisibility()
        Dim pp As CPara_Property
        Dim ppHost As CPara_Property
        For Each pp In p_zParas
            If pp.m_PropertyDef.m_idDependancyPropertyHost Then
                ppHost = Me.p_PropPara(pp.m_PropertyDef.m_idDependancyPropertyHost)
                If ppHost.m_PropertyDef.m_formatter.IsSame(ppHost.m_value, pp.m_PropertyDef.m_DependancyValue) Then
                    pp.p_bIsHiddenFromView = False
                Else
                    pp.p_bIsHiddenFromView = True
                End If
            Else
                pp.p_bIsHiddenFromView = False
            End If
        Next 'pp
        If Not c_page Is Nothing Then c_page.ReFormatParagraphList()
    End Sub

    ''' <summary>
    ''' Each paragraph builds its edit control with this panel as owner; the page then relays the
    ''' list so the new controls are sized.
    ''' </summary>
    Friend Sub InitializeEditControls()
        Dim pp As CPara_Property
        For Each pp In c_page.p_zParas
            pp.SetupEditControl(Me)
        Next 'pp
        c_page.ReFormatParagraphList()
    End Sub
#End Region

#Region " Collect windows "
#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' A change in the preferred height of any of the three stacked controls shifts the others, so
    ''' the whole layout is redone.
    ''' </summary>
    Private Sub c_wlblHint_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_wlblHint.Event_PreferredHeightChanged
        Reformat()
    End Sub
    Private Sub c_lblTitle_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lblTitle.Event_PreferredHeightChanged
        Reformat()
    End Sub
    Private Sub c_HelpPnl_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_HelpPnl.Event_PreferredHeightChanged
        Reformat()
    End Sub
#End Region

End Class
End Namespace
