' Public button identifiers from Save (0) to ClearAll (19), including wizard navigation, logon and
' user creation; the values are positional, so inserting a member renumbers every later one.
Imports IXTETO.general
Namespace UI_Page
    Public Enum EButtons
        Save
        Close
        Yes
        No
        OK
        Cancel
        Edit
        Fields
        Open
        Hide
        Add
        Delete
        newnew
        Commit
        NextWizard
        FinishWizard
        BackWizard
        Logon
        CreateNewUser
        ClearAll
    End Enum
End Namespace
