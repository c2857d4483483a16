Option Strict Off
Option Explicit On 
Namespace GenericUI
Partial Public Class WOptions

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private m_opt As COptions

    ''' <summary>
    ''' Must run before OK is clicked, because the OK handler writes into m_opt; a Nothing opt fails
    ''' here.
    ''' </summary>
    Friend Sub Initialize(ByVal opt As COptions)
        m_opt = opt
        c_cbDBReconect.Checked = opt.m_bReconnectToDataBase
    End Sub
    ''' <summary>
    ''' Only OK copies the checkbox back and saves it; Cancel closes with the options unchanged.
    ''' </summary>
    Private Sub c_btnOK_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnOK.Click
        m_opt.m_bReconnectToDataBase = c_cbDBReconect.Checked
        m_opt.SaveSettings()
        Close()
    End Sub

    Private Sub c_btnCancel_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
        Close()
    End Sub
End Class
End Namespace
