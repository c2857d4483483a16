Namespace UI_Tabbed
    Partial Friend Class WTabUp_RootTable
        Private m_tablet As WTablet_RootTable
        ''' <summary>
        ''' Starts as Normal; EEditMode values are tested by their Storage and View bits.
        ''' </summary>
        Private m_EditMode As UI_General.EEditMode = UI_General.EEditMode.Normal
        Private m_hbTables As UI_Help.CHelpBtn
    End Class
End Namespace
