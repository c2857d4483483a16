Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.UI_Commands

Namespace UI_Table
    Partial Friend Class WElementGrid

        ''' <summary>
        ''' The values are separate bits, so All equals 7, and a caller can test any single
        ''' component with And.
        ''' </summary>
        <FlagsAttribute()> _
        Friend Enum EView_Components
            TypeSpecific = 1
            SubTableViews = 2
            GenericGridView = 4
            All = TypeSpecific Or SubTableViews Or GenericGridView
        End Enum

        Friend Enum EIgnoreHitOnFirst
            Yes
            No
        End Enum

        Friend Enum ESelectAfterOpening
            Yes
            No
        End Enum

        Private Enum EIfLocated
            LeaveInList
            RemoveFromList
        End Enum

        ''' <summary>
        ''' SetRowType compares this by reference. A change clears every column, resets the lowest
        ''' property id to -1000, and rebuilds the row context and filtered-row cache. p_etManaged
        ''' and p_etIndex both return it.
        ''' </summary>
        Protected m_etSetAsRowType As CElementType
        ''' <summary>
        ''' The constructor creates this before calling SetRowType, which replaces it only when the
        ''' row type changes. Its p_id keys the filtered-row cache.
        ''' </summary>
        Friend m_ObjDef_RowContext As CObjDef_RowContext
        Private m_properties_ObjDef_FilterContext As CObjDef_RowContext
        Friend m_objPageContainer As IObj
        Private m_egContainer As WElementGrid
        Private m_zSubTableViews As New Collection
        ''' <summary>
        ''' SetRowType rebuilds this alongside the row context, so cached rows never outlive a
        ''' row-type change.
        ''' </summary>
        Private m_zobjFilteredRowsCache As ZObj
        Private m_idCycleFilteredRowCache As Integer = -1

        Private m_CmdManager_Ellement As CCmdManager
        Private m_CmdManager_Find As CCmdManager
        Private m_postionableHelpButton As UI_Page.CPositionable
        Private m_bBtnVisible_NewRow As Boolean = False
        Private m_bBtnVisible_NewColumn As Boolean = False
        Private m_bBtnVisible_ManageBinding As Boolean = False
        Private m_iSubEnteryCount As Integer = 0
        Private m_bLocalEntered As Boolean = False

        Private m_SearchType As UI_General.ESearchTtpe = UI_General.ESearchTtpe.Text
        Private m_sFindText As String = ""
        Private m_termFind As CTerm
        Private m_iColFindEnd As Integer
        Private m_iRowFindEnd As Integer
        Private m_aColIncluded() As Boolean

        ''' <summary>
        ''' DoSecondaryFilter_try resolves this term per row only while the flag below is also True.
        ''' Otherwise every row passes.
        ''' </summary>
        Private m_termFilterCond As CTerm
        Private m_bTermFilterAcctive As Boolean = False
        Private m_bNeedsFiltering As Boolean = False
        Private m_bNeedsSorting As Boolean = False

        Private m_idcycleLastBind As Integer = -1
        Private m_idcycleLastRecalc As Integer = -1
        Private m_idLastGarbageColectionCycle As Integer = -1
        Private m_iDataDesignVersion As Integer = -1
        Private m_idPropDef_LowestSoFar As Integer = -1000
        Private m_zChangedRows As New Collection
        Private m_zColsInNeedOfUpdate As Collection
        Private m_zBoundExpectations As New Collection

        Private m_zLocated_Eiids As New Collection
        Private m_eiidExpectedRowAbove As CEIID
        Private m_iExpected_Row As Integer
        Private m_eiddSelectAtNextUpdate As CEIID

    End Class
End Namespace
