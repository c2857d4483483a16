Namespace MyRtf
Friend Class mrtf_WLinkProperties

    ''' <summary>
    ''' The prefix checked at close, and the one prepended when the user accepts the fix.
    ''' </summary>
    Private Const k_sLinkStart As String = "http://"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Properties"

    Public Property p_sURL() As String
        Get
            Return c_tbURL.Text
        End Get
        Set(ByVal Value As String)
            c_tbURL.Text = Value
        End Set
    End Property

    Public Property p_sText() As String
        Get
            Return c_tbText.Text
        End Get
        Set(ByVal Value As String)
            c_tbText.Text = Value
        End Set
    End Property

#End Region

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        ' Closing with Cancel or the window's close box skips all checks.
        If DialogResult.OK = DialogResult Then

            If c_tbText.Text = "" Or c_tbURL.Text = "" Then

                ' OK keeps the dialog open for editing; Cancel lets it close with a Cancel result.
                If MsgBoxResult.Ok = MsgBox("You must supply a URL and Text.", MsgBoxStyle.OkCancel, "Error") Then
                    e.Cancel = True
                Else
                    DialogResult = DialogResult.Cancel
                End If

            Else

                Dim lc_sURL As String

                lc_sURL = c_tbURL.Text

                Dim lc_bFlag As Boolean = False

                With lc_sURL
                    ' This guard stops Substring from throwing on short input; for example, "www"
                    ' (3 characters) leaves the flag False.
                    If .Length >= k_sLinkStart.Length Then
                        lc_bFlag = (.Substring(0, k_sLinkStart.Length).ToLower = k_sLinkStart.ToLower)
                    End If
                    If .StartsWith("https://", System.StringComparison.OrdinalIgnoreCase) Then
                        lc_bFlag = True
                    End If
                End With

                If lc_bFlag = False Then
                    e.Cancel = True
                    If MsgBoxResult.Ok = MsgBox("Link must start - '" + k_sLinkStart + "'. Click OK to fix this.", MsgBoxStyle.OkCancel, "Error") Then
                        c_tbURL.Text = k_sLinkStart + lc_sURL
                    End If
                End If

            End If
        End If

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles OK_Button.Click

        ' Close runs OnClosing, which may cancel it or change this result.
        DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) _
                                    Handles Cancel_Button.Click

        DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        MyBase.OnActivated(e)

        ' Runs on every activation, not just the first.
        modRtf.modFocus.FocusOn(c_tbText)

    End Sub

    Private Sub WLinkProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
End Namespace
