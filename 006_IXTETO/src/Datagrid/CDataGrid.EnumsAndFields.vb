Imports System.Drawing

Namespace Datagrid
    Partial Friend MustInherit Class CDataGrid

        ''' <summary>
        ''' Picks whether a column lookup, column count or width drag applies to the grid or the
        ''' row-header panel. The lookups stop on any other value.
        ''' </summary>
        Friend Enum EGrid
            Grid
            RowHeader
        End Enum
        Friend Enum EGridPanel
            Main
            RowHeader
            ColHeader
        End Enum
        Friend Enum EGridPart
            Corner
            ColHeader
            RowHeader
            Grid
        End Enum
        Friend Enum EIncludeMinimzed
            Yes
            No
        End Enum
        Friend Enum ERedoSelectedRowList
            Yes
            No
        End Enum
        ''' <summary>
        ''' Yes makes ConcludeMassRowVisibilityChange raise a recalculation, but only after a pass
        ''' that returned OK.
        ''' </summary>
        Friend Enum ERaiseRecalc
            Yes
            No
        End Enum
        Friend Enum ESubTable
            Yes
            No
        End Enum
        Friend Enum EMoveRowDirection
            Up
            Down
        End Enum

        Friend Structure SPointInfo
            Friend m_ePart As EGridPart
            Friend m_sCol As String
            Friend m_iRow As Integer
        End Structure

        ''' <summary>
        ''' The grid itself has nothing to validate; grids with rows override this.
        ''' </summary>
        Public Overridable Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs) Implements IXTETO.general.IUpdateBubbleConsumer.Test_Validate
        End Sub

        ''' <summary>
        ''' A link clicked in a cell goes to the store, which raises it to whoever opens links.
        ''' </summary>
        Protected Overridable Sub OnLink(ByVal e As IXTETO.general.CEventArgs_Link)
            m_store.OnLink(e)
        End Sub

        Private Const k_iDefaultRowHeaderWidth As Integer = 80

        Friend m_store As IXTETO.Store.CStore
        Friend m_env As IXTETO.calc.IEnv
        Protected m_CmdManager As IXTETO.UI_Commands.CCmdManager
        Protected m_CmdManager_Edit As IXTETO.UI_Commands.CCmdManager
        Friend m_EditMode As IXTETO.UI_General.EEditMode
        Friend m_weight As IXTETO.UI_General.EWeight
        Friend m_named_Parent As IXTETO.UI_Page.CNamed
        Protected m_zBoundPids As New Collection

        ''' <summary>
        ''' Recoloured in RedoPaintwork according to whether the grid is active. It is skipped while
        ''' Nothing.
        ''' </summary>
        Private c_ColFilters As WColFilterRow
        ''' <summary>
        ''' Supplies the update cycle ids used when filters are reapplied without update arguments
        ''' or a recalculation is raised.
        ''' </summary>
        Protected m_SessionManager As IXTETO.general.ISessionManager
        ''' <summary>
        ''' Rebuilt from the current font and colours each time the font changes.
        ''' </summary>
        Private m_renderInfo As IXTETO.general.CRenderInfo
        Protected m_sTypedFormat As String = ""
        Protected m_suspenderFilterEvent As New IXTETO.general.CSuspender
        Friend m_zPrintableRows As New Collection

        Private m_iSelectionBase As Integer = -1
        Private m_iSelectionCursor As Integer = -1
        Private m_zSelectedRows As New Collection
        Private m_zSelectedColumns As New Collection
        Private m_rowLastSelected As CRow
        Private m_iSelectionUpdateSuspensionCounter As Integer = 0
        Private m_bSelectionUpdateMissed As Boolean = False
        Private m_bDownOnSelectedRow As Boolean = False
        Private m_iDragTop As Integer = -1
        Private m_iDragBot As Integer = -1
        Private m_bExtendingBlockDrag As Boolean = False
        Private m_rectIncludedInBlockDrag As Rectangle
        ''' <summary>
        ''' Y of the press when a row-height drag starts. Later positions within one pixel of it
        ''' neither move the divider nor change the height.
        ''' </summary>
        Private m_iRowHeightDragDownAt As Integer

        ''' <summary>
        ''' Nesting depth of SuspendDisplayUpdates. A refactor can happen only when a resume brings
        ''' it back to zero.
        ''' </summary>
        Private m_DisplaySuspensionLevel As Integer = 0
        ''' <summary>
        ''' Set by the missed-refactor calls and by any Allways resume at an inner level. An
        ''' IfMissed resume reads it only at level zero.
        ''' </summary>
        Private m_bMissedDisplayRefactor As Boolean = False
        ''' <summary>
        ''' Got-focus fires as this goes from 0 to 1, and lost-focus as it returns to 0.
        ''' </summary>
        Private m_iOverallFocusCount As Integer = 0
        ''' <summary>
        ''' Font height plus 5 pixels once SetFontReleatedHeights has run, so a 13-pixel font gives
        ''' 18. It stays 0 before then.
        ''' </summary>
        Private m_iMinimumRowHeight As Integer = 0
        ''' <summary>
        ''' Returned as the control's preferred height.
        ''' </summary>
        Private m_iPreferedHeight As Integer = 0
        Private m_iHScrollOverhead As Integer = 0
        Private m_iVScrollOverhead As Integer = 0
        Private m_bScrollVisible_V As Boolean = False
        Private m_bScrollVisible_H As Boolean = False
        Private m_iLastHVal As Integer = 0
        Private m_ptTLLast As Point
        Private m_bAllowDrop As Boolean = False
        Friend m_bRowHeaderFixed As Boolean = False

    End Class
End Namespace
