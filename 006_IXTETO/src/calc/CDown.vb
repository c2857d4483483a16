Imports IXTETO.general
Imports IXTETO.general.modGeneral

Imports CmdMessaging

Namespace calc
''' <summary>
''' Each subclass supplies its calc capability and its relationship-type string.
''' </summary>
Friend MustInherit Class CDown



    Friend Sub New()

    End Sub


    Friend MustOverride Function GetLocalCalcCap() As CLocalCalcCap


    Friend MustOverride ReadOnly Property p_sReltype() As String


End Class
End Namespace
