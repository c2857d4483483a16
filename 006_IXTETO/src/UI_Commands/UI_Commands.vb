' Declares the command-system enums, the toolbar-change delegate, and the interfaces for
' toolbar-controlled items, toolbars, command handlers and owners of a command-manager toolbar. A
' toolbar takes commands one at a time through AddCommand and can add a separator that has no
' command. ICmdHandler.DoCommand_Val takes a string id, an integer command id and a context
' object.
Option Explicit On 

Imports IXTETO.general
Imports IXTETO.UI_Clause
Imports IXTETO.UI_General
Imports IXTETO.Reports

Namespace UI_Commands
#Region "General Enums"
    Friend Enum ERecordAct
        Yes
        No
    End Enum
    Friend Enum ECmdType
        Toggle
        Click
        Separator 'This is used to signal a cmd bar separator (rather than an item)
    End Enum
    Friend Enum EEmptyPolicy
        Enabled
        Visible
        Invisible
    End Enum
    Friend Enum EToolBarAction
        MadeAgailable
        Withdrawn
        StartGroup
        EndGroup
    End Enum
    Friend Enum ECmdItemVibility
        AllwaysVisible
        Managed
    End Enum
    Friend Enum EEnableType
        GlobalHelp
        AllwaysOn
    End Enum
#End Region

#Region "General defintions"

    Friend Delegate Sub EventType_ToolBarAction(ByVal sender As Object, ByVal e As CEventArgs_ToolBar)

#End Region

#Region "Interfaces"

    Friend Interface ITsiControlled
        ReadOnly Property p_bIsVisible() As Boolean
        ReadOnly Property p_bIsEnabeld() As Boolean
    End Interface

    Friend Interface IToolBar
        ReadOnly Property p_Control() As Control
        ReadOnly Property p_sID() As String
        'Debugging
        Sub SetCmdManamgerReposotory(ByVal CmdManager As CCmdManager)
        ReadOnly Property p_buttons() As ToolBar.ToolBarButtonCollection
        Sub AddCommand(ByVal cmd As CCmd)
        Sub AddSeparator() ' Not associated with Cmd.
    End Interface

    Friend Interface ICmdHandler
        Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object)
        ReadOnly Property p_sWinName() As String
    End Interface

    Friend Interface IHas_CmdMngr_ToolBar
        ''' <summary>
        ''' Owners raise this event with a CEventArgs_ToolBar through the EventType_ToolBarAction
        ''' delegate declared above.
        ''' </summary>
        Event Event_ToolBarChanging As EventType_ToolBarAction
    End Interface

#End Region
    
End Namespace
