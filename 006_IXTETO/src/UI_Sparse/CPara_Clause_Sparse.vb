' Abstract paragraph clause that hosts one sparse grid control and passes many paragraph duties on
' to it. A subclass supplies the grid through SetGrid. SetGrid stores it in the WithEvents field,
' so the grid's filter, navigation and savable-view events reach this paragraph, then lays it out
' top-down and adds it to the control tree. After that, design and value updates, validation,
' printing, rendering, window naming, garbage marking and command-manager changes go to the grid,
' mostly combined with the base class behavior. Members that use c_main without a null check
' expect SetGrid to have run first.
Option Strict On
Option Explicit On 


Namespace UI_Sparse

    Friend MustInherit Class CPara_Clause_Sparse
        Inherits IXTETO.UI_Clause.CPara_Clause

#Region "Construction Etc."

        Public Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal sName As String, ByVal sHint As String, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
            ' The base receives the store and display style here; the name and hint are applied
            ' right after, and the height starts at 175.
            MyBase.New(store, 0, DisplayStyle)

            SetNameAndHint(sName, sHint)

            Me.Height = 175
        End Sub 'New

#End Region 'Construction Etc.

#Region "Grid"

        ''' <summary>
        ''' Declared WithEvents, so assigning it in SetGrid or Event_GridSet moves the Handles
        ''' bindings below to the new grid and away from the old one.
        ''' </summary>
        Private WithEvents c_main As WSparseGrid
        Private Sub c_main_Event_FilterConditionsMightHaveChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_main.Event_FilterConditionsMightHaveChanged
            ' A change to the grid's filter conditions asks the store to recalculate according to
            ' the user's policy.
            m_store.RecalculateAccordingToUserPolicy_val(False)
        End Sub
        Private Sub c_main_Event_Navigate(ByVal sender As Object, ByVal e As UI_General.CEventArgs_Navigate) Handles c_main.Event_Navigate
            ' Navigation raised by the grid is tagged as coming from an edit control before this
            ' paragraph raises it further.
            e.m_NavSource = UI_General.ENavSource.EditControl
            OnNavigate(e)
        End Sub
        Private Sub c_main_Event_SavableViewChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_main.Event_SavableViewChange
            ' The notice is dropped when the paragraph has no page parent yet.
            If (m_pageParent IsNot Nothing) Then
                m_pageParent.OnSavableViewChange()
            End If
        End Sub
        ''' <summary>
        ''' The grid is assigned to c_main first so its events are wired before layout. The grid
        ''' gets this paragraph as its named parent, and it becomes visible only once it is added to
        ''' Controls.
        ''' </summary>
        Public Overridable Sub SetGrid(ByVal sg As WSparseGrid)
            c_main = sg
            Me.SetLayout_Control(sg, UI_Clause.EParaLayout.TopDown, UI_Page.EParaLayoutFlags.None)
            sg.m_named_Parent = Me
            Me.Controls.Add(sg)
        End Sub 'SetGrid
        Public Overrides Sub ClearHost()
            If (c_main IsNot Nothing) Then
                c_main.ClearHost()
            End If
        End Sub 'ClearHost
        Public Overrides ReadOnly Property p_bMayHaveVerticalLayout() As Boolean
            Get
                Return True
            End Get
        End Property 'p_bMayHaveVerticalLayout
        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            ' Keeps the grid's font in step with the paragraph's font; this needs the grid to be
            ' set already.
            c_main.p_font = Me.Font
        End Sub 'OnFontChanged
        Public Overrides Sub SetViewEditMode(ByVal vem As UI_General.EViewEditMode)
            If (c_main Is Nothing) Then
                Return
            End If
            ' Chooses the grid's edit mode from the view/edit mode: No gives Normal, and every
            ' other value gives View.
            If (vem = UI_General.EViewEditMode.No) Then
                c_main.SetEditMode(UI_General.EEditMode.Normal)
            Else
                c_main.SetEditMode(UI_General.EEditMode.View)
            End If
        End Sub 'SetViewEditMode
        Public Overrides Sub Depopulate()
            MyBase.Depopulate()
            If (c_main IsNot Nothing) Then
                c_main.Depopulate()
            End If
        End Sub 'Depopulate
        ''' <summary>
        ''' Only swaps the event-bound grid; unlike SetGrid it does no layout, parenting or adding
        ''' to Controls.
        ''' </summary>
        Protected Sub Event_GridSet(ByVal sg As WSparseGrid)
            c_main = sg
        End Sub 'Event_GridSet
        Public Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As general.ETryOpenResult
            Dim tor As general.ETryOpenResult = general.ETryOpenResult.OK
            ' The grid updates its design first. Changed is passed ByRef, so the base sees the
            ' value the grid left in it.
            tor = c_main.UpdateDesign_try(ua, Changed)
            ' The base design update runs only when the grid succeeded and reported no change.
            ' Otherwise the grid's result is returned and the base is skipped.
            If (tor = general.ETryOpenResult.OK And Changed = UI_Page.EChanged.No) Then
                Return (MyBase.UpdateDesign_try(ua, Changed))
            Else
                Return (tor)
            End If
        End Function 'UpdateDesign_try
        Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
            Dim tor As general.ETryOpenResult
            ' Value updates go only to the grid; the base Update_try is not called.
            tor = c_main.UpdateValues_try(ua)
            Return (tor)
        End Function 'Update_try
        Public Overrides Sub Event_Selected()
            MyBase.Event_Selected()
        End Sub 'Event_Selected
        Public Overrides Sub Event_DeSelected()
            MyBase.Event_DeSelected()
        End Sub 'Event_DeSelected
        Friend Overrides Function MakeCheckState(ByVal PageStateBit As IXTETO.UI_Page.EPageStateBit) As TestScript.CCheckState
            Dim cs As TestScript.CCheckState = MyBase.MakeCheckState(PageStateBit)
            Return (cs)
        End Function 'MakeCheckState
        Friend Overrides Function PrintPage(ByVal PageContext As general.CPageContext, ByVal PrintPos As IXTETO.general.CPrintPos) As general.EPrintPrepState
            ' Printing uses the base printable-content routine with the grid as content and this
            ' paragraph's bottom gap.
            Return (MyBase.PrintPrintableContent(PageContext, PrintPos, c_main, Me.p_BottomGap))
        End Function 'PrintPage
        Friend Overrides Sub PrePrint(ByVal PrePrintCmd As IXTETO.general.EPrePrintCmd, ByVal PrePrintDetail As IXTETO.general.CPrePrintDetail)
            c_main.PrePrint(PrePrintCmd, PrePrintDetail)
        End Sub 'PrePrint
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' The grid's window name is derived from the paragraph's: for "P1" it becomes
            ' "P1.c_main".
            c_main.SetWinName(sWinName & ".c_main")
        End Sub 'SetWinName
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_main.ClearWinName()
        End Sub 'ClearWinName
        Friend Overrides ReadOnly Property p_controlPanel() As System.Windows.Forms.Control
            Get
                Return (c_main)
            End Get
        End Property 'p_controlPanel
        Friend Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
            Get
                Return (c_main.p_controlFocusTarget)
            End Get
        End Property 'p_controlFocusTarget
        Public Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
            c_main.Test_Validate(ua)
            MyBase.Test_Validate(ua)
        End Sub

        Friend Overrides Function p_bIsVallid(ByVal RequireParent As IXTETO.UI_Clause.ERequireParent) As Boolean
            ' An invalid grid makes the paragraph invalid before the base check runs.
            If Not c_main.p_bIsVallid() Then
                Return False
            End If
            Return (MyBase.p_bIsVallid(RequireParent))
        End Function 'p_bIsVallid

        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs)
            ' Only the grid is marked for this cycle; the base implementation is not called.
            c_main.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub

        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As general.EOffset)
            MyBase.Rennder(g, offset)
            ' With a Location offset the transform is shifted by this paragraph's position. The
            ' name, hint and grid then draw relative to it, and the same shift is undone
            ' afterwards.
            If (offset = general.EOffset.Location) Then
                g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If
            Me.RenderNameAndHint(g, general.EOffset.None)
            ' The grid draws with its own Location offset, so it lands at its position inside this
            ' paragraph.
            c_main.Rennder(g, general.EOffset.Location)
            If (offset = general.EOffset.Location) Then
                g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If
        End Sub

        ''' <summary>
        ''' Combines the host's type record id and this paragraph's id. For type id "T" and id 7 the
        ''' key is "T:7", and it is empty when there is no host.
        ''' </summary>
        Public Overridable ReadOnly Property p_sTotalViewKey() As String
            Get
                If (Me.p_eiidHost IsNot Nothing) Then
                    Return (p_eiidHost.p_sTypeRecId & ":" & Me.p_id.ToString)
                Else
                    Return ("")
                End If
            End Get
        End Property

        Friend Overrides Sub OnCmdManagementChanged()
            ' Passes the current command manager repository on to the grid whenever command
            ' management changes.
            c_main.SetCmdManamgerReposotory(Me.p_CmdMngr_Reposatory)
        End Sub 'OnCmdManagementChanged

#End Region 'Grid

    End Class 'CPara_Clause_Sparse

End Namespace 'IXTETO.UI_Sparse
