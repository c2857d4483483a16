' Stands in for the activation web service (the licence server that com/torritia/www/Reference.vb
' calls): it refuses every activation and deactivation. Replies use the serial form that
' CActivationResult and CDeactivationResult read.
Imports System.Web.Services
Imports ActivationService.Act_Shared

<WebService([Namespace]:="http://TorriTia.com/"), WebServiceBinding(Name:="ServiceSoap", ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class Service
    Inherits WebService

    Private Const k_sRefused As String = "This activation service accepts no licence."

    <WebMethod()> Public Function Activate(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String) As String
        Return CInt(EActivationResult.ActivationFailed).ToString & "#" & k_sRefused
    End Function

    <WebMethod()> Public Function DeActivate(ByVal sLicenceKey As String, ByVal sDeactivationCode As String) As String
        Return CInt(EDeActivationResult.DeActivationFailed).ToString & k_sRefused
    End Function
End Class
