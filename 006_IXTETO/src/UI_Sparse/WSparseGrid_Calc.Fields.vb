Namespace UI_Sparse
    Partial Class WSparseGrid_Calc
        Private m_pageParent As IXTETO.UI_Clause.WPage_Paras_Element
        Private m_SparseDesc_Calc As CSparseDesc_Calc
        Private m_formatter As IXTETO.general.CFormatter
        ''' <summary>
        ''' Unlike the three private fields above, these two are Friend, so other code in the
        ''' assembly can read or replace them directly.
        ''' </summary>
        Friend m_odCell As CCalcGridContextObjDef
        Friend m_objCell As CCalcGridContextObj
    End Class
End Namespace
