' Lets the user pick the left or right print part: each button stores its choice in m_PrintPart
' and closes the form, leaving the choice in that field.
Namespace UI_Tabbed
Friend Class WLeftOrRight

    ''' <summary>
    ''' Starts as None, so closing the form without clicking any button also leaves None.
    ''' </summary>
    Friend m_PrintPart As EPrintPart = EPrintPart.None

    Private Sub c_btnLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnLeft.Click
        m_PrintPart = EPrintPart.Left
        Me.Close()
    End Sub

    Private Sub c_btnRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnRight.Click
        m_PrintPart = EPrintPart.Right
        Me.Close()
    End Sub

    Private Sub c_btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
        m_PrintPart = EPrintPart.None
        Me.Close()
    End Sub


    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

    End Sub
End Class
End Namespace
