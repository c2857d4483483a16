' Displays one relational node as a bordered panel. The panel holds a name label, an
' expand/contract button and, while open, a list of sub-relationals with a panel of add and delete
' buttons. For each open node, every sub-relational whose reference resolves gets its own
' WRelational, placed as a sibling in this window's Parent container rather than inside it. Layout
' runs in two passes: RedoChildrensPositions works out virtual offsets bottom-up, then
' RepositionVirtualChildren applies them top-down, and RenderChildConnections draws elbow
' connectors between rows and child headers. SetState only records the state and tells the owning
' tree; EnsureState builds or disposes the list to match it. MakeRelationalTreeImg and
' ApplyRelationalTreeImg snapshot and restore open states and selections by short name.
Option Strict On
Option Explicit On 


Imports IXTETO.Properties
Imports IXTETO.general

Namespace UI_Properties
Partial Friend Class WRelational
    Inherits IXTETO.UI_Page.CMargined

    ''' <summary>
    ''' Declared for listeners, but the handlers here call the owning tree's methods directly
    ''' instead of raising these events.
    ''' </summary>
    Friend Event Event_PropertiesRequested As EventType_PropertiesRequested
    Friend Event Event_StateChanged As IXTETO.general.EventType_NoArgs

    Friend WithEvents c_lbSubs As CListBox_Relationals

    ''' <summary>
    ''' Passed to GetListOfAddPropmpts and then used both as the delete button's caption and to
    ''' recognise that button in c_pnlButtons_Event_BtnClick.
    ''' </summary>
    Private m_sDeletePrompt As String = ""
    ''' <summary>
    ''' Owning tree, which receives every notification (properties requests, state changes, focus
    ''' entry, review requests) and supplies the change-rejection message.
    ''' </summary>
    Private m_trParent As WRelationsTree
    Private m_Relational As IXTETO.Properties.IRelational
    Private m_RelationalState As ERelationalState
    ''' <summary>
    ''' Virtual layout: m_ivT and m_ivL are this window's offsets from its parent relational's
    ''' top-left. m_ivH and m_ivW are the height and width of this whole subtree, measured from this
    ''' window's own top-left.
    ''' </summary>
    Private m_ivT As Integer
    Friend m_ivH As Integer
    Private m_ivL As Integer
    Friend m_ivW As Integer

    ''' <summary>
    ''' When the node is closed there is no list, so a "NoList" marker sub-state is recorded in
    ''' place of the list's state.
    ''' </summary>
    Friend Function MakeCheckState() As TestScript.CCheckState
        Dim cs As TestScript.CCheckState = New TestScript.CCheckState("WRelational")
        If Not c_lbSubs Is Nothing Then
            cs.AddSubState(c_lbSubs.MakeCheckState())
        Else
            cs.AddSubState(New TestScript.CCheckState("NoList"))
        End If
        Return cs
    End Function

    ''' <summary>
    ''' The list is created lazily in EnsureState, so its name is set both here from SetWinName and
    ''' again when the list is built.
    ''' </summary>
    Private Sub SetSubListWinName()
        If Not Me.c_lbSubs Is Nothing Then c_lbSubs.SetWinName(Me.p_sWinName & ".SubList")
    End Sub
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_lblName.SetWinName(sWinName & ".Name")
        CType(c_btnState, IXTETO.general.CBtn).SetWinName(sWinName & ".btnState")
        c_pnlButtons.SetWinName(sWinName & ".pnlButtons")
        SetSubListWinName()

    End Sub
    ''' <summary>
    ''' The list is checked for Nothing because it only exists while the node is open.
    ''' </summary>
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_lblName.ClearWinName()
        CType(c_btnState, IXTETO.general.CBtn).ClearWinName()
        c_pnlButtons.ClearWinName()
        If Not Me.c_lbSubs Is Nothing Then
            c_lbSubs.ClearWinName()
        End If
    End Sub

    ''' <summary>
    ''' Label, state button and button panel stay hidden until Reformat positions them and makes
    ''' them visible.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.SetAllMargins(0)
        Me.SetBorder(1, System.Drawing.Color.Black)

        Me.c_lblName.Visible = False
        Me.c_btnState.Visible = False
        Me.c_pnlButtons.Visible = False
    End Sub
    ''' <summary>
    ''' m_Relational must be assigned before SetupButtons and ReviewNamePanelColor run, because both
    ''' read from it.
    ''' </summary>
    Friend Sub New(ByVal trParent As WRelationsTree, ByVal r As IXTETO.Properties.IRelational, ByVal RelationalState As ERelationalState)
        Me.New()
        gAssert(Not r Is Nothing)
        Me.m_trParent = trParent
        Me.m_Relational = r
        Me.m_RelationalState = RelationalState
        Me.c_lblName.BackColor = System.Drawing.Color.Empty
        Me.c_lblName.ForeColor = System.Drawing.Color.Empty
        SetupButtons()
        ReviewNamePanelColor()
    End Sub
    ''' <summary>
    ''' A non-empty message blocks every add and delete and is shown to the user instead.
    ''' </summary>
    Friend ReadOnly Property p_sChangeRejectionMessage() As String
        Get
            Return Me.m_trParent.m_sChangeRejectionMessage
        End Get
    End Property

    Friend ReadOnly Property p_sChangeRejectionHelpLink() As IXTETO.UI_General.CLinkDesc
        Get
            Return Me.m_trParent.m_linkdescChangeRejectionHelp
        End Get
    End Property

    ''' <summary>
    ''' Selecting the header quietly clears any list selection, so the header and a sub row are not
    ''' both shown as selected.
    ''' </summary>
    Friend Property p_bSelected() As Boolean
        Get
            Return Me.m_bSelected
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bSelected = Value
            ReviewNamePanelColor()

            If Not Me.c_lbSubs Is Nothing Then c_lbSubs.ClearSelectedQuietly()
        End Set
    End Property
    ''' <summary>
    ''' Selected and focused gives system caption colours; selected without focus gives light grey
    ''' on black; unselected uses the relational's own background and text colours.
    ''' </summary>
    Private Sub ReviewNamePanelColor()
        If Me.m_bSelected Then
            If Me.m_bActive Then
                c_lblName.BackColor = Color.FromKnownColor(KnownColor.ActiveCaption)
                c_lblName.ForeColor = Color.FromKnownColor(KnownColor.ActiveCaptionText)
            Else
                c_lblName.BackColor = Color.LightGray
                c_lblName.ForeColor = Color.Black

            End If
        Else
            c_lblName.BackColor = Me.m_Relational.p_Color(Properties.EColorType.BackGround)
            c_lblName.ForeColor = Me.m_Relational.p_Color(Properties.EColorType.text)
        End If
    End Sub
    ''' <summary>
    ''' Bottom of this subtree in the parent relational's coordinates: offset from the parent plus
    ''' the subtree height.
    ''' </summary>
    Friend ReadOnly Property p_iVB() As Integer
        Get
            Return Me.m_ivT + Me.m_ivH
        End Get
    End Property
    ''' <summary>
    ''' Right edge of this subtree in the parent relational's coordinates.
    ''' </summary>
    Friend ReadOnly Property p_iVR() As Integer
        Get
            Return Me.m_ivL + Me.m_ivW
        End Get
    End Property
    ''' <summary>
    ''' Y of the vertical middle of list row index, relative to this window. Example: row top 20 and
    ''' bottom 38 give 29, and with the list's top at 25 the result is 54. With no list, the Integer
    ''' default 0 is returned.
    ''' </summary>
    Default Friend ReadOnly Property p_iChildVAttachmentY(ByVal index As Integer) As Integer
        Get
            If Not Me.c_lbSubs Is Nothing Then
                Dim r As System.Drawing.Rectangle = c_lbSubs.GetItemRectangle(index)
                Return c_lbSubs.TopRelativeTo(Me) + CInt((r.Top + r.Bottom) / 2)

            End If
        End Get
    End Property
    ''' <summary>
    ''' Y of the vertical middle of the name label relative to this window; a child's connector line
    ''' ends at this height.
    ''' </summary>
    Friend ReadOnly Property p_iAttachY() As Integer
        Get
            Return GetTopOfControlRelativeToDistantRelative(Me, Me.c_lblName) + CInt((Me.c_lblName.Top + Me.c_lblName.Bottom) / 2)
        End Get
    End Property
    ''' <summary>
    ''' Applies the offsets from RedoChildrensPositions top-down. Children are siblings in the same
    ''' container, so each one's absolute position comes from this window's position plus its own
    ''' offset. Run it after RedoChildrensPositions.
    ''' </summary>
    Friend Sub RepositionVirtualChildren()
        If Not c_lbSubs Is Nothing Then

            For Each rc As CRelational_Child In c_lbSubs.items
                Dim child As WRelational = rc.m_relationalWindow
                If Not child Is Nothing Then
                    child.Left = Me.Left + child.m_ivL
                    child.Top = Me.Top + child.m_ivT
                    child.RepositionVirtualChildren()
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Post-order layout. Each child lays out its own subtree first and is then aligned so its
    ''' label middle sits level with its list row. It is pushed down whenever that would bring it
    ''' closer than 8 px to the previous sibling's subtree bottom.
    ''' </summary>
    Friend Sub RedoChildrensPositions()
        Dim iHeight As Integer
        Dim iWidth As Integer = Me.Width
        iHeight = Me.Height

        If Not Me.c_lbSubs Is Nothing Then
            Dim iLevel As Integer = 0
            Dim iLevelCount As Integer = 0
            Dim iBottom As Integer = 0
            Dim i As Integer = 0

            For Each rc As CRelational_Child In Me.c_lbSubs.items
                Dim child As WRelational = rc.m_relationalWindow
                If Not child Is Nothing Then
                    child.RedoChildrensPositions()
                    ' Example: row middle 54 and child attach 12 give m_ivT 42. If the previous
                    ' sibling's p_iVB was 60, iBottom is 68, so m_ivT becomes 68.
                    child.m_ivT = Me.p_iChildVAttachmentY(i) - child.p_iAttachY
                    If child.m_ivT < iBottom Then child.m_ivT = iBottom
                    iBottom = child.p_iVB + 8
                    If iHeight < child.p_iVB Then iHeight = child.p_iVB

                    ' A pushed-down child ends up with its label below its row. iLevel records the
                    ' longest run of consecutive pushed-down children, and each one in a run needs
                    ' its own vertical connector lane.
                    If Me.p_iChildVAttachmentY(i) < child.m_ivT + child.p_iAttachY Then
                        iLevelCount += 1
                        If iLevel < iLevelCount Then iLevel = iLevelCount
                    Else
                        iLevelCount = 0
                    End If
                End If
                i += 1

            Next

            For Each rc As CRelational_Child In Me.c_lbSubs.items
                Dim child As WRelational = rc.m_relationalWindow
                If Not child Is Nothing Then
                    ' Every child shares one left offset, leaving (iLevel+1)*8 px of lanes.
                    ' Example: iLevel 2 puts children 24 px right of this window.
                    child.m_ivL = Me.Width + (iLevel + 1) * 8
                    If iWidth < child.p_iVR Then iWidth = child.p_iVR
                End If
            Next
        End If

        ' The subtree size starts from this window's own size and only grows to cover the
        ' children.
        Me.m_ivH = iHeight
        Me.m_ivW = iWidth

    End Sub
    ''' <summary>
    ''' Draws in the shared container's coordinates. The point array and pen are Static, so they are
    ''' shared by every instance and call, and pen settings carry over from the previous connector.
    ''' </summary>
    Friend Sub RenderChildConnections(ByVal g As System.Drawing.Graphics)
        If Not Me.c_lbSubs Is Nothing Then
            Static gPoints(3) As System.Drawing.Point
            Static gPen As New System.Drawing.Pen(Color.Black)
            Dim i As Integer = 0
            Dim iLevelCount As Integer = 0
            For Each rc As CRelational_Child In Me.c_lbSubs.items
                Dim child As WRelational = rc.m_relationalWindow
                If Not child Is Nothing Then
                    ' Aggregate references are dashed 1 px, composite references solid 3 px, and
                    ' primitive references solid 1 px.
                    Select Case rc.m_Relational.GetRefType
                        Case ERefType.Agrigate
                            gPen.DashStyle = Drawing2D.DashStyle.Dash
                            gPen.Width = 1
                        Case ERefType.Composite
                            gPen.DashStyle = Drawing2D.DashStyle.Solid
                            gPen.Width = 3
                        Case ERefType.Primitive
                            gPen.DashStyle = Drawing2D.DashStyle.Solid
                            gPen.Width = 1
                    End Select

                    Dim midY As Integer = Me.Top + Me.p_iChildVAttachmentY(i)
                    Dim childy As Integer = child.Top + child.p_iAttachY

                    Dim midX As Integer
                    ' A child below its row gets a vertical segment in a staggered lane left of
                    ' the child, matching the gap reserved in RedoChildrensPositions. Example:
                    ' child.Left 224 puts the first lane at 216 and the second at 208. Otherwise
                    ' the vertical sits halfway between the two windows.
                    If childy > midY Then
                        midX = child.Left - (iLevelCount + 1) * 8
                        iLevelCount += 1
                    Else
                        midX = CInt((Me.Right + child.Left) / 2)
                        iLevelCount = 0
                    End If
                    ' Four points trace right from this window's edge at the row height, down or
                    ' up at midX, then right into the child's label middle.
                    gPoints(0).X = Me.Right
                    gPoints(0).Y = midY
                    gPoints(1).X = midX
                    gPoints(1).Y = midY
                    gPoints(2).X = midX
                    gPoints(2).Y = childy
                    gPoints(3).X = child.Left
                    gPoints(3).Y = childy

                    g.DrawLines(gPen, gPoints)
                    child.RenderChildConnections(g)
                End If
                i += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Forwards straight to the owning tree rather than raising Event_PropertiesRequested.
    ''' </summary>
    Protected Overridable Sub OnPropertiesRequested(ByVal p As IXTETO.Properties.IPropTarget)
        Me.m_trParent.Event_PropertiesRequestedByRelationalWindow(p)
    End Sub
    Protected Overridable Sub OnRelationalWindowStateChanged()
        Me.m_trParent.Event_RelationalWindowStateChanged()
    End Sub
    ''' <summary>
    ''' Adds one enabled button per add prompt, then the delete button last. The delete button
    ''' starts disabled until a deletable sub row is selected.
    ''' </summary>
    Private Sub SetupButtons()
        Dim zs As Collection = m_Relational.GetListOfAddPropmpts(Me.m_sDeletePrompt)
        Dim s As String = Nothing
        For Each s In zs
            c_pnlButtons.AddButton(s, CButtonPanel.EInitialEnableState.Enabled)


        Next

        Me.c_pnlButtons.AddButton(Me.m_sDeletePrompt, CButtonPanel.EInitialEnableState.Dissabled)

    End Sub
    Friend ReadOnly Property p_Relational() As IXTETO.Properties.IRelational
        Get
            Return Me.m_Relational
        End Get
    End Property
    ''' <summary>
    ''' Deletable only when the selected sub lacks flag 1 and this relational lacks flag 2, as
    ''' tested by gIsSet. It needs an existing list with a selection.
    ''' </summary>
    Private Function IsSelectedRelationalDeletable() As Boolean
        Dim b As Boolean = Not gIsSet(CInt(Me.c_lbSubs.GetSelectedRelational.RelationalFlags), 1)
        b = b And Not gIsSet(CInt(Me.m_Relational.RelationalFlags), 2)

        Return b
    End Function
    ''' <summary>
    ''' Flag 4 on this relational blocks adding subs.
    ''' </summary>
    Private Function IsAddable() As Boolean
        Return Not (gIsSet(CInt(Me.m_Relational.RelationalFlags), 4))
    End Function
    ''' <summary>
    ''' With a sub row selected, the delete button follows its deletability and that sub's
    ''' properties are requested. With no selection, delete is disabled.
    ''' </summary>
    Private Sub c_lbSubs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lbSubs.Event_SelectedIndexChanged
        If Not Me.c_lbSubs.GetSelectedRelational Is Nothing Then
            Me.c_pnlButtons.SetButtonEnable(Me.m_sDeletePrompt, IsSelectedRelationalDeletable)
            Me.OnPropertiesRequested(Me.c_lbSubs.GetSelectedRelational)
        Else
            Me.c_pnlButtons.SetButtonEnable(Me.m_sDeletePrompt, False)
        End If

    End Sub
    ''' <summary>
    ''' Finds an item by reference identity, not by name. The index starts at 1 because Collection
    ''' is one-based, and the method returns at once after Remove so enumeration does not go on over
    ''' the changed collection. Only the first match is removed; Nothing means no match.
    ''' </summary>
    Friend Function GetRelationalFromOfRelationChildrenAndRemoveIt(ByVal r As IXTETO.Properties.IRelational, ByVal zrc As Collection) As CRelational_Child
        Dim i As Integer = 1
        For Each rc As CRelational_Child In zrc
            If rc.m_Relational Is r Then
                zrc.Remove(i)
                Return rc
            Else
                i += 1
            End If
        Next
        Return Nothing
    End Function
    Friend Sub CloseRelationalWindow(ByVal rc As CRelational_Child)
        rc.ClearRelatoinalWindow()
    End Sub

    ''' <summary>
    ''' Matches by short name and returns the first hit, or Nothing when the node is closed or no
    ''' name matches.
    ''' </summary>
    Friend Function GetRelationChild(ByVal sName As String) As CRelational_Child
        If Not c_lbSubs Is Nothing Then
            For Each rc As CRelational_Child In c_lbSubs.items
                If rc.m_Relational.GetName(IXTETO.Properties.ENameSize.LastOnly) = sName Then
                    Return rc
                End If

            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The header's own selection is recorded only when no sub row is selected. Each open child is
    ''' recursed into and its snapshot is tagged with its short name so ApplyRelationalTreeImg can
    ''' match it.
    ''' </summary>
    Friend Function MakeRelationalTreeImg() As CRelationalTreeImg
        Dim rti As New CRelationalTreeImg()
        rti.m_RelationalState = Me.m_RelationalState

        If Not Me.c_lbSubs Is Nothing Then
            If Not c_lbSubs.SelectedItem Is Nothing Then
                rti.m_sSelectedSubRelational = c_lbSubs.SelectedItem.ToString
            Else
                rti.m_bThisSelected = Me.p_bSelected
            End If

            Dim r As CRelational_Child
            For Each r In c_lbSubs.items
                If Not r.m_relationalWindow Is Nothing Then
                    Dim rti2 As CRelationalTreeImg = r.m_relationalWindow.MakeRelationalTreeImg
                    rti2.m_sName = r.m_Relational.GetName(IXTETO.Properties.ENameSize.LastOnly)
                    rti.m_zSubRleationals.Add(rti2)
                End If
            Next
        Else
            rti.m_bThisSelected = Me.p_bSelected
        End If
        Return rti

    End Function

    ''' <summary>
    ''' SetState is called only on a real change, because it notifies the tree. Children are matched
    ''' by name, and names with no current child window are skipped. Children are restored before
    ''' this node's own selection is reapplied.
    ''' </summary>
    Friend Sub ApplyRelationalTreeImg(ByVal rti As CRelationalTreeImg)
        If Me.m_RelationalState <> rti.m_RelationalState Then Me.SetState(rti.m_RelationalState)

        Dim rc As CRelational_Child
        Dim r1 As CRelationalTreeImg
        For Each r1 In rti.m_zSubRleationals
            rc = GetRelationChild(r1.m_sName)
            If Not rc Is Nothing AndAlso Not rc.m_relationalWindow Is Nothing Then
                rc.m_relationalWindow.ApplyRelationalTreeImg(r1)

            End If

        Next

        If rti.m_bThisSelected Then
            Me.m_trParent.Event_PropertiesRequestedByRelationalWindow(Me.m_Relational)
            IXTETO.general.modGeneral.FocusOn(Me)
        ElseIf rti.m_sSelectedSubRelational <> "" Then
            c_lbSubs.SetSelectedDisplayItem(rti.m_sSelectedSubRelational)
        End If

    End Sub
    ''' <summary>
    ''' Reconciles the list with m_Relational.GetSubList, keeping existing items and their windows
    ''' where possible. It expects a Parent and the Open state.
    ''' </summary>
    Private Sub EnsureApplied()


        gAssert(Not Parent Is Nothing)
        gAssert(Me.m_RelationalState = IXTETO.Properties.ERelationalState.Open)
        If Me.m_RelationalState = IXTETO.Properties.ERelationalState.Open Then
            gAssert(Not c_lbSubs Is Nothing)

            Dim rc As CRelational_Child = Nothing
            ' A copy of the current items. Each sub that is found gets removed from it, so
            ' whatever is left afterwards is stale.
            Dim zrc As New Collection
            For Each rc In c_lbSubs.items
                zrc.Add(rc)
            Next

            Dim r As IXTETO.Properties.IRelational
            For Each r In m_Relational.GetSubList

                rc = Nothing
                rc = GetRelationalFromOfRelationChildrenAndRemoveIt(r, zrc)
                If rc Is Nothing Then
                    rc = c_lbSubs.AddRelationalChild(r)
                End If
                Dim actualChild As Properties.IRelational = r.GetRef
                If Not actualChild Is Nothing Then
                    ' A window showing a different target than the sub now refers to is closed,
                    ' and a fresh one is made below.
                    If Not rc.m_relationalWindow Is Nothing AndAlso Not rc.m_relationalWindow.m_Relational Is actualChild Then
                        CloseRelationalWindow(rc)
                    End If
                    If rc.m_relationalWindow Is Nothing Then
                        ' New child windows start Closed and hidden while they are attached to
                        ' this window's Parent under its name, then shown.
                        Dim w As New WRelational(m_trParent, actualChild, ERelationalState.Closed)
                        w.Visible = False
                        rc.SetRelationalWindow(w, Me.Parent, Me.p_sWinName)
                        w.Visible = True
                    End If
                ElseIf Not rc.m_relationalWindow Is Nothing Then
                    CloseRelationalWindow(rc)
                End If
                If Not rc.m_relationalWindow Is Nothing Then
                    ' Recurses, so the whole visible subtree is brought up to date.
                    rc.m_relationalWindow.EnsureState()
                End If
            Next
            ' Stale items lose their windows and are removed from the list.
            For Each rc In zrc
                If Not rc.m_relationalWindow Is Nothing Then
                    CloseRelationalWindow(rc)
                End If
                Me.c_lbSubs.items.Remove(rc)
            Next
            c_lbSubs.Invalidate()
        Else
            gAssert(c_lbSubs Is Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the label text and colours from the relational, replacing any selection colouring,
    ''' and enables add buttons according to IsAddable.
    ''' </summary>
    Friend Sub EnsureState()
        CType(Me.c_lblName, System.Windows.Forms.Label).Text = Me.m_Relational.GetName(IXTETO.Properties.ENameSize.LastOnly)
        c_lblName.BackColor = m_Relational.p_Color(Properties.EColorType.BackGround)
        c_lblName.ForeColor = m_Relational.p_Color(Properties.EColorType.text)

        Dim zs As Collection = m_Relational.GetListOfAddPropmpts(Me.m_sDeletePrompt)
        ' A Nothing prompt collection is treated as empty.
        If zs Is Nothing Then zs = New Collection

        Dim s As String
        For Each s In zs
            c_pnlButtons.SetButtonEnable(s, Me.IsAddable)
        Next

        ' Closed: child windows are detached, then the list is removed, unnamed, disposed and
        ' dropped.
        If Me.m_RelationalState = ERelationalState.Closed Then
            If Not c_lbSubs Is Nothing Then
                Me.UnApplyChildren()
                Me.Controls.Remove(c_lbSubs)
                c_lbSubs.ClearWinName()
                c_lbSubs.Dispose()
                c_lbSubs = Nothing
            End If
            Me.c_pnlButtons.Visible = False

            c_btnState.p_Indictaion = IXTETO.UI_General.CBtn_Expander.EIndication.Expand
        Else
            ' Open: the list is built on first need, with a background lightened from the
            ' relational's colour. The button panel takes the same colour.
            If c_lbSubs Is Nothing Then
                Me.c_pnlButtons.Visible = False
                c_lbSubs = New CListBox_Relationals()
                c_lbSubs.p_BorderStyle = System.Windows.Forms.BorderStyle.None
                c_lbSubs.Visible = False
                c_lbSubs.p_bGrid = True
                c_lbSubs.p_iLeftMargin = 10
                c_lbSubs.p_HeightMultiplier = 1.5
                c_lbSubs.p_InactiveSelectionColorMode = IXTETO.general.CListBox.EInactiveSelectionColorMode.Grey
                c_lbSubs.BackColor = IXTETO.general.modGeneral.Lighten(m_Relational.p_Color(Properties.EColorType.BackGround), 0.8)
                SetSubListWinName()


                Me.c_pnlButtons.BackColor = c_lbSubs.BackColor
                Me.Controls.Add(Me.c_lbSubs)

            End If
            Me.EnsureApplied()
            c_btnState.p_Indictaion = IXTETO.UI_General.CBtn_Expander.EIndication.Contract

        End If
        ' Reformat runs before the list and panel are made visible, so they appear at their final
        ' positions.
        Me.Reformat()
        If Not c_lbSubs Is Nothing Then
            c_lbSubs.Visible = True
            c_pnlButtons.Visible = True
        End If


    End Sub
    ''' <summary>
    ''' Width is the largest of label text width + 50, list preferred width + 10, and 150. Example:
    ''' text 80 gives 130, a list preference of 160 gives 170, so the width is 170.
    ''' </summary>
    Friend Overrides Sub Reformat()
        MyBase.Reformat()
        Dim g1 As System.Drawing.Graphics = Me.c_lblName.CreateGraphics()
        Dim i As Integer = CInt(g1.MeasureString(CType(c_lblName, System.Windows.Forms.Label).Text, c_lblName.Font).Width) + 50
        g1.Dispose()
        If Not c_lbSubs Is Nothing Then
            Dim j As Integer = Me.c_lbSubs.p_iPreferredWidth + 10
            If i < j Then i = j
        End If
        If i < 150 Then i = 150
        Me.Width = i
        Me.c_lblName.Location = New System.Drawing.Point(Me.p_LeftEdge, Me.p_TopEdge)
        c_lblName.Width = p_HGap
        c_lblName.Visible = True
        c_btnState.Visible = True
        ' A closed node is just the label plus overhead, and the button panel is moved far off to
        ' the right instead of being hidden.
        If Me.m_RelationalState = ERelationalState.Closed Then
            Me.Height = Me.c_lblName.Height + p_VOverhead
            Me.c_pnlButtons.Left = 10000
        Else
            ' An open node stacks label, list and button panel, and its height ends below the
            ' panel.
            Me.c_lbSubs.Size = New System.Drawing.Size(p_HGap, Me.c_lbSubs.p_iPreferredHeight + 2)

            Me.c_lbSubs.Location = New System.Drawing.Point(p_LeftEdge, Me.c_lblName.Bottom + 1)
            Me.c_pnlButtons.Width = p_HGap
            Me.c_pnlButtons.Location = New System.Drawing.Point(p_LeftEdge, c_lbSubs.Bottom)
            Me.Height = c_pnlButtons.Bottom + p_BottomGap
            c_pnlButtons.Visible = True


        End If
        ' Pins the state button 4 px in from the top-right of its container.
        Me.c_btnState.Location = New System.Drawing.Point(Me.c_btnState.Parent.DisplayRectangle.Width - (Me.c_btnState.Width + 4), 4)
    End Sub
    ''' <summary>
    ''' Draws the separator line under the name label across the full width.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If Not Me.c_lblName Is Nothing Then
            Dim i As Integer = Me.c_lblName.Bottom
            Using p As New System.Drawing.Pen(System.Drawing.Color.Black)
                e.Graphics.DrawLine(p, 0, i, Me.Width, i)
            End Using
        End If

    End Sub
    ''' <summary>
    ''' Detaches every child window but keeps the list rows.
    ''' </summary>
    Friend Sub UnApplyChildren()
        If Not c_lbSubs Is Nothing Then
            For Each rc As CRelational_Child In c_lbSubs.items

                If Not rc.m_relationalWindow Is Nothing Then
                    rc.ClearRelatoinalWindow()
                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' Needs the list to exist, which is only while the node is open.
    ''' </summary>
    Public ReadOnly Property p_SelectedSubRelational() As IXTETO.Properties.IRelational
        Get
            Return c_lbSubs.GetSelectedRelational()
        End Get
    End Property

    ''' <summary>
    ''' Requests this node's properties, then toggles the state. SetState only records it;
    ''' rebuilding happens in EnsureState.
    ''' </summary>
    Private Sub c_btnState_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnState.Evant_Clicked
        Me.m_trParent.Event_PropertiesRequestedByRelationalWindow(Me.m_Relational)
        If m_RelationalState = ERelationalState.Closed Then
            SetState(ERelationalState.Open)
        Else
            SetState(ERelationalState.Closed)
        End If


    End Sub
    Friend Sub SetState(ByVal RelationalState As ERelationalState)
        Me.m_RelationalState = RelationalState
        OnRelationalWindowStateChanged()

    End Sub


    ''' <summary>
    ''' Clearing the list selection only when focus succeeds leaves the header as the single
    ''' selection.
    ''' </summary>
    Private Sub c_lblName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lblName.Click
        Me.m_trParent.Event_PropertiesRequestedByRelationalWindow(Me.m_Relational)
        If IXTETO.general.modGeneral.FocusOn(Me) Then
            If Not Me.c_lbSubs Is Nothing Then c_lbSubs.ClearSelectedQuietly()
        End If

    End Sub

    Private Sub c_pnlButtons_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_pnlButtons.Click
        m_trParent.Event_PropertiesRequestedByRelationalWindow(Me.m_Relational)
        IXTETO.general.modGeneral.FocusOn(Me)

    End Sub

#Region " Focus and selection "
    ''' <summary>
    ''' m_bSelected is set from outside through p_bSelected. m_bActive follows focus entering and
    ''' leaving this window, and both feed ReviewNamePanelColor.
    ''' </summary>
    Private m_bSelected As Boolean = False
    Private m_bActive As Boolean = False
    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)
        m_bActive = True
        m_trParent.Event_RelationEntered(Me)
        ReviewNamePanelColor()
    End Sub
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        Me.c_lblName.Refresh()

        m_bActive = False
        ReviewNamePanelColor()
    End Sub
#End Region
    ''' <summary>
    ''' Both branches request this node's properties first and honour the rejection message. Delete
    ''' passes the selected sub's short name. After an add, the returned name, if non-empty, is
    ''' selected once the tree has been told to review.
    ''' </summary>
    Private Sub c_pnlButtons_Event_BtnClick(ByVal sender As Object, ByVal e As CEventArgs_BtnName) Handles c_pnlButtons.Event_BtnClick

        If e.m_sPrompt = Me.m_sDeletePrompt Then
            m_trParent.Event_PropertiesRequestedByRelationalWindow(Me.m_Relational)
            If Me.p_sChangeRejectionMessage <> "" Then
                IXTETO.UI_General.modUI_General.MyMsgBox(p_sChangeRejectionMessage, MsgBoxStyle.OkOnly, "Unable to change this item.")
            Else
                If Not p_SelectedSubRelational Is Nothing AndAlso IsSelectedRelationalDeletable() Then
                    Me.m_Relational.DeleteSub(Me.p_SelectedSubRelational.GetName(IXTETO.Properties.ENameSize.LastOnly), Me.FindForm)
                    Me.m_trParent.Event_RelationalsNeedReviewing()
                End If

            End If
        Else
            m_trParent.Event_PropertiesRequestedByRelationalWindow(Me.m_Relational)
            If Me.p_sChangeRejectionMessage <> "" Then
                IXTETO.UI_General.modUI_General.MyMsgBox(p_sChangeRejectionMessage, MsgBoxStyle.OkOnly, "Unable to change this item.")
            Else
                If Me.IsAddable Then
                    Dim s As String = m_Relational.AddNewSub(e.m_sPrompt, Me.FindForm)
                    Me.m_trParent.Event_RelationalsNeedReviewing()
                    If Not s Is Nothing AndAlso s <> "" Then
                        c_lbSubs.SetSelectedDisplayItem(s)
                    End If
                End If
            End If
        End If
    End Sub
End Class
End Namespace
