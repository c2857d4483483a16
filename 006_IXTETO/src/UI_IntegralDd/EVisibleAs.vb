' How an item is presented: as a Column (the default), a Paragraph or a Tab.
Namespace UI_IntegralDd
    Friend Enum EVisibleAs
        Column
        Paragraph
        Tab
    End Enum
End Namespace
