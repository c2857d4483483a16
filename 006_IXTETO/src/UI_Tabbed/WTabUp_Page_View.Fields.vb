Namespace UI_Tabbed
    Partial Friend Class WTabUp_Page_View
        Private m_View As Reports.CViewCarrier_eiid
        Private m_pic As UI_Clause.CPic
        Private m_eiidContextReady As Element.CEIID
        Private m_etContext As Element.CElementType
        Private m_eiidBoundTo As Element.CEIID
        Private m_eiidView As Element.CEIID
        Private m_hbViewButtons As UI_Help.CHelpBtn
        Private m_hbViewItemButtons As UI_Help.CHelpBtn

        ''' <summary>
        ''' Irrelivent: no recalculation was asked for, so the missed mark is left alone.
        ''' </summary>
        Private Enum EMissedRecalc
            Irrelivent
            Yes
            No
        End Enum

        Private Enum EWithConformation
            Yes
            No
        End Enum
    End Class
End Namespace
