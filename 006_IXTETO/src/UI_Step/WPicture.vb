' Dialog form that dismisses itself on the first mouse press, click or key press; WStep shows it
' modally with a full-size picture as its background.
Namespace UI_Step
Friend Class WPicture
#Region "Overidden"

    Protected Overloads Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
    End Sub

    Protected Overloads Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        Close()
    End Sub

    Protected Overloads Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseClick(e)
        Close()
    End Sub

    Protected Overloads Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)
        Close()
    End Sub

    Protected Overloads Overrides Sub OnActivated(ByVal e As System.EventArgs)
        MyBase.OnActivated(e)

        ' Capturing the mouse on activation routes mouse presses to this form even outside its
        ' bounds, so a click anywhere closes it.
        Me.Capture = True
    End Sub

#End Region

End Class
End Namespace
