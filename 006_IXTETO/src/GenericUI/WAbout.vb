Namespace GenericUI
    ''' <summary>
    ''' The About box: program name, version and, when known, the build.
    ''' </summary>
    Friend Class WAbout
        Inherits Form

        Private c_lblName As New Label
        Private c_lblBuild As New Label
        Private WithEvents c_btnOK As New Button

        Public Sub New()
            Text = "About " & Application.ProductName
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(320, 120)
            c_lblName.Text = Application.ProductName & "  " & Application.ProductVersion
            c_lblName.SetBounds(12, 12, 296, 20)
            ' The name label takes the width of its whole line and the form grows to hold it.
            c_lblName.AutoSize = True
            AutoSize = True
            c_lblBuild.SetBounds(12, 40, 296, 20)
            c_btnOK.Text = "OK"
            c_btnOK.DialogResult = DialogResult.OK
            c_btnOK.SetBounds(233, 85, 75, 23)
            AcceptButton = c_btnOK
            Controls.AddRange(New Control() {c_lblName, c_lblBuild, c_btnOK})
        End Sub

        Friend Property p_sBuild() As String
            Get
                Return c_lblBuild.Text
            End Get
            Set(ByVal value As String)
                c_lblBuild.Text = value
            End Set
        End Property
    End Class
End Namespace
