Namespace general

    ''' <summary>
    ''' A margined box that is sized through SetSize and tells subclasses of a new back colour
    ''' through OnBackColorChanged().
    ''' </summary>
    Friend Class WBox
        Inherits IXTETO.UI_Page.CMargined

        Friend Sub SetSize(ByVal sz As System.Drawing.Size)
            Me.Size = sz
        End Sub

        Public Overridable Overloads Sub OnBackColorChanged()
        End Sub

        Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
            MyBase.OnBackColorChanged(e)
            OnBackColorChanged()
        End Sub
    End Class

End Namespace
