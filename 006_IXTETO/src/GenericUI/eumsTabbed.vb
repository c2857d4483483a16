' Groups the tabbed UI's enumerations. They cover yes/no switches, host display modes, row kinds,
' view-menu activities and commands, element management commands, split-pane navigation, and the
' requests and policies for suspending and resuming global recalculation. Only ERowType is Public;
' every other enum here is Friend.
Namespace GenericUI
    Friend Enum ECreateDefault
        Yes
        No
    End Enum
    Friend Enum ESetHostMode
        ShowAll
        WithholdSlowElements
        ShowWithCurrentWithold
    End Enum
    Public Enum ERowType
        Existing
        Novel
    End Enum

    Friend Enum ESelectRootNode
        Yes
        No

    End Enum

    Friend Enum EShortCutMode
        WithShortcut
        WithoutShortcut
    End Enum

#Region "view Menu"
    Friend Enum EActivity
        ActivityOneView
        ActivityAllData
        ActivityListView
        ActivityGridView
    End Enum

    Friend Enum EContection
        Connected
        Dissconected

    End Enum

    Friend Enum EGridElementManagementCmds
        InsertBlankElement_Above
        NewElementLoad_Above
    End Enum

    Friend Enum EElementManagementCmds
        DeleteElement
        Commit
        Uncommit
        InsertBlankElement
    End Enum

    ''' <summary>
    ''' The values 1 and 2 are separate bits and no member is 0, so a default-initialised variable
    ''' holds a value not in the list.
    ''' </summary>
    Friend Enum EFlattendListChange
        ElementsAddedAndOrRemoved = 1
        RootUnloaded = 2
    End Enum

    Friend Enum ECmds_View
        ViewMode_data
        ViewMode_view
        ViewMode_storage

        HelpWithViews
    End Enum

    Friend Enum EInstanceCommands
        ''' <summary>
        ''' Numbering starts at 112 and counts up, so ClauseNew_ViewCalc is 113 and Clause_AutoSize
        ''' is 121. Inserting a member shifts every value after it.
        ''' </summary>
        HelpWithClauses = 112
        ClauseNew_ViewCalc
        ClauseNew_ViewList
        ClauseDelete
        ClauseUp
        ClauseDown
        ClauseProperties
        Minimized
        MaximizeAll
        Clause_AutoSize
    End Enum

#End Region

    Friend Enum EEditContext
        Col
        Para
    End Enum

    Friend Enum EAutoSizeStyle
        DockedHeight
        fixedHeight

    End Enum
    Friend Enum ECmdSplitPane
        GoBack
        GoForward
        BrowseTo
    End Enum

#Region "Global Recalculation"
    Friend Enum EGlobalRecalculationManagementRequest
        SuspendRecalc
        ResumeRecalc_try
        ResumeRecalc_val
        EnsureCurrentSusspensionCausesRecalcInLineWithUserPolicy
        EnsureCurrentSusspensionCausesRecalcOverridingUserPolicy
        AbortSuspension
    End Enum


    Friend Enum EGlobalRecalculationResumeAtZeroPolicy
        Allways_InLineWithUserPolicy
        Allways_OverridingUserPolicy
        Never
        IfMissed
    End Enum


#End Region

End Namespace
