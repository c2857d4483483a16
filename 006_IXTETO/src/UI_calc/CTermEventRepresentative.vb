' Lets other code raise the term-changed and sub-term-changed events through its two On methods,
' each passing the representative itself as sender.
Imports IXTETO.UI_calc

Imports IXTETO.general

Namespace UI_calc
Friend Class CTermEventRepresentative
    Public Event Event_TermChanged As general.EventType_NoArgs
    Public Event Event_SubTermChanged As general.EventType_NoArgs

    Friend Overloads Sub OnTermChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_TermChanged(Me, e)
    End Sub

    Friend Sub OnSubTermChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_SubTermChanged(Me, e)
    End Sub
End Class
End Namespace
