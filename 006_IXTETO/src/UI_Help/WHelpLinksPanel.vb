Namespace UI_Help
    ''' <summary>
    ''' A column of help links; a click opens the link through the store.
    ''' </summary>
    Friend Class WHelpLinksPanel
        Inherits UI_Page.CMargined

        Friend Event Event_PreferredHeightChanged As general.EventType_NoArgs
        ''' <summary>
        ''' List order is stacking order: links appear top to bottom in the order they were added.
        ''' </summary>
        Private m_zLinks As New List(Of LinkLabel)
        Private m_iPreferredHeight As Integer

        Public Sub New()
            MyBase.New()
            SetAllMargins(2)
        End Sub

        Public Sub New(ByVal store As Store.CStore)
            Me.New()
            Init(store)
        End Sub

        ''' <summary>
        ''' The parameterless constructor leaves m_store Nothing, so Init must run before any link
        ''' is clicked.
        ''' </summary>
        Friend Sub Init(ByVal store As Store.CStore)
            m_store = store
        End Sub

        ''' <summary>
        ''' True once any link has been added, and false again after ClearHelpLinks.
        ''' </summary>
        Friend ReadOnly Property p_bIsLoaded() As Boolean
            Get
                Return m_zLinks.Count > 0
            End Get
        End Property

        Friend ReadOnly Property p_iPreferredHeight() As Integer
            Get
                Return m_iPreferredHeight
            End Get
        End Property

        Friend Sub AddHelpLink(ByVal ld As UI_General.CLinkDesc)
            ' A Nothing description is ignored and adds no link.
            If ld Is Nothing Then Exit Sub
            AddHelpLink(ld.p_sFullText, ld.m_sLink)
        End Sub

        Friend Sub AddHelpLink(ByVal sText As String, ByVal sLink As String)
            Dim lbl As New LinkLabel
            lbl.AutoSize = True
            lbl.Text = sText
            ' The link travels in Tag and is read back on click.
            lbl.Tag = sLink
            AddHandler lbl.LinkClicked, AddressOf Link_Clicked
            Controls.Add(lbl)
            m_zLinks.Add(lbl)
            ' Each add lays the panel out again, so adding n links can raise the height event up
            ' to n times.
            Reformat()
        End Sub

        Friend Sub ClearHelpLinks()
            For Each lbl As LinkLabel In m_zLinks
                Controls.Remove(lbl)
                ' Removed links are disposed, so a label must not be kept for use elsewhere.
                lbl.Dispose()
            Next
            m_zLinks.Clear()
            Reformat()
        End Sub

        ''' <summary>
        ''' The links are stacked from the top edge; the preferred height holds them all.
        ''' </summary>
        Friend Overrides Sub Reformat()
            ' For example, with top edge 2 and labels 15 high, the first link sits at 2 and the
            ' next at 19, and iTop ends at 36, to which the bottom gap is added. With no links the
            ' height is the top edge plus the bottom gap.
            Dim iTop As Integer = p_TopEdge
            For Each lbl As LinkLabel In m_zLinks
                lbl.Location = New Point(p_LeftEdge, iTop)
                iTop = lbl.Bottom + 2
            Next
            Dim iPreferredHeight As Integer = iTop + p_BottomGap
            ' The event fires only when the height actually changes.
            If iPreferredHeight <> m_iPreferredHeight Then
                m_iPreferredHeight = iPreferredHeight
                RaiseEvent Event_PreferredHeightChanged(Me, New EventArgs)
            End If
            MyBase.Reformat()
        End Sub

        Private Sub Link_Clicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)
            m_store.OnLink(New general.CEventArgs_Link(CStr(DirectCast(sender, LinkLabel).Tag)))
        End Sub
    End Class
End Namespace
