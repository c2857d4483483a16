' Declares delegate signatures for global recalculation management, recalculation attempts and
' bound field property changes, each taking a sender and args.
Namespace GenericUI
    Friend Delegate Sub EventType_GlobalRecalculationManagement(ByVal sender As Object, ByVal e As CEventArgs_GlobalRecalculationManagement)
    Friend Delegate Sub EventType_GlobalRecalculationTry(ByVal sender As Object, ByVal e As CEventArgs_EnsureRecalculationTry)
    Friend Delegate Sub EventType_BoundFieldPropertyChangedInDlg(ByVal sender As Object, ByVal e As CEventArgs_BoundFieldProp)
End Namespace
