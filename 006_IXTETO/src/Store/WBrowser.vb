' A panel that puts an element tree view above a label showing the current selection, and passes
' the tree's events on to its own listeners. When the selected element changes, the apparent
' element's reference is shown, in bold when it passes the selectable-type test. When the selected
' path changes, the path is shown in regular weight. Both changes then raise
' Event_SelectionChanged, and a disconnection in the tree raises Event_Disconnected. Format lays
' the two controls out and runs on every resize.
Namespace Store
    Friend Class WBrowser
        Inherits UI_Page.CMargined

        Private WithEvents c_TreeView As UI_NodeTree.CTreeView_eiid
        Friend c_lbSelected As New general.CLabel

        'Managed By Nodes.
        Private m_etSelectable As Element.CElementType
        ''' <summary>
        ''' This is set from the tree's element-selection event and read through the selection
        ''' properties below.
        ''' </summary>
        Private m_eiidSelected As Element.CEIID
        Friend m_rcldSelected As CRecursiveCompListDef

        Public Event Event_SelectionChanged As general.EventType_NoArgs
        Public Event Event_Disconnected As general.EventType_NoArgs
        Friend Sub ClearNodeTree()
            c_TreeView.ClearNodeTree()
        End Sub


        Public Overrides Overloads Sub ClearWinName()
            MyBase.ClearWinName()
            c_lbSelected.ClearWinName()
            c_TreeView.ClearWinName()
        End Sub
        Public Overrides Overloads Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' The child controls get names built from this panel's name, with ".Selected" or
            ' ".Tree" added.
            c_lbSelected.SetWinName(sWinName & ".Selected")
            c_TreeView.SetWinName(sWinName & ".Tree")
        End Sub

        Public Overridable Sub OnDisconnected()
            RaiseEvent Event_Disconnected(Me, New System.EventArgs)
        End Sub

        Protected Overridable Sub OnSelectionChanged(ByVal e As EventArgs)
            RaiseEvent Event_SelectionChanged(Me, e)
        End Sub


        Public Sub New(ByVal store As CStore, ByVal eiidRoot As Element.CEIID, ByVal etSelectable As Element.CElementType)
            m_store = store
            m_etSelectable = etSelectable

            c_TreeView = New IXTETO.UI_NodeTree.CTreeView_eiid(store)

            ' When no root is given, the tree starts at the store's user object root.
            If eiidRoot Is Nothing Then eiidRoot = store.p_eUserObjectRoot.p_Eiid
            c_TreeView.AddRoot(eiidRoot)

            Controls.Add(c_TreeView)
            Controls.Add(c_lbSelected)
            c_lbSelected.BorderStyle = BorderStyle.Fixed3D
            c_lbSelected.BackColor = Color.White

        End Sub

        Friend Sub Format()
            c_lbSelected.Width = p_HGap
            ' The label is pinned to the bottom edge, and the tree fills the height above it.
            c_lbSelected.Top = p_BottomEdge - c_lbSelected.Height
            c_lbSelected.Left = p_LeftEdge

            c_TreeView.Left = p_LeftEdge
            c_TreeView.Top = p_TopEdge
            c_TreeView.Width = p_HGap
            c_TreeView.Height = p_VGap - c_lbSelected.Height
        End Sub

        Protected Overrides Sub OnResize(ByVal eventargs As EventArgs)
            Format()
            MyBase.OnResize(eventargs)
        End Sub

#Region " Selection Properties "
        Public ReadOnly Property p_eiidAparantSelection() As Element.CEIID
            Get
                ' A selection that is not empty resolves to its apparent element. An empty or
                ' missing selection is returned as it is.
                If Not Element.modElement.IsEiidEmptyOrNothing(m_eiidSelected) Then
                    Return m_eiidSelected.p_eiidAparant
                End If

                Return m_eiidSelected
            End Get
        End Property
        Public ReadOnly Property p_bIsCurrentSelectionRefurnable() As Boolean
            Get
                Dim eiidSelectedAparant As Element.CEIID

                eiidSelectedAparant = p_eiidAparantSelection
                If Element.modElement.IsEiidEmptyOrNothing(eiidSelectedAparant) Then Return False
                ' With no selectable type set, any selection that is not empty qualifies.
                ' Otherwise the apparent element's type must be that exact type object.
                If m_etSelectable Is Nothing Then Return True
                Return eiidSelectedAparant.p_et Is m_etSelectable
            End Get
        End Property
#End Region ' Selection Properties

#Region " Event Callbacks "

        Private Sub c_TreeView_Event_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles c_TreeView.Event_Disconnected
            OnDisconnected()
        End Sub

        Private Sub c_TreeView_Event_SelectedElementChanged(ByVal raiser As Object, ByVal e As UI_NodeTree.CEvantArgs_TreeView) Handles c_TreeView.Event_SelectedElementChanged
            m_eiidSelected = e.m_eiidSelected
            ' The label and the event are updated only when the apparent selection is not Nothing.
            If (p_eiidAparantSelection IsNot Nothing) Then
                c_lbSelected.Text = p_eiidAparantSelection.p_sReference
                If p_bIsCurrentSelectionRefurnable Then
                    ' Bold marks a selection that passes the selectable-type test.
                    c_lbSelected.Font = New Font(c_lbSelected.Font, FontStyle.Bold)
                Else
                    c_lbSelected.Font = New Font(c_lbSelected.Font, FontStyle.Regular)
                End If
                OnSelectionChanged(New EventArgs) 'the doneing is defalt.
            End If
        End Sub

        Private Sub c_TreeView_Event_SelectedPathChanged(ByVal raiser As Object, ByVal e As UI_NodeTree.CEvantArgs_TreeView) Handles c_TreeView.Event_SelectedPathChanged
            If Not e.m_rcldSelected Is Nothing Then
                m_rcldSelected = e.m_rcldSelected
                ' The path is shown joined with "\" and passed "_R" by the path definition.
                c_lbSelected.Text = e.m_rcldSelected.p_sDisplayPath("\", "_R")
                c_lbSelected.Font = New Font(c_lbSelected.Font, FontStyle.Regular)
                OnSelectionChanged(New EventArgs) 'the doneing is defalt.
            End If
        End Sub


#End Region

    End Class
End Namespace
