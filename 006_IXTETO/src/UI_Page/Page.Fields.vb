Namespace UI_Page
    Partial Friend Class WPage_Paras
        Implements IXTETO.UI_Commands.IHas_CmdMngr_ToolBar, IXTETO.UI_General.IInSituEditCreator

        ''' <summary>
        ''' Bits tested by SetGrid. Soft shows the splits without letting them be dragged.
        ''' </summary>
        Friend Enum EColSplitFlags
            None = 0
            Visible = 1
            Dragable = 2
            Soft = Visible
        End Enum

        Friend Enum ESplits
            Yes
            No
        End Enum
    End Class
End Namespace
