' Extends ISheetControl with an edit-started event, a Boolean commit handler and Reload.
Imports IXTETO.general
Imports IXTETO.UI_General
Namespace UI_General
    Friend Interface ISheetControl_DelayCommit
        Inherits ISheetControl

        Event Event_EditStarted As EventType_NoArgs
        Function Event_CommitClicked() As Boolean
        Sub Reload()
    End Interface
End Namespace
