' Scrolls the view vertically so that a node or a rectangle becomes visible, converting between
' screen and data positions with m_ptDataOffset. The node overloads accept an endpoint or a key,
' and do nothing when no node is found.
Option Explicit On
Option Strict Off

Namespace MyRtf_NodeView

Partial Class CTree

#Region "Keeping the selection visible"

    Sub EnsureNodeVisible(ep As CEndPoint)
        Dim node As CNode = ep.GetNodeAt(Me)
        If node IsNot Nothing Then
            EnsureNodeVisible(node)
        End If
    End Sub

    Sub EnsureNodeVisible(skeyNode As String)
        Dim node As CNode = FindNodeFromKey(skeyNode)
        If node IsNot Nothing Then
            EnsureNodeVisible(node)
        End If
    End Sub

    ''' <summary>
    ''' Acts only while the vertical scrollbar is shown. The usable height is p_VGap minus the
    ''' height of a visible horizontal scrollbar. A node taller than the view is scrolled so its top
    ''' sits iMargin below the view top; iMargin is 100, or half the view when the view is under
    ''' 150, so a 120-pixel view gives 60. Shorter nodes are scrolled just far enough to bring the
    ''' top or bottom edge into view.
    ''' </summary>
    Sub EnsureNodeVisible(node As CNode)
        If node IsNot Nothing Then
            Dim scsBottom, scsTop, iViewHeight As Int32
            scsTop = node.p_scsTop
            scsBottom = scsTop + node.p_scHeadeHeght
            iViewHeight = p_VGap
            If c_hscroll.Visible Then
                iViewHeight -= c_hscroll.Height
            End If
            If m_bVscrollVisible Then
                Dim bTallerThanView As Boolean = node.p_scHeadeHeght > iViewHeight
                If bTallerThanView Then
                    Dim iMargin As Int32 = 100
                    If iMargin > iViewHeight - 50 Then
                        iMargin = CInt(iViewHeight / 2)
                    End If
                    If scsTop > iViewHeight - 50 Or scsTop < p_TopEdge Then
                        ' Subtracting the offset from the screen top gives the data position. The
                        ' result is kept at zero or above.
                        Dim iNewValue As Int32 = -m_ptDataOffset.Y + scsTop - iMargin
                        If iNewValue < 0 Then
                            iNewValue = 0
                        End If
                        c_vscroll.Value = iNewValue
                    End If
                ElseIf scsTop < 0 Then
                    c_vscroll.Value = -m_ptDataOffset.Y + scsTop
                ElseIf scsBottom > iViewHeight Then
                    c_vscroll.Value = -m_ptDataOffset.Y + scsBottom - iViewHeight
                End If
            End If
        End If
    End Sub

    Sub EnsureScdRectVisible(dR As Rectangle)
        Dim scsR As Rectangle = dR
        scsR.Offset(m_ptDataOffset)
        EnsureScsRectVisible(scsR)
    End Sub

    Sub EnsureScsRectVisible(scsR As Rectangle)
        If m_bVscrollVisible Then
            Dim iNewValue As Int32
            Dim dR As Rectangle = scsR
            dR.X = dR.X - m_ptDataOffset.X
            dR.Y = dR.Y - m_ptDataOffset.Y
            Dim iViewHeight As Int32 = p_ViewRect.Height
            ' Int32.MinValue marks that no scroll is needed. A rectangle below the view is aligned
            ' to the bottom edge: a view height of 400 with a data top of 1000 and a height of 50
            ' gives 650.
            iNewValue = Int32.MinValue
            If scsR.Top < 0 Then
                iNewValue = dR.Top
            ElseIf scsR.Bottom > iViewHeight Then
                iNewValue = dR.Top - (p_ViewRect.Height - dR.Height)
            End If
            If iNewValue <> Int32.MinValue Then
                SetVScrollValue(iNewValue)
            End If
        End If
    End Sub

    Sub SetVScrollValue(iValue As Int32)
        ' Clamps the value to the range Minimum through Maximum minus LargeChange. For example, a
        ' Maximum of 1000 and a LargeChange of 100 cap the value at 900.
        c_vscroll.Value = Math.Max(Math.Min(iValue, c_vscroll.Maximum - c_vscroll.LargeChange), c_vscroll.Minimum)
    End Sub

#End Region

End Class

End Namespace
