Namespace UI_General
    ''' <summary>
    ''' Panel asking for the shown text and the link of a hypertext link; Event_Changed follows
    ''' every edit of either.
    ''' </summary>
    Friend Class WHyperLink
        Inherits UI_Page.CMargined

        Friend Event Event_Changed As general.EventType_NoArgs
        ''' <summary>
        ''' Friend, so the shown text is read straight from the box, untrimmed, while the link goes
        ''' through p_Code.
        ''' </summary>
        Friend WithEvents c_tbText As New TextBox
        Private WithEvents c_tbCode As New TextBox
        Private c_lblText As New Label
        Private c_lblCode As New Label

        ''' <summary>
        ''' Labels sit at x 10 and boxes at x 64, with the second row 30 pixels below the first.
        ''' </summary>
        Public Sub New(ByVal store As Store.CStore)
            m_store = store
            c_lblText.Text = "Text:"
            c_lblText.SetBounds(10, 14, 50, 20)
            c_tbText.SetBounds(64, 12, 400, 20)
            c_lblCode.Text = "Link:"
            c_lblCode.SetBounds(10, 44, 50, 20)
            c_tbCode.SetBounds(64, 42, 400, 20)
            ' Anchored left and right, the boxes widen with the panel while the labels keep their
            ' size.
            c_tbText.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            c_tbCode.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Controls.AddRange(New Control() {c_lblText, c_tbText, c_lblCode, c_tbCode})
        End Sub

        Friend ReadOnly Property p_Code() As String
            Get
                Return c_tbCode.Text.Trim
            End Get
        End Property

        ''' <summary>
        ''' One handler serves both boxes. It fires on every keystroke and on any change to Text
        ''' made in code, and passes the TextChanged args on.
        ''' </summary>
        Private Sub c_tb_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c_tbText.TextChanged, c_tbCode.TextChanged
            RaiseEvent Event_Changed(Me, e)
        End Sub
    End Class
End Namespace
