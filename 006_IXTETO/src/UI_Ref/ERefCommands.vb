' Reference commands: Browse (zero), Clear and HelpWithAgrRefs.
Namespace UI_Ref
    Friend Enum ERefCommands
        Browse
        Clear
        HelpWithAgrRefs
    End Enum
End Namespace
