Namespace UI_Spin
    ''' <summary>
    ''' Ids of the "SpinTable" command manager, as modUITable registers them (ECmds_SpinTable).
    ''' </summary>
    Friend Enum ECmdWSpinTableId
        DeleteRowCondition = UI_Table.ECmds_SpinTable.RowDelete
        MoveRowUp = UI_Table.ECmds_SpinTable.RowUp
        MoveRowDown = UI_Table.ECmds_SpinTable.RowDown
        RowConditionProperties = UI_Table.ECmds_SpinTable.RowProperties
        DeleteColCondition = UI_Table.ECmds_SpinTable.ColDelete
        MoveColumnRight = UI_Table.ECmds_SpinTable.ColRight
        MoveColumnLeft = UI_Table.ECmds_SpinTable.ColLeft
        ColConditionProperties = UI_Table.ECmds_SpinTable.ColProperties
    End Enum

    ''' <summary>
    ''' Ids of the "Edit" command manager (Cut, Copy, Paste).
    ''' </summary>
    Friend Enum ECmdEditId
        Cut
        Copy
        Paste
    End Enum
End Namespace
