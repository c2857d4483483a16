Namespace UI_Shortcuts
    Partial Friend Class CTSMenuitem_ManageLocationList
        ''' <summary>
        ''' This field is private to this class; CMenuitem_ManageLocationList below keeps its own
        ''' separate field with the same name and type.
        ''' </summary>
        Private m_main As IXTETO.GenericUI.WMain
    End Class

    Partial Friend Class CMenuitem_ManageLocationList
        Private m_main As IXTETO.GenericUI.WMain
    End Class
End Namespace
