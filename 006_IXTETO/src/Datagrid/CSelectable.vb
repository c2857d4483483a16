' Adds a selection-changed event to a margined control, raised through an overridable method that
' subclasses can extend.
Option Explicit On

Imports IXTETO.UI_Page
Namespace Datagrid
Friend Class CSelectable
    Inherits CMargined
    Public Event Event_SelectionChanged As Datagrid.Event_SelectionChanged
    Public Overridable Sub OnSelectionChanged(ByVal e As CEventArgs_Selectable)
        RaiseEvent Event_SelectionChanged(Me, e)
    End Sub
End Class
End Namespace
