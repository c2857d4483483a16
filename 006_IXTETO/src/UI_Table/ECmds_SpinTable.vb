' Spin-table commands: four row operations (RowDelete is zero), then four column operations.
Namespace UI_Table
    Enum ECmds_SpinTable
        RowDelete
        RowUp
        RowDown
        RowProperties
        ColDelete
        ColRight
        ColLeft
        ColProperties
    End Enum
End Namespace
