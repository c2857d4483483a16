' Fills this partial control with one help button built from the store and link description,
' docked to cover it, and removes the control's own border.
Namespace UI_Help
Partial Class HelpRondel

    Public Sub SetHelpId(ByVal store As Store.CStore, ByVal ld As UI_General.CLinkDesc)
        Dim here As New CHelpBtn(store, ld)
        here.Dock = DockStyle.Fill
        Me.Controls.Add(here)
        Me.BorderStyle = Windows.Forms.BorderStyle.None
    End Sub

End Class
End Namespace
