Imports IXTETO.Element

Namespace UI_NodeTree

    Friend Enum EFindAndDestroyResult
        NotFount
        Destroyed
    End Enum

    Partial Friend Class CTreeNode_Elememt
        Friend m_eiidHost As CEIID
        Protected m_bSynchronized As Boolean = False
        Protected m_tveParent As CTreeView_eiid
    End Class

    Partial Friend Class CTreeNode_Elememt_Single
        ''' <summary>
        ''' Starts at -1, a value that no version counted up from 0 can hold.
        ''' </summary>
        Private m_iLocalUpdateVersion_Current As Integer = -1
        Private m_HiddenFieldsVisible_Current As Boolean = False
        ''' <summary>
        ''' Starts at -1, like m_iLocalUpdateVersion_Current.
        ''' </summary>
        Private m_iDataDesignVersion As Integer = -1

        Private Partial Class CProArgs_GetSheetControl
            Friend m_eiidHost As CEIID
            Friend m_DisplayStyle As IXTETO.UI_General.EDisplayStyle
        End Class
    End Class

    Partial Friend Class CTreeNode_Elememt_SubList
        Private m_fBound As CField
        Private m_fdBound As CFieldDef
        Private m_etList As CElementType
        ''' <summary>
        ''' Starts at -1, like the version fields of CTreeNode_Elememt_Single.
        ''' </summary>
        Private m_iHostLocalUpdateVersion As Integer = -1
        ''' <summary>
        ''' Starts True, so the sheet counts as enabled until something sets this to False.
        ''' </summary>
        Friend m_bSheetEnabled As Boolean = True
    End Class

End Namespace
