Namespace UI_Tabbed
    Partial Friend MustInherit Class WTabUp
        Protected m_tabsParent As WTabs
        Protected m_cmr As UI_Commands.CCmdManager_Repository
        Protected m_env As calc.IEnv

        ''' <summary>
        ''' Every concrete tab must supply the name that ITab exposes.
        ''' </summary>
        Friend MustOverride ReadOnly Property p_sName() As String Implements ITab.p_sName

        ''' <summary>
        ''' The base tab has no element context, so this returns Nothing unless a subclass overrides
        ''' it; p_etContext does the same.
        ''' </summary>
        Public Overridable ReadOnly Property p_eiidContext() As Element.CEIID
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property p_etContext() As Element.CElementType
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
