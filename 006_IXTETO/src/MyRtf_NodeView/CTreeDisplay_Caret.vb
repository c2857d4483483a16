' Exposes caret visibility. The setter repaints the caret area only when the value actually
' changes, so repeated focus events cause no redraw.
Option Explicit On
Option Strict Off

Namespace MyRtf_NodeView

Partial Class CTree

#Region "Caret Methods"

    Property p_bCaretVisible As Boolean
        Get
            Return m_bVaretVisible
        End Get
        Set(value As Boolean)
            If m_bVaretVisible <> value Then
                m_bVaretVisible = value
                InvalidateCaret()
            End If
        End Set
    End Property

#End Region
End Class

End Namespace
