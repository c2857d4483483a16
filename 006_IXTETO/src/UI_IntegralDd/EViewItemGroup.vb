' Grouping of a view item: TableOnly (zero default), Column, Paragraph or Context.
Imports IXTETO.general
Namespace UI_IntegralDd
    Friend Enum EViewItemGroup
        TableOnly
        Column
        Paragraph
        Context
    End Enum
End Namespace
