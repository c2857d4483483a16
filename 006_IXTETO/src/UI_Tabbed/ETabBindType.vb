' What a tab binds to: StructuralField (zero default) or a report or standard element instance.
Namespace UI_Tabbed
    Friend Enum ETabBindType
        StructuralField
        ReportElementInstance
        StandardElementInstance
    End Enum
End Namespace
