' Asks the user whether to register, and supplies the list of download reasons that a registration
' form can offer. The dialog either closes at once or opens the registration window and closes
' after that window returns. The reasons class fills a keyed collection in a fixed order when it
' is constructed.
Option Strict On
Option Explicit On

Namespace Registration
    Friend Class WDoYouWantToRegister
        Private Sub c_btnSkipRegistration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSkipRegistration.Click
            Me.Close()
        End Sub

        Private Sub c_btnRegisterNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnRegisterNow.Click
            ' The registration window is modal, so this form stays open until that window returns
            ' and only then closes.
            Dim wRegisterNow As New WRegisterNow(1, "BrabeVik", "2.0.1")
            wRegisterNow.ShowDialog(Me.FindForm())
            Me.Close()
        End Sub

        Private Sub WRegistration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Me.BringToFront()
        End Sub

    End Class

    Public Class CDownloadReasons_WaspPad
        ''' <summary>
        ''' Each key is the reason's enum value as text, and entries keep the order they were added
        ''' in, so the "Please select one." prompt comes first.
        ''' </summary>
        Public m_zDownloadReasons As New Collection()

        Sub New()
            Add("Please select one.", RegVerLib.Registration.EDownloadReason.Unselected)
            Add("Other similar products were too complicated.", RegVerLib.Registration.EDownloadReason.TooComplicated)
            Add("Other similar products were too expensive..", RegVerLib.Registration.EDownloadReason.TooExpensive)
            Add("Other similar products were not powerful enough.", RegVerLib.Registration.EDownloadReason.NotPowerfulEnough)
            Add("I was just trying out different alternatives to a particular need I have.", RegVerLib.Registration.EDownloadReason.Specific)
            Add("I was just browsing around different free software in general.", RegVerLib.Registration.EDownloadReason.Browsing)
        End Sub

        Private Sub Add(ByVal sName As String, ByVal DownloadReason As RegVerLib.Registration.EDownloadReason)
            ' Collection.Add throws ArgumentException on a duplicate key, so each enum value can
            ' be added only once.
            m_zDownloadReasons.Add(New RegVerLib.Registration.CDownloadReason(sName, DownloadReason), CInt(DownloadReason).ToString, Nothing, Nothing)
        End Sub
    End Class
End Namespace
