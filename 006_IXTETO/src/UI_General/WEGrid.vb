' A data grid base that serves the "ElementGrid" command manager, can show an optional "Manage
' Bindings" button in its bottom bar, and keeps a set of property ids bound as columns. Clicking
' the button opens a bind manager dialog for the row element type. On OK, the click handler
' rebuilds the id set, advances the database id cycle, asks the store to refresh and raises a view
' change. IsPdBound answers from that same set. During layout, DoPreRefactoring places the button
' after whatever the base class placed.
Namespace UI_General


Friend MustInherit Class WEGrid
    Inherits WDataGrid
    Private m_postionableManageBoundRows As UI_Page.CPositionable

    Protected WithEvents c_btnManageBindings As UI_Page.CTriButton

#Region "identity"

    ''' <summary>
    ''' Returns "DataGrid" when there is no named parent, otherwise appends the parent's label, e.g.
    ''' label "Orders" gives "DataGrid_Orders".
    ''' </summary>
    Public ReadOnly Property p_sName() As String
        Get
            If m_named_Parent Is Nothing Then Return "DataGrid"
            Return "DataGrid_" & m_named_Parent.p_sLabel
        End Get
    End Property
#End Region

#Region "Cmds and Rows"

    ''' <summary>
    ''' The manager is re-fetched whenever the repository changes. If the repository becomes
    ''' Nothing, the previous manager is kept.
    ''' </summary>
    Protected Overrides Sub OnCmdManagerReposatoryChanged()
        MyBase.OnCmdManagerReposatoryChanged()
        If m_CmdManager_Reposatory Is Nothing = False Then
            m_CmdManager = m_CmdManager_Reposatory.GetCmdManager("ElementGrid")
        End If
    End Sub

    Protected Overrides Sub event_LocallyActivated()
        MyBase.event_LocallyActivated()
        If Not m_CmdManager Is Nothing Then
            m_CmdManager.Enable(Me)
        End If
    End Sub

    Protected Overrides Sub DissableCmdManagers(ByVal Qualified As EQualified)
        ' With the Allways display policy, the manager stays enabled unless Qualified is No. Under
        ' any other policy, it is always disabled.
        If m_CmdManager Is Nothing = False AndAlso (m_StandardCmdManagerDisplayPolicy <> EStandardCmdManagerDisplayPolicy.Allways Or Qualified = EQualified.No) Then
            m_CmdManager.Dissable(Me)
        End If
    End Sub

#End Region

    Public Overrides Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean
        Return MyBase.Event_Closing(ReasonForClosure)
    End Function

    Public Overridable Sub SetEditMode(ByVal EditMode As EEditMode)
        m_EditMode = EditMode
    End Sub

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' The button's window name is the grid's name plus "." plus its caption, e.g.
        ' "Grid1.Manage Bindings".
        If Not c_btnManageBindings Is Nothing Then c_btnManageBindings.SetWinName(sWinName & "." & c_btnManageBindings.Text)
    End Sub


    Public Overrides Sub ClearWinName() 'overrides
        MyBase.ClearWinName()
        If Not c_btnManageBindings Is Nothing Then c_btnManageBindings.clearWinName()
    End Sub

    ''' <summary>
    ''' iRight is a running x position shared along the override chain. The base class places its
    ''' items first, then the button takes the current value, and iRight advances by the button
    ''' width plus a 4 pixel gap, e.g. 200 with width 120 gives 324.
    ''' </summary>
    Protected Overrides Sub DoPreRefactoring(ByRef iRight As Integer)
        MyBase.DoPreRefactoring(iRight)
        If Not m_postionableManageBoundRows Is Nothing Then
            m_postionableManageBoundRows.m_ptOffset.X = iRight
            iRight = iRight + (c_btnManageBindings.Width + 4)
        End If
    End Sub

    Public Sub AddColManagementButton(ByVal iRight As Integer, ByVal colorFace As Color, ByVal colorText As Color)
        ' Creating the button happens only once, so a later call ignores its position and colors.
        If c_btnManageBindings Is Nothing Then
            c_btnManageBindings = New UI_Page.CTriButton("Manage Bindings", g_fontButtons, colorFace, 120, "Adds a column to this table.", g_ivgButtons)
            c_btnManageBindings.ForeColor = colorText
            m_postionableManageBoundRows = AddBottomLeftButton(c_btnManageBindings, iRight, 4)
            c_btnManageBindings.p_bDim = False
            c_btnManageBindings.p_bTakesFocus = True
        End If
    End Sub

    Public Overridable ReadOnly Property p_etManaged() As Element.CElementType
        Get
            Return Nothing
        End Get
    End Property

    Private Sub c_btnManageBindings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnManageBindings.Click
        ' Nothing happens when no row element type is set.
        If Not p_etSetAsRow Is Nothing Then
            Dim dlg As New UI_IntegralDd.WGenericDlg_BindManager(m_store, p_etSetAsRow, m_zBoundPids, UI_IntegralDd.EPurpopse.Colomn)
            If dlg.GetResult(FindForm) = EGenericDlgResult.OK Then
                ' The collection is replaced rather than edited. Each id string serves as both
                ' item and key, which is what the Contains lookup in IsPdBound uses.
                m_zBoundPids = New Collection
                Dim cbind As UI_IntegralDd.CBindable
                For Each cbind In dlg.p_zBound
                    m_zBoundPids.Add(cbind.m_PropDef.p_id.ToString, cbind.m_PropDef.p_id.ToString)
                Next
                p_db.AdvanceIdCycle()
                m_store.OnUpdate_Val(general.ERecalculateInstruction.Refresh, Nothing)
                Event_ViewChanged()
            End If
        End If
    End Sub

    Public Sub New( _
    ByVal SessionManager As general.ISessionManager, _
    ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, _
    ByVal iNextPermanentColumnId As Integer, _
    ByVal DisplayStyle As EDisplayStyle)
        MyBase.New(SessionManager, StandardCmdManagerDisplayPolicy, iNextPermanentColumnId, DisplayStyle)
        m_weight = EWeight.Storage
        m_EditMode = EEditMode.Normal
        ' Starts empty, so IsPdBound returns False for every property until the dialog is
        ' confirmed.
        m_zBoundPids = New Collection
    End Sub

    Public Overridable Function IsPdBound(ByVal pd As calc.IPropDef) As Boolean
        Return m_zBoundPids.Contains(pd.p_id.ToString)
    End Function
End Class
End Namespace
