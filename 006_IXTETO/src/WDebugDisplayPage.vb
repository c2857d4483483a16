''' <summary>
''' Exposes the text of the page's text box as a read/write string property.
''' </summary>
Public Class WDebugDisplayPage

    Public Property p_PageText() As String
        Get
            Return Me.c_tbPage.Text
        End Get
        Set(ByVal ht As String)
            Me.c_tbPage.Text = ht

        End Set
    End Property
End Class
