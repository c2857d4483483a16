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

    ''' <summary>
    ''' Steps compare equal when they go down the same kind of relationship.
    ''' </summary>
    Friend Function CompareTo(ByVal other As CDown) As Boolean
        Return Me.p_sReltype = other.p_sReltype
    End Function


End Class
End Namespace
