Namespace UI_Page
    Partial Friend Class CNamed_Generic
        Friend Enum ERemoveFromControls
            Yes
            No
        End Enum

        ''' <summary>
        ''' Read-only: it returns the mkContent reference itself, so any changes made through it act
        ''' on that same control.
        ''' </summary>
        Friend ReadOnly Property m_Content() As Control
            Get
                Return mkContent
            End Get
        End Property
    End Class
End Namespace
