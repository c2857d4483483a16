' Converts coordinates by the scroll offset m_ptDataOffset, and exposes simple view settings and
' the root node rack.
Namespace MyRtf_NodeView

Partial Class CTree

#Region "Coordinates"

    ''' <summary>
    ''' Adds m_ptDataOffset. With an offset Y of -200, a value of 350 becomes 150.
    ''' </summary>
    Function DyToCy(dy As Int32) As Int32
        Return dy + m_ptDataOffset.Y
    End Function

    Function DptToCpt(dPt As Point) As Point
        ' Point is a structure passed by value, so Offset changes only the local copy and the
        ' caller's point is unchanged.
        dPt.Offset(m_ptDataOffset)
        Return dPt
    End Function

    Function DrectToCrect(dRect As Rectangle) As Rectangle
        Dim cRect As New Rectangle(dRect.X + m_ptDataOffset.X, dRect.Y + m_ptDataOffset.Y, dRect.Width, dRect.Height)
        Return cRect
    End Function

    Friend Sub Event_NodeRenderIsInvallid(node As CNode)
        ' Repaints only the area given by the node's p_scdRectWholeNode.
        Invalidate(node.p_scdRectWholeNode)
    End Sub

    ReadOnly Property p_ptDTL As Point
        Get
            Return m_ptDataOffset
        End Get
    End Property

#End Region

#Region "GUI"

    Property p_bShowLines As Boolean
        Get
            Return m_bShowLines
        End Get
        Set(value As Boolean)
            m_bShowLines = value
        End Set
    End Property

    Property p_ImageList As ImageList
        Get
            Return m_imglistUser
        End Get
        Set(value As ImageList)
            m_imglistUser = value
        End Set
    End Property

    ''' <summary>
    ''' This is the root rack; ReformatOneNodeAndPropagateResizeWithInvalidation falls back to it
    ''' when given a Nothing node.
    ''' </summary>
    ReadOnly Property Nodes As CRackOfNodes
        Get
            Return m_zNodes
        End Get
    End Property

    Friend Sub Event_TextChanged(node As CNode)
    End Sub

    Friend Sub Event_NodeTreeChangedSize()
    End Sub

#End Region

End Class

End Namespace
